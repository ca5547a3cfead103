' Keeps the form's status labels, online sound buttons and MQTT link in step with work done on
' other threads. Each method that touches the UI checks whether it is on the UI thread and, if
' not, re-queues itself through BeginInvoke with the same arguments, so background callers return
' at once. Label6 shows server messages; when a message contains a MqttUrlRegex match, that text
' is kept in _lastMqttUrl and the label is styled as a link, which Label6_Click opens. A closed
' connection starts a reconnect timer unless DisconnectMqtt has already set _mqttManualDisconnect,
' so that flag must be set before the client closes.
Option Strict On
Imports System.Text
Imports System.Net.Http
Imports System.Threading
Imports System.Web.Script.Serialization
Imports uPLibrary.Networking.M2Mqtt
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' 当前音效库
    ' 音频按钮映射表

    ' === 线上模式相关变量 ===

    ' === MQTT 心跳/重连 ===

    'Windows 窗体设计器所必需的

    Private Sub SafeSetLabel5(ByVal text As String)
        ' Returns early once the label or form is disposed, so late background callbacks do
        ' nothing instead of throwing.
        If Me.Label5.IsDisposed OrElse Me.IsDisposed Then Return
        If Me.Label5.InvokeRequired Then
            Try
                ' Use BeginInvoke to avoid blocking the calling (UI) thread and risk deadlocks
                Me.BeginInvoke(New Action(Of String)(AddressOf SafeSetLabel5), text)
            Catch
                ' Ignore if the form/control has been disposed concurrently
            End Try
        Else
            Me.Label5.Text = text
        End If
    End Sub

    ' 刷新所有线上音效按钮
    ' 线上合集“未下载/已下载”状态发生变化时，需要立刻刷新按钮背景色
    Private Sub RefreshAllOnlineButtons()
        ' Without a window handle BeginInvoke cannot marshal, so the refresh is skipped rather
        ' than queued.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Exit Sub
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(AddressOf RefreshAllOnlineButtons))
            Catch
            End Try
            Exit Sub
        End If

        ' Invalidate only requests a repaint, and the buttons' painting then draws the new
        ' downloaded or not-downloaded colour; a failure on one button does not stop the others.
        For Each btn In _soundButtonMap.Keys
            Try
                btn.Invalidate()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' 检查指定 SoundItem 是否存在完整的缓存文件（路径 + 大小校验）。
    ''' </summary>
    Private Function IsOnlineCacheFileExists(item As SoundItem) As Boolean
        ' An item with no positive size or no remote URL counts as not cached, because the length
        ' check below needs a known size.
        If item Is Nothing OrElse item.FileSize <= 0 OrElse String.IsNullOrWhiteSpace(item.RemoteUrl) Then Return False

        Dim cachePath As String = ""
        Try
            cachePath = GetOnlineCacheFilePath(item)
        Catch
            Return False
        End Try

        If String.IsNullOrEmpty(cachePath) Then Return False

        Try
            Dim info = New IO.FileInfo(cachePath)
            If Not info.Exists Then Return False
            ' A partial download is rejected: FileSize 204800 with a 102400-byte file on disk
            ' returns False.
            Return info.Length = item.FileSize
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 在 Label5 中实时显示上传进度百分比，避免只显示旧的下载速度
    ''' </summary>
    Private Sub ShowOnlineUploadProgress(ByVal fileName As String, ByVal sent As Long, ByVal total As Long)
        ' Scales before integer division: sent 512 of total 2048 gives 51200 \ 2048 = 25. Min caps
        ' the value at 100 if sent overshoots, and a total of 0 shows 0%.
        Dim percent As Integer = If(total > 0, CInt(Math.Min(100, (sent * 100) \ total)), 0)
        Dim text As String = "正在上传 " & fileName & "：" & percent & "%"
        ' Off the UI thread the text built above is discarded and rebuilt on the UI thread from
        ' the same three arguments.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String, Long, Long)(AddressOf ShowOnlineUploadProgress), fileName, sent, total)
        Else
            Label5.Text = text
        End If
    End Sub

    ''' <summary>
    ''' 上传成功后切换到指定线上合集
    ''' </summary>
    Private Sub SwitchOnlineCollection(collectionName As String)
        If String.IsNullOrWhiteSpace(collectionName) Then Exit Sub
        If _onlineCollections Is Nothing Then Exit Sub

        ' Relies on ListBox1 listing collections in the same order as _onlineCollections, since
        ' the matching index is selected directly.
        For idx = 0 To _onlineCollections.Count - 1
            Dim col = _onlineCollections(idx)
            ' Collections without a "name" key compare as an empty name and cannot match, because
            ' a blank collectionName has already returned.
            Dim name = Convert.ToString(If(col.ContainsKey("name"), col("name"), ""))
            If String.Equals(name, collectionName, StringComparison.Ordinal) Then
                ListBox1.SelectedIndex = idx
                ListBox1.Refresh()
                ' The bank is switched only when _onlineBank already carries this collection's
                ' name.
                If _onlineBank IsNot Nothing AndAlso _onlineBank.Name = collectionName Then
                    SwitchToBank(_onlineBank)
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' 根据上传返回结果将新音效追加到当前显示的线上音效库
    ''' </summary>
    Private Sub AppendUploadedSoundToCurrentBank(response As Dictionary(Of String, Object), collectionName As String, displayTitle As String, fileNameOnly As String)
        If response Is Nothing Then Exit Sub

        Dim newItem As New SoundItem()
        newItem.Name = displayTitle
        newItem.GridX = -1
        newItem.GridY = -1
        ' Falls back to the local file name when the response has no "key".
        Dim remoteKey As String = If(response.ContainsKey("key"), Convert.ToString(response("key")), fileNameOnly)
        newItem.RemoteKey = remoteKey
        If response.ContainsKey("audio_url") Then
            newItem.RemoteUrl = Convert.ToString(response("audio_url"))
        End If
        ' 确保线上音效始终记录所属页面，便于后续判断是否可清除
        newItem.RemotePageName = SelectedOnlinePageName()
        newItem.RemoteCollectionName = collectionName

        ' The item is added only when the displayed bank is the collection just uploaded to;
        ' otherwise it is not stored here.
        If _currentBank IsNot Nothing AndAlso _currentBank.Name = collectionName Then
            _currentBank.Items.Add(newItem)
            RefreshSoundButtons()
        End If
    End Sub

    ''' <summary>
    ''' 标记线上音效库的顶部节顺序已被用户修改，需异步同步到服务器
    ''' </summary>
    Private Sub MarkOnlineTrackOrderDirty()
        ' Outside online mode a reorder is not flagged for syncing.
        If Not _onlineMode Then Return
        _onlineTrackOrderDirty = True
    End Sub

    ''' <summary>
    ''' 主动断开 MQTT 连接
    ''' </summary>
    Private Sub DisconnectMqtt()
        Try
            ' The flag is set first so that StartMqttReconnectTimer and OnMqttConnectionClosed
            ' treat this as a manual disconnect and schedule no reconnect.
            _mqttManualDisconnect = True
            If _mqttReconnectTimer IsNot Nothing Then
                _mqttReconnectTimer.Stop()
            End If
            If _mqttClient IsNot Nothing Then
                ' The handlers are removed before Disconnect so that closing the connection does
                ' not call back into this form.
                RemoveHandler _mqttClient.MqttMsgPublishReceived, AddressOf OnMqttMessageReceived
                RemoveHandler _mqttClient.ConnectionClosed, AddressOf OnMqttConnectionClosed
                If _mqttClient.IsConnected Then
                    Try
                        _mqttClient.Disconnect()
                    Catch
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub EnsureMqttReconnectTimer()
        ' Created once and reused; a Windows Forms timer ticks on the UI thread, which is why
        ' start requests are marshalled there.
        If _mqttReconnectTimer Is Nothing Then
            _mqttReconnectTimer = New System.Windows.Forms.Timer()
            _mqttReconnectTimer.Interval = MQTT_RECONNECT_INTERVAL
            AddHandler _mqttReconnectTimer.Tick, AddressOf MqttReconnectTimer_Tick
        End If
    End Sub

    Private Sub StartMqttReconnectTimer()
        If _mqttManualDisconnect Then Exit Sub
        EnsureMqttReconnectTimer()
        ' A timer that is already running is left alone, so repeated closes do not restart its
        ' interval.
        If Not _mqttReconnectTimer.Enabled Then
            _mqttReconnectTimer.Start()
        End If
    End Sub

    Private Sub OnMqttConnectionClosed(sender As Object, e As EventArgs)
        If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
            SafeSetLabel6("服务器已断开")
        End If
        If Not _mqttManualDisconnect Then
            ' The close event may arrive off the UI thread, and the timer must be started on it.
            If Me.InvokeRequired Then
                Try
                    Me.BeginInvoke(New Action(AddressOf StartMqttReconnectTimer))
                Catch
                End Try
            Else
                StartMqttReconnectTimer()
            End If
        End If
    End Sub

    Private Sub OnMqttMessageReceived(sender As Object, e As uPLibrary.Networking.M2Mqtt.Messages.MqttMsgPublishEventArgs)
        Try
            Dim payloadText = Encoding.UTF8.GetString(e.Message)
            If String.IsNullOrEmpty(payloadText) Then Exit Sub

            ' Only the matched part becomes the link target, while the full payload is still shown
            ' as text.
            Dim match = MqttUrlRegex.Match(payloadText)
            If match.Success Then
                _lastMqttUrl = match.Value
                SafeSetLabel6WithUrl("服务器：" & payloadText)
            Else
                ' Clearing the URL keeps a click from opening a link from an earlier message.
                _lastMqttUrl = ""
                SafeSetLabel6("服务器：" & payloadText)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Label6_Click(sender As Object, e As EventArgs) Handles Label6.Click
        Dim url = _lastMqttUrl
        If Not String.IsNullOrEmpty(url) Then
            Try
                ' Process.Start hands the URL to the shell's default handler; any failure is
                ' ignored.
                Process.Start(url)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub SafeSetLabel6(ByVal text As String)
        If Me.Label6 Is Nothing OrElse Me.Label6.IsDisposed OrElse Me.IsDisposed Then Return
        If Me.Label6.InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(Of String)(AddressOf SafeSetLabel6), text)
            Catch
            End Try
        Else
            Me.Label6.Text = text
            Me.Label6.ForeColor = Color.Silver
            ' Plain messages undo the underline and hand cursor left by SafeSetLabel6WithUrl,
            ' after the colour is reset to Silver above.
            ResetLabel6LinkStyle()
        End If
    End Sub

    Private Sub SafeSetLabel6WithUrl(ByVal text As String)
        If Me.Label6 Is Nothing OrElse Me.Label6.IsDisposed OrElse Me.IsDisposed Then Return
        If Me.Label6.InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(Of String)(AddressOf SafeSetLabel6WithUrl), text)
            Catch
            End Try
        Else
            Me.Label6.Text = text
            Me.Label6.ForeColor = Color.DeepSkyBlue
            ' Underline is added to the existing style, so bold or italic are kept.
            Me.Label6.Font = New Font(Me.Label6.Font, Me.Label6.Font.Style Or FontStyle.Underline)
            Me.Label6.Cursor = Cursors.Hand
        End If
    End Sub

    Private Sub ResetLabel6LinkStyle()
        Try
            Me.Label6.Cursor = Cursors.Default
            ' The font is rebuilt only when underline is actually set.
            If Me.Label6.Font IsNot Nothing AndAlso (Me.Label6.Font.Style And FontStyle.Underline) = FontStyle.Underline Then
                Me.Label6.Font = New Font(Me.Label6.Font, Me.Label6.Font.Style And Not FontStyle.Underline)
            End If
        Catch
        End Try
    End Sub

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Finally makes base disposal run even if disposing the designer components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
