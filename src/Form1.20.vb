' Handles online-mode sound actions and keeps the MQTT broker connection alive for the form. The
' three online handlers return False when online mode is off, so the caller can do its own
' handling, and True once they have taken the request. Adding sounds puts each item in the current
' bank and redraws it before that file's upload is awaited, uploads one file at a time, and
' updates all new items after every upload has finished. The connect method and the reconnect
' timer tick share a reconnecting flag, a manual-disconnect flag and a retry counter, which limit
' timer-driven retries to three in a row.
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Dsp
Imports NAudio.Wave.SampleProviders
Imports System.IO
Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports NAudio.Midi

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns False without touching the files when online mode is off; otherwise it waits for the
    ''' dropped sounds to be added before reporting the drop as handled.
    ''' </summary>
    Private Async Function HandleOnlineSoundButtonDropAsync(files As String()) As Task(Of Boolean)
        If Not _onlineMode Then Return False

        Await AddOnlineDroppedSoundsAsync(files)
        Return True
    End Function

    Private Async Function HandleOnlineFoldersDropAsync(folders As List(Of String)) As Task(Of Boolean)
        If Not _onlineMode Then Return False

        ' 文件夹批量上传：等待完成，避免和 UI/页面操作并发
        Await UploadFoldersToCurrentPageAsync(folders)
        Return True
    End Function

    Private Async Function HandleOnlineAddSoundsAsync() As Task(Of Boolean)
        If Not _onlineMode Then Return False

        Using ofd As New OpenFileDialog()
            ofd.Filter = AUDIO_FILTER
            ofd.Title = "选择音频文件（可多选）"
            ofd.Multiselect = True

            If ofd.ShowDialog() = DialogResult.OK Then
                ' 用来收集每个文件对应的 key，之后统一更新元数据
                Dim newOnlineItems As New List(Of KeyValuePair(Of String, SoundItem))()

                ' An exception from any upload ends the loop; items already added to the bank stay
                ' there, the final update loop is skipped, and the label shows the error message.
                Try
                    ' 逐个上传
                    For Each filePath In ofd.FileNames
                        ' The key is the bare file name. Same-named files from different folders
                        ' share a key.
                        Dim key = Path.GetFileName(filePath)      ' 关键：服务器音频文件名（带扩展名）
                        Dim name = Path.GetFileNameWithoutExtension(filePath)

                        ' 1）本地立刻创建一个 SoundItem（本地 SoundBank），马上更新 UI
                        Dim newItem As New SoundItem(name, filePath, GetAudioDuration(filePath), "")
                        newItem.RemoteKey = key
                        newItem.RemotePageName = SelectedOnlinePageName()
                        newItem.RemoteCollectionName = SelectedOnlineCollectionName()

                        ' The item gets its grid position before it joins the bank and the buttons
                        ' are redrawn.
                        AssignNextGrid(newItem)
                        _currentBank.Items.Add(newItem)
                        RefreshSoundButtons()   ' 马上把新音频显示在 UI 上

                        ' 2）后端异步上传，带同一个 key 做进度回调
                        Await _onlineApi.UploadTrackAsync(
                            SelectedOnlinePageName(),
                            SelectedOnlineCollectionName(),
                            filePath,
                            name,
                            Sub(done, total)
                            End Sub
                        )

                        ' 后端返回后，把这条记录整理到列表里，稍后统一刷新元数据
                        newOnlineItems.Add(New KeyValuePair(Of String, SoundItem)(key, newItem))
                    Next

                    ' ================
                    ' 3）后端全部完成后，一次性刷新所有新音频的元数据
                    ' ================
                    For Each kvp In newOnlineItems
                        ' The value is the same SoundItem object already in the bank, so clearing
                        ' HasAudioFileError here shows on the following refresh.
                        Dim meta = kvp.Value

                        If meta IsNot Nothing Then
                            ' 把返回的 PageName/Collection 再写一遍
                            meta.RemoteKey = kvp.Key
                            meta.RemotePageName = kvp.Value.RemotePageName
                            meta.RemoteCollectionName = kvp.Value.RemoteCollectionName
                            meta.HasAudioFileError = False
                        End If
                    Next

                    RefreshSoundButtons()
                    Label5.Text = "音频已上传到服务器"
                Catch ex As Exception
                    Label5.Text = "上传在线音乐失败：" & ex.Message
                End Try
            End If
        End Using
        ' Returns True even when the dialog is cancelled or an upload fails, because in online
        ' mode this method owns the action.
        Return True
    End Function

    ''' <summary>
    ''' Async Sub lets callers start the save without waiting; nothing here catches an exception
    ''' from it.
    ''' </summary>
    Private Async Sub SaveOnlineTrackOrderInBackground()
        Await SaveOnlineTrackOrderAsync()
    End Sub

    Private Async Function ConnectMqttServerAsync() As Task(Of Boolean)
        ' Blocks a second connect while one is running; the flag is cleared in Finally so a
        ' failure cannot leave it set.
        If _isMqttReconnecting Then Return False
        _isMqttReconnecting = True
        Dim success As Boolean = False

        Try
            ' 如果已经连接但没按键 连接，则断开之前的连接
            _mqttManualDisconnect = False
            If _mqttClient IsNot Nothing AndAlso _mqttClient.IsConnected Then
                Try
                    _mqttClient.Disconnect()
                Catch
                End Try
            End If
            ' 开启循环重连
            EnsureMqttReconnectTimer()

            ' 避免重复连接
            _mqttClient = New MqttClient(MQTT_BROKER_ADDRESS, MQTT_BROKER_PORT, False, Nothing, Nothing, MqttSslProtocols.None)

            ' 注册消息监听
            AddHandler _mqttClient.MqttMsgPublishReceived, AddressOf OnMqttMessageReceived
            ' 注册断线监听
            AddHandler _mqttClient.ConnectionClosed, AddressOf OnMqttConnectionClosed
            ' The blocking connect runs on a pool thread so the UI stays responsive; both handlers
            ' are attached before it, so no message or close event arrives unhandled.
            success = Await Task.Run(Function() ConnectMqttInternal())

            ' Labels are updated only while the form has a live handle. BeginInvoke moves the
            ' update to the UI thread when needed. Success resets the retry count and stops the
            ' timer, and failure restarts the timer.
            If IsHandleCreated AndAlso Not IsDisposed Then
                If InvokeRequired Then
                    BeginInvoke(Sub()
                                    If success Then
                                        _mqttRetryCount = 0
                                        Label6.Text = "服务器已连接"
                                        Label6.ForeColor = Color.MediumSpringGreen
                                        If _mqttReconnectTimer IsNot Nothing Then _mqttReconnectTimer.Stop()
                                    Else
                                        Label6.Text = "服务器连接失败，等待重连..."
                                        Label6.ForeColor = Color.Silver
                                        StartMqttReconnectTimer()
                                    End If
                                End Sub)
                ElseIf success Then
                    _mqttRetryCount = 0
                    Label6.Text = "服务器已连接"
                    Label6.ForeColor = Color.MediumSpringGreen
                    If _mqttReconnectTimer IsNot Nothing Then _mqttReconnectTimer.Stop()
                Else
                    Label6.Text = "服务器连接失败，等待重连..."
                    Label6.ForeColor = Color.Silver
                    StartMqttReconnectTimer()
                End If
            End If
        Catch ex As Exception
            SafeSetLabel6("服务器异常 " & ex.Message)
            StartMqttReconnectTimer()
        Finally
            _isMqttReconnecting = False
        End Try
        Return success
    End Function

    Private Async Sub MqttReconnectTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first keeps ticks from piling up during the awaited connect; only a failed
        ' attempt starts the timer again.
        _mqttReconnectTimer.Stop()

        ' 手动断开不重连
        If _mqttManualDisconnect Then Return
        ' 已连接则不重连
        If _mqttClient IsNot Nothing AndAlso _mqttClient.IsConnected Then Return

        ' 达到最大重试次数
        If _mqttRetryCount >= 3 Then
            SafeSetLabel6(String.Format("服务器连接失败，已达最大重试次数({0})", 3))
            Return
        End If

        _mqttRetryCount += 1
        SafeSetLabel6(String.Format("服务器重连中（{0}/{1}）...", _mqttRetryCount, 3))

        Await ConnectMqttServerAsync()
    End Sub

End Class
