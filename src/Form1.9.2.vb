Imports System.IO
Imports System.Linq
Imports System.Threading
Imports NAudio.Midi
Imports NAudio.Wave
Imports SoundpadEx
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Web.Script.Serialization
Imports System.Runtime.InteropServices


Partial Public Class Form1
    Inherits Form

    Private Sub RefreshTimeLabels()
        If _activePlayers.Count = 0 Then
            Label1.Text = "总长 00:00.00"
            Label2.Text = "已播 00:00.00"
            Label3.Text = "剩余 00:00.00"
            Return
        End If

        Dim p = _activePlayers(0)
        If p Is Nothing OrElse p.Reader Is Nothing Then
            Label1.Text = "总长 00:00.00"
            Label2.Text = "已播 00:00.00"
            Label3.Text = "剩余 00:00.00"
            Return
        End If

        Dim total As Double = p.Reader.TotalTime.TotalSeconds
        Dim elapsed As Double
        If p.IsPaused OrElse p.IsStopped OrElse p.WaveOut.PlaybackState = PlaybackState.Paused Then
            ' PausedAt counts bytes. Dividing by the byte rate gives seconds, and Max(1) keeps a
            ' zero rate from dividing by zero.
            elapsed = p.PausedAt / Math.Max(1, p.Reader.WaveFormat.AverageBytesPerSecond)
        Else
            elapsed = GetSmoothPos(p)
        End If

        Label1.Text = "总长 " & FormatTime(total)
        Label2.Text = "已播 " & FormatTime(elapsed)
        Label3.Text = "剩余 " & FormatTime(Math.Max(0, total - elapsed))
    End Sub

    ' ══════════ 重建播放输出（支持输出设备 + 延时变更）══════════

    ''' <param name="playbackMode">
    ''' 0 = 强制暂停
    ''' 1 = 强制播放
    ''' -1（默认）= 跟随当前状态
    ''' </param>
    Private Sub RecreatePlayerOutput(p As PlayerInfo, Optional playbackMode As Integer = -1)
        If p Is Nothing OrElse p.Spectrum Is Nothing Then Return
        Dim wasPaused = p.IsPaused
        ' The position is read before the output is stopped and disposed, so the rebuilt output
        ' resumes where the old one was.
        Dim savedPos = p.Reader.CurrentTime.TotalSeconds

        ' 立即作废旧回调
        p.WaveOutGeneration += 1

        ' 静默重建：解绑 Stopped 回调以防止 Stop()/Dispose() 误触发
        DetachWaveOutHandler(p)

        Try
            p.WaveOut.Stop()
        Catch
        End Try
        Try
            p.WaveOut.Dispose()
        Catch
        End Try

        ' 将读取器重置到保存的位置
        If p.Reader IsNot Nothing Then
            Try
                p.Reader.CurrentTime = TimeSpan.FromSeconds(savedPos)
                ' The pitch shifter is cleared after the seek so audio buffered before the old
                ' position is not played after it.
                If p.PitchShifter IsNot Nothing Then p.PitchShifter.Reset()
                ResetSmoothPos(p, savedPos)
            Catch
            End Try
        End If

        ' 无输出设备时不创建输出
        If _currentOutputDeviceId < 0 Then
            ' With no device, WaveOut is left as Nothing and no handler is attached. Code that
            ' reads p.WaveOut afterwards must allow for that.
            p.WaveOut = Nothing
            Return
        End If

        p.WaveOut = New WaveOutEvent() With {
            .DeviceNumber = _currentOutputDeviceId,
            .DesiredLatency = _spectrumDelayMs
        }
        p.WaveOut.Init(p.Spectrum)
        AttachWaveOutHandler(p)

        ' 恢复播放状态
        If playbackMode = 1 OrElse (playbackMode < 0 AndAlso Not wasPaused) Then
            p.WaveOut.Play()
        End If
    End Sub

    ' ══════════ Stopped 事件绑定（避免重复订阅 + 作废过期回调）══════════════════

    Private Sub AttachWaveOutHandler(pi As PlayerInfo)
        If pi Is Nothing OrElse pi.WaveOut Is Nothing Then Return
        ' 每次重建时递增代次号，使所有旧的挂起回调全部失效
        pi.WaveOutGeneration += 1
        ' Each call bumps the counter and captures the new value, so a callback fires only while
        ' its generation is still the latest. Any later rebuild or Attach silences every handler
        ' made before it.
        Dim myGeneration As Integer = pi.WaveOutGeneration
        ' 保存 handler 引用以便后续解绑
        pi.WaveOutHandler = Sub(sender, e)
                                ' 忽略作废代次的旧回调（来自旧 WaveOut 的 Stop/Dispose 残留）
                                If myGeneration <> pi.WaveOutGeneration Then Return
                                On_WaveOut_PlaybackStopped(pi, EventArgs.Empty)
                            End Sub
        AddHandler pi.WaveOut.PlaybackStopped, pi.WaveOutHandler
    End Sub

    Private Sub DetachWaveOutHandler(pi As PlayerInfo)
        If pi Is Nothing OrElse pi.WaveOut Is Nothing OrElse pi.WaveOutHandler Is Nothing Then Return
        Try
            RemoveHandler pi.WaveOut.PlaybackStopped, pi.WaveOutHandler
        Catch
        End Try
        pi.WaveOutHandler = Nothing
    End Sub

    Private Sub ComboBox2_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' Index is -1 when there is no item to draw.
        If e.Index < 0 Then Return

        Dim backColor = If((e.State And DrawItemState.Selected) = DrawItemState.Selected,
                  ThemeColors.ModeActiveBlue, ComboBox2.BackColor)
        Using bgBrush As New SolidBrush(backColor)
            e.Graphics.FillRectangle(bgBrush, e.Bounds)
        End Using

        TextRenderer.DrawText(e.Graphics,
                      ComboBox2.GetItemText(ComboBox2.Items(e.Index)),
                      ComboBox2.Font,
                      e.Bounds,
                      ComboBox2.ForeColor,
                      TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
    End Sub

    ' ===== 可视化定时器 Tick => 更新进度和频谱 =====
    Private Sub tmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        Dim hasActivePlayer = _activePlayers.Count > 0
        ' Colours are changed only when the enabled state flips, which avoids repainting on every
        ' tick.
        If Button13.Enabled <> hasActivePlayer Then
            Button13.Enabled = hasActivePlayer
            If hasActivePlayer Then
                Button13.BackColor = ThemeColors.StopRed
                Button13.ForeColor = ThemeColors.TextWhite
            Else
                Button13.BackColor = ThemeColors.DisabledGray
                Button13.ForeColor = ThemeColors.DisabledText
            End If
        End If

        If btnPause.Enabled <> hasActivePlayer Then
            btnPause.Enabled = hasActivePlayer
            If hasActivePlayer Then
                btnPause.BackColor = ThemeColors.PauseGreen
                btnPause.ForeColor = ThemeColors.TextWhite
                btnPause.Text = "暂停"
            Else
                btnPause.BackColor = ThemeColors.DisabledGray
                btnPause.ForeColor = ThemeColors.DisabledText
                btnPause.Text = "暂停"
            End If
            btnPause.Refresh()
        End If

        ' 重绘首个活跃播放器的按钮进度，并按其状态同步暂停按钮
        If hasActivePlayer Then
            Dim actP = _activePlayers(0)
            If actP.Button IsNot Nothing Then actP.Button.Invalidate()

            If actP.IsStopped Then
                If btnPause.Text <> "播放" OrElse btnPause.BackColor <> ThemeColors.ContinueGold Then
                    btnPause.Text = "播放"
                    btnPause.BackColor = ThemeColors.ContinueGold
                    btnPause.Refresh()
                End If
            ElseIf actP.IsPaused Then
                If btnPause.Text <> "继续" OrElse btnPause.BackColor <> ThemeColors.ContinueGold Then
                    btnPause.Text = "继续"
                    btnPause.BackColor = ThemeColors.ContinueGold
                    btnPause.Refresh()
                End If
            Else
                If btnPause.Text <> "暂停" OrElse btnPause.BackColor <> ThemeColors.PauseGreen Then
                    btnPause.Text = "暂停"
                    btnPause.BackColor = ThemeColors.PauseGreen
                    btnPause.Refresh()
                End If
            End If
        End If

        ' ===== 电平表更新 =====
        UpdateLevelMeter()

        ' 拖动进度条时只更新 UI，跳过 Audio 调用避免卡顿
        If Not _isSeeking Then
            RefreshTimeLabels()
        End If

        If _isSeeking Then
            ' Cleanup still runs during seeking, even though position updates are skipped.
            CleanupFinishedPlayers()
            Return
        End If

        If _activePlayers.Count > 0 Then
            Try
                Dim p = _activePlayers(0)
                If p IsNot Nothing AndAlso p.Reader IsNot Nothing Then
                    Dim total As Double = p.Reader.TotalTime.TotalSeconds
                    Dim elapsedSec As Double
                    If p.IsPaused OrElse p.IsStopped OrElse p.WaveOut.PlaybackState = PlaybackState.Paused Then
                        elapsedSec = p.PausedAt / Math.Max(1, p.Reader.WaveFormat.AverageBytesPerSecond)
                        ' 暂停/停止时重置平滑计时器，防止恢复播放瞬间跳变
                        ResetSmoothPos(p, elapsedSec)
                    Else
                        elapsedSec = GetSmoothPos(p)
                    End If

                    ' 检查是否到达终点
                    If p.EndSec > 0 AndAlso elapsedSec >= p.EndSec AndAlso p.WaveOut.PlaybackState = PlaybackState.Playing Then
                        ' AndAlso binds tighter than OrElse, so the global single-loop flag loops
                        ' even when Item is Nothing.
                        If p.Item IsNot Nothing AndAlso p.Item.SingleLoop OrElse _loopOne Then
                            SeekTo(p, p.StartSec)
                        Else
                            If _loopAll Then
                                ' In loop-all mode the output is only stopped here. PausedAt, the
                                ' highlight and the labels are left unchanged.
                                Try : p.WaveOut.Stop() : Catch : End Try
                            Else
                                ' 实际停止播放（SeekTo 只跳转不停止）
                                Try : p.WaveOut.Stop() : Catch : End Try
                                Try
                                    ' PausedAt is a byte offset, so the start is converted with
                                    ' the stream's byte rate. For example, 2.5 s at 176400 B/s
                                    ' gives 441000. An overflow in CInt is swallowed and leaves
                                    ' PausedAt unchanged.
                                    Dim bytePos As Integer = CInt(p.StartSec * p.Reader.WaveFormat.AverageBytesPerSecond)
                                    p.PausedAt = bytePos
                                Catch : End Try

                                If p.Button IsNot Nothing Then HighlightButton(p.Button, False)
                                Label2.Text = "已播 " & FormatTime(p.StartSec)
                                Label3.Text = "剩余 " & FormatTime(p.EndSec)
                            End If
                        End If
                        ' Returning here skips CleanupFinishedPlayers for this tick, and it also
                        ' skips MTC, the waveform and lyrics.
                        Return
                    End If

                    ' --- MTC 同步 ---
                    If Not p.IsPaused AndAlso Not p.IsStopped AndAlso p.WaveOut.PlaybackState = PlaybackState.Playing Then
                        SendMtc(p, elapsedSec)
                    End If

                    ' --- 轨道条 (WaveformControl1) 位置 ---
                    If total > 0 Then
                        WaveformControl1.SetPosition(elapsedSec / total)
                        WaveformControl1.Invalidate()
                    End If

                    ' --- 歌词同步 ---
                    If _lyricsAutoPlayEnabled Then
                        UpdateLyricsPosition(elapsedSec)
                    End If

                End If

            Catch
            End Try
        Else
            Label2.Text = "已播 00:00.00"
            Label3.Text = "剩余 00:00.00"
            WaveformControl1.SetPosition(0)
        End If

        CleanupFinishedPlayers()
    End Sub

    ' ══════════════════════════════════════
    '   电平表更新
    ' ══════════════════════════════════════
    Private Sub UpdateLevelMeter()
        Dim hasActive As Boolean = False
        For Each p In _activePlayers
            If p.WaveOut.PlaybackState = PlaybackState.Playing Then
                hasActive = True
                Exit For
            End If
        Next

        Dim rawLeft As Single = 0.0F
        Dim rawRight As Single = 0.0F
        If hasActive Then
            For Each p In _activePlayers
                Try
                    If p.WaveOut.PlaybackState = PlaybackState.Playing Then
                        If p.ChannelCount >= 1 Then
                            rawLeft = Math.Max(rawLeft, p.LeftPeak)
                        End If
                        If p.ChannelCount >= 2 Then
                            rawRight = Math.Max(rawRight, p.RightPeak)
                        End If
                    End If
                Catch
                End Try
            Next

            ' 按音量缩放峰值
            Dim volFactor As Single = 1.0F
            If VolumeSlider1 IsNot Nothing Then
                volFactor = Math.Max(0.0F, Math.Min(1.0F, VolumeSlider1.Value / 100.0F))
            End If
            ' The square root lifts quiet peaks on the meter. For example, peak 0.25 at volume 100
            ' shows as 50, and at volume 50 it shows as about 35. The input is capped at 1 so the
            ' meter never exceeds 100.
            rawLeft = CSng(Math.Sqrt(Math.Min(1.0F, rawLeft * volFactor)) * 100)
            rawRight = CSng(Math.Sqrt(Math.Min(1.0F, rawRight * volFactor)) * 100)

            ' Rises are applied at once. Falls blend 35% old with 65% new, so 80 falling to 20
            ' shows 41 on this tick.
            If rawLeft > _lastLeft Then
                _lastLeft = rawLeft
            Else
                _lastLeft = _lastLeft * 0.35F + rawLeft * 0.65F
            End If

            If rawRight > _lastRight Then
                _lastRight = rawRight
            Else
                _lastRight = _lastRight * 0.35F + rawRight * 0.65F
            End If

            LevelMeter1.LeftLevel = _lastLeft
            LevelMeter1.RightLevel = _lastRight
            LevelMeter1.IsActive = True
        Else
            ' With nothing playing, the level drops to a quarter each tick: 80, 20, 5, 1.25, 0.31.
            ' Values under 0.5 snap to 0, and the meter is marked inactive only after both
            ' channels reach 0.
            _lastLeft *= 0.25F
            _lastRight *= 0.25F
            If _lastLeft < 0.5F Then _lastLeft = 0.0F
            If _lastRight < 0.5F Then _lastRight = 0.0F
            LevelMeter1.LeftLevel = _lastLeft
            LevelMeter1.RightLevel = _lastRight
            If _lastLeft = 0.0F AndAlso _lastRight = 0.0F Then LevelMeter1.IsActive = False
        End If
    End Sub

    ' ══════════════════════════════════════
    '   热键
    ' ══════════════════════════════════════
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If _currentBank Is Nothing Then Return
        Dim keyStr As String = KeyDataToString(e.KeyData)
        For Each item In _currentBank.Items
            If String.IsNullOrEmpty(item.Hotkey) Then Continue For
            If String.Equals(item.Hotkey, keyStr, StringComparison.OrdinalIgnoreCase) Then
                ' The first item with a matching hotkey decides the result. If that item has no
                ' button in the map, the search moves on to later items.
                For Each kv In _soundButtonMap
                    If kv.Value Is item Then
                        SoundButton_Click(kv.Key, EventArgs.Empty, True)
                        e.Handled = True
                        Return
                    End If
                Next
            End If
        Next
    End Sub

    Private Function KeyDataToString(kd As Keys) As String
        Dim parts As New List(Of String)
        ' The modifier order is fixed as Ctrl, Alt, Shift, for example "Ctrl+Shift+F1". Stored
        ' hotkeys must use this order to match.
        If (kd And Keys.Control) = Keys.Control Then parts.Add("Ctrl")
        If (kd And Keys.Alt) = Keys.Alt Then parts.Add("Alt")
        If (kd And Keys.Shift) = Keys.Shift Then parts.Add("Shift")
        Dim code = kd And Keys.KeyCode
        Select Case code
            ' A lone modifier press yields just the modifier names, for example "Ctrl". Keys.Menu
            ' is the Alt key.
            Case Keys.None, Keys.ControlKey, Keys.ShiftKey, Keys.Menu
                ' 跳过单独的修饰键
            Case Else
                parts.Add(code.ToString())
        End Select
        Return String.Join("+", parts)
    End Function

    Private Function FormatTime(sec As Double) As String
        If Double.IsNaN(sec) OrElse Double.IsInfinity(sec) OrElse sec < 0 Then sec = 0
        ' Values are truncated, not rounded. For example, 65.439 s gives "01:05.43", and 3725.5 s
        ' gives "1:02:05.50".
        Dim totalMs = CInt(Math.Floor(sec * 1000))
        If totalMs < 0 Then totalMs = 0
        Dim h = totalMs \ 3600000
        Dim m = (totalMs \ 60000) Mod 60
        Dim s = (totalMs \ 1000) Mod 60
        Dim ms = totalMs Mod 1000
        If h >= 1 Then Return h.ToString() & ":" & m.ToString("00") & ":" & s.ToString("00") & "." & (ms \ 10).ToString("00")
        Return m.ToString("00") & ":" & s.ToString("00") & "." & (ms \ 10).ToString("00")
    End Function

    ' ══════════════════════════════════════
    '   辅助：弹窗输入
    ' ══════════════════════════════════════
    Private Function PromptForInput(title As String, prompt As String, defaultValue As String) As String
        Using dlg As New Form()
            dlg.Text = title
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(380, 130)
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.BackColor = ThemeColors.BgDark
            dlg.ForeColor = ThemeColors.TextWhite

            Dim lbl As New Label()
            lbl.Text = prompt
            lbl.Location = New Point(12, 12)
            lbl.AutoSize = True
            dlg.Controls.Add(lbl)

            Dim txt As New TextBox()
            txt.Location = New Point(12, 38)
            txt.Size = New Size(356, 24)
            txt.Text = defaultValue
            txt.BackColor = ThemeColors.ModeInactive
            txt.ForeColor = ThemeColors.TextWhite
            txt.BorderStyle = BorderStyle.FixedSingle
            txt.Font = New Font("微软雅黑", 10.0F)
            dlg.Controls.Add(txt)

            dlg.AcceptButton = Nothing

            Dim btnOK As New Button()
            btnOK.Text = "确定"
            btnOK.Location = New Point(212, 80)
            btnOK.Size = New Size(75, 30)
            btnOK.FlatStyle = FlatStyle.Flat
            btnOK.BackColor = ThemeColors.ModeActiveBlue
            btnOK.ForeColor = ThemeColors.TextWhite
            AddHandler btnOK.Click, Sub()
                                        dlg.DialogResult = DialogResult.OK
                                        dlg.Close()
                                    End Sub
            dlg.Controls.Add(btnOK)
            dlg.AcceptButton = btnOK

            Dim btnCancel As New Button()
            btnCancel.Text = "取消"
            btnCancel.Location = New Point(293, 80)
            btnCancel.Size = New Size(75, 30)
            btnCancel.FlatStyle = FlatStyle.Flat
            btnCancel.BackColor = ThemeColors.ModeInactive
            btnCancel.ForeColor = ThemeColors.TextWhite
            AddHandler btnCancel.Click, Sub()
                                            dlg.DialogResult = DialogResult.Cancel
                                            dlg.Close()
                                        End Sub
            dlg.Controls.Add(btnCancel)
            dlg.CancelButton = btnCancel

            dlg.ActiveControl = txt
            txt.SelectAll()

            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Return txt.Text
            End If
            ' Cancel or closing the dialog returns Nothing, while OK with an empty box returns "".
            Return Nothing
        End Using
    End Function

    ' ══════════════════════════════════════
    '   窗口事件
    ' ══════════════════════════════════════
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' The font scales with window width and is clamped between 16 and 28. For example, 1400 px
        ' gives 20.
        Dim newSize = Math.Max(16.0F, Math.Min(28.0F, Me.ClientSize.Width / 70.0F))
        Label2.Font = New Font("微软雅黑", newSize, FontStyle.Bold)
        Label3.Font = Label2.Font
        Label1.Font = Label2.Font
        Label4.Font = New Font("微软雅黑", 14.0F, FontStyle.Bold)
    End Sub



    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs)

    End Sub


    Private ReadOnly Property MqttClientId As String
        Get
            ' Usernames are cut to 16 characters in the client id.
            If Not String.IsNullOrEmpty(_onlineUsername) Then
                Dim shortUser = _onlineUsername
                If shortUser.Length > 16 Then shortUser = shortUser.Substring(0, 16)
                Return "galtatec_" & shortUser
            End If
            ' The random id is made once and then cached, so reconnects reuse the same client id.
            If String.IsNullOrEmpty(_mqttAnonymousId) Then
                Dim rnd As New Random()
                _mqttAnonymousId = "galtatec" & rnd.Next(1000, MQTT_RECONNECT_INTERVAL).ToString("0000")
            End If
            Return _mqttAnonymousId
        End Get
    End Property

    Private Sub ResetMqttRetryCount()
        _mqttRetryCount = 0
    End Sub


    Private Sub PerformLogout()
        ' The request version is bumped before any state is cleared.
        _onlineRequestVersion += 1
        _onlineApi.Logout()
        DisconnectMqtt()
        _onlineLoggedIn = False
        _onlineMode = False
        _onlineUsername = ""
        _onlinePages.Clear()
        _onlineCollections.Clear()
        _onlineBank = Nothing
        ComboBox2.Items.Clear()
        ComboBox2.Visible = False
        TextBox1.Visible = True
        TextBox2.Visible = True
        Button12.Visible = True
        Button12.Text = "登录"
        Label5.Text = "已退出在线音乐"
        SwitchPage(_currentPage)
    End Sub


    Private Sub PopulateComboBox2ForLoggedIn()
        ComboBox2.Items.Clear()
        For Each pg In _onlinePages
            ComboBox2.Items.Add(Convert.ToString(pg("title")))
        Next
        ' The logout entry is always last. Entries before it line up index-for-index with
        ' _onlinePages, and SelectedOnlinePageName returns "" for this entry.
        ComboBox2.Items.Add(COMBOBOX_LOGOUT_TEXT)
    End Sub

    Private Sub SetComboBox2SelectionSilent(index As Integer)
        ' The flag is set even when the index is out of range or unchanged, so it then stays set
        ' until the next change event.
        _suppressNextComboBox2Change = True
        If index >= 0 AndAlso index < ComboBox2.Items.Count Then
            ComboBox2.SelectedIndex = index
        End If
    End Sub

    Private Function SelectedOnlinePageName() As String
        Dim idx = ComboBox2.SelectedIndex
        If idx < 0 OrElse idx >= _onlinePages.Count Then Return ""
        Return Convert.ToString(_onlinePages(idx)("title"))
    End Function

    Private Function SelectedOnlineCollectionName() As String
        If Not _onlineMode OrElse ListBox1.SelectedIndex < 0 OrElse ListBox1.SelectedIndex >= _onlineCollections.Count Then
            Return ""
        End If
        Return Convert.ToString(_onlineCollections(ListBox1.SelectedIndex)("name"))
    End Function

    Private Sub SaveItemSettings(item As SoundItem)
        ' Local items, and a Nothing item, save all pages at once with no debounce.
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.RemoteKey) Then
            BankManager.SavePages(_pages)
            Return
        End If
        ' Online items are saved with a 350 ms debounce per item. Each call restarts that item's
        ' timer, so a burst of edits sends one save.
        If _onlineSettingsSaveTimers.ContainsKey(item) Then
            _onlineSettingsSaveTimers(item).Stop()
        Else
            Dim saveTimer As New System.Windows.Forms.Timer() With {.Interval = 350}
            AddHandler saveTimer.Tick, Sub(s, te)
                                           saveTimer.Stop()
                                           DirectCast(s, System.Windows.Forms.Timer).Dispose()
                                           _onlineSettingsSaveTimers.Remove(item)
                                           ' The payload is built when the timer fires, so the
                                           ' save carries the item's latest settings.
                                           SaveOnlineItemSettingsAsync(item, OnlineItemSettingsPayload(item))
                                       End Sub
            _onlineSettingsSaveTimers(item) = saveTimer
        End If
        _onlineSettingsSaveTimers(item).Start()
    End Sub

    Private Shared Function OnlineValue(track As Dictionary(Of String, Object), key As String, defaultValue As Object) As Object
        If track.ContainsKey(key) AndAlso track(key) IsNot Nothing Then Return track(key)
        Return defaultValue
    End Function

    Private Function CachePathSegment(value As String) As String
        Dim text = (If(value, "")).Trim()
        ' Each character that is invalid in a file name becomes '_', so "a:b" becomes "a_b". Blank
        ' input maps to a fixed name, so no segment is empty.
        For Each ch In IO.Path.GetInvalidFileNameChars()
            text = text.Replace(ch, "_"c)
        Next
        If String.IsNullOrWhiteSpace(text) Then text = "未命名"
        Return text
    End Function

    Private Sub RenameOnlineCacheFile(item As SoundItem, oldFile As String, newFile As String)
        Try
            If String.IsNullOrWhiteSpace(oldFile) OrElse oldFile = newFile Then Return
            If String.IsNullOrWhiteSpace(item.RemotePageName) OrElse String.IsNullOrWhiteSpace(item.RemoteCollectionName) Then Return
            Dim dir = IO.Path.Combine(_onlineCachePath, CachePathSegment(_onlineUsername), CachePathSegment(item.RemotePageName), CachePathSegment(item.RemoteCollectionName))
            Dim oldPath = IO.Path.Combine(dir, CachePathSegment(oldFile))
            Dim newPath = IO.Path.Combine(dir, CachePathSegment(newFile))
            ' An existing file at the new name is never overwritten. If one is there, the old file
            ' stays where it is.
            If IO.File.Exists(oldPath) AndAlso Not IO.File.Exists(newPath) Then
                IO.File.Move(oldPath, newPath)
            End If
        Catch
        End Try
    End Sub

    Private Sub DeleteOnlineCacheFile(item As SoundItem)
        Try
            If item Is Nothing Then Return
            If String.IsNullOrWhiteSpace(item.RemoteKey) Then Return
            If String.IsNullOrWhiteSpace(item.RemotePageName) OrElse String.IsNullOrWhiteSpace(item.RemoteCollectionName) Then Return
            Dim cacheFile = IO.Path.Combine(IO.Path.Combine(_onlineCachePath, CachePathSegment(_onlineUsername), CachePathSegment(item.RemotePageName), CachePathSegment(item.RemoteCollectionName)), CachePathSegment(item.RemoteKey))
            If File.Exists(cacheFile) Then File.Delete(cacheFile)
        Catch
        End Try
    End Sub

    Private Sub DeleteOnlineCollectionCacheDirectory(collectionName As String)
        Try
            If String.IsNullOrWhiteSpace(collectionName) Then Return
            ' The page comes from the current ComboBox2 selection, not from an item. If no page is
            ' selected, nothing is deleted.
            Dim pageName = SelectedOnlinePageName()
            If String.IsNullOrWhiteSpace(pageName) Then Return
            Dim dir = IO.Path.Combine(_onlineCachePath, CachePathSegment(_onlineUsername), CachePathSegment(pageName), CachePathSegment(collectionName))
            If Not IO.Directory.Exists(dir) Then Return
            IO.Directory.Delete(dir, True)
        Catch
        End Try
    End Sub


    Private Function GetOnlineCacheFilePath(item As SoundItem) As String
        If item Is Nothing Then Return ""
        Dim remoteKey = CachePathSegment(If(String.IsNullOrWhiteSpace(item.RemoteKey), item.DisplayName(), item.RemoteKey))
        Return IO.Path.Combine(_onlineCachePath, CachePathSegment(_onlineUsername), CachePathSegment(item.RemotePageName), CachePathSegment(item.RemoteCollectionName), remoteKey)
    End Function

    Private Sub CancelActiveCacheDownload()
        ' Exchange hands the source to one caller only, so it is cancelled at most once. It is not
        ' disposed here, because the download task disposes it in its Finally.
        Dim cts = Interlocked.Exchange(_activeCacheDownloadCts, Nothing)
        Interlocked.Exchange(_activeCacheDownloadPath, "")
        If cts IsNot Nothing Then
            Try : cts.Cancel() : Catch : End Try
        End If
    End Sub

    Private Sub DeleteCacheFileWithRetry(filePath As String)
        If String.IsNullOrEmpty(filePath) Then Return
        ' Up to 10 tries 50 ms apart cover a file still held open for a short time. After that it
        ' gives up silently, and the file may remain.
        For attempt As Integer = 0 To 9
            Try
                If File.Exists(filePath) Then File.Delete(filePath)
                Return
            Catch
                Thread.Sleep(50)
            End Try
        Next
    End Sub

    Private Function SafeGetFileLength(filePath As String) As Long
        Try
            If File.Exists(filePath) Then Return New FileInfo(filePath).Length
        Catch
        End Try
        Return 0
    End Function

    Private Function ResumePercentLabel(resumeFrom As Long) As String
        If resumeFrom <= 0 Then Return "0%"
        ' This shows kilobytes already on disk, not a percent. For example, 153600 bytes shows
        ' "150KB 续传".
        Return CStr(resumeFrom \ 1024) & "KB 续传"
    End Function

    Private Sub BeginOnlineCacheDownload(item As SoundItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.RemoteUrl) Then Return
        Dim cacheFile = GetOnlineCacheFilePath(item)
        If String.IsNullOrEmpty(cacheFile) Then Return
        If Not IsOnlineCacheFileExists(item) Then
            CancelActiveCacheDownload()
            Dim cts As New CancellationTokenSource()
            _activeCacheDownloadCts = cts
            _activeCacheDownloadPath = cacheFile
            Dim resumeFrom As Long = SafeGetFileLength(cacheFile)
            SafeSetLabel5("正在缓存：" & item.DisplayName() & " " & ResumePercentLabel(resumeFrom))
            Dim ct = cts.Token
            Dim downloadCts = cts
            Task.Run(
                Async Function()
                    Dim finished = False
                    Dim temp As String = Nothing
                    Try
                        Dim dir = IO.Path.GetDirectoryName(cacheFile)
                        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                            Directory.CreateDirectory(dir)
                        End If
                        temp = cacheFile & ".part"

                        Dim lastPct As Integer = -1
                        Dim progress = New Progress(Of (Long, Long))(
                            Sub(info)
                                ' Capping sent keeps sent + resumeFrom from overflowing Long.
                                Dim sent = Math.Min(info.Item1, Long.MaxValue - resumeFrom)
                                ' The reported total covers only the remaining bytes, so the bytes
                                ' already on disk are added. For example, 400 KB resumed, 600 KB
                                ' remaining and 300 KB sent gives 700 of 1000, which is 70%.
                                Dim total = If(info.Item2 > 0, info.Item2 + resumeFrom, 0L)
                                ' 限制百分比变化阈值
                                Dim pct As Integer = If(total > 0, CInt(Math.Min(100L, (sent + resumeFrom) * 100L \ total)), 0)
                                ' The label is updated only when the whole percent changes, not on
                                ' every chunk.
                                If pct = lastPct Then Return
                                lastPct = pct
                                SafeSetLabel5(BuildCacheProgressText(item.DisplayName(), sent + resumeFrom, total))
                            End Sub)

                        Await _onlineApi.DownloadFileAsync(item.RemoteUrl, temp, progress, ct, resumeFrom)

                        ' A cancel that completes without throwing still removes the partial file.
                        If ct.IsCancellationRequested Then
                            DeleteCacheFileWithRetry(temp)
                            Return
                        End If

                        ' Any existing cache file is removed first, because File.Move will not
                        ' overwrite it.
                        If IO.File.Exists(cacheFile) Then
                            DeleteCacheFileWithRetry(cacheFile)
                        End If

                        Dim moved = False
                        For attempt As Integer = 0 To 9
                            Try
                                File.Move(temp, cacheFile)
                                moved = True
                                Exit For
                            Catch
                                Thread.Sleep(50)
                            End Try
                        Next

                        ' If the move still fails after about 500 ms of retries, the file is
                        ' copied over the target and then the temp file is removed.
                        If Not moved Then
                            File.Copy(temp, cacheFile, True)
                            DeleteCacheFileWithRetry(temp)
                        End If

                        SafeSetLabel5("缓存完成：" & item.DisplayName())
                        If Me.IsHandleCreated Then
                            Me.BeginInvoke(New Action(Sub() If Not Me.IsDisposed Then ListBox2.Invalidate()))
                        End If
                        finished = True
                    Catch
                        ' The partial file is deleted only on cancel. Other failures leave the
                        ' .part file on disk.
                        If ct.IsCancellationRequested Then
                            DeleteCacheFileWithRetry(temp)
                        End If
                    Finally
                        ' The shared token source is cleared only if it is still this download's,
                        ' so a newer download's source is never cleared by an older task
                        ' finishing.
                        Dim resetRequired = Interlocked.CompareExchange(_activeCacheDownloadCts, Nothing, downloadCts) Is downloadCts
                        ' The shared path is cleared only after a success. A cancel already
                        ' cleared it in CancelActiveCacheDownload.
                        If finished AndAlso resetRequired Then
                            Interlocked.Exchange(_activeCacheDownloadPath, "")
                        End If
                        Try : downloadCts.Dispose() : Catch : End Try
                    End Try
                End Function)
        End If
    End Sub



    Private Function BuildCacheProgressText(displayName As String, sent As Long, total As Long) As String
        ' The value is capped at 100, and an unknown total (0) shows 0%.
        Dim percent As Integer = If(total > 0, CInt(Math.Min(100L, sent * 100L \ total)), 0)

        Return "正在缓存：" & displayName & " " & percent & "%"

    End Function


End Class
