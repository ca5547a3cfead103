' Drives the sound-board form's interactive behavior: seeking in the waveform, the loop-mode
' buttons, the per-sound context menu with its hotkey, pitch, speed, lyrics and explorer commands,
' grid placement of new sounds, the hover marquee for clipped names, and rubber-band selection in
' drag mode. Seeking is split across three handlers: drag start records whether the first active
' player was playing, each seek request only moves the UI to a pending fraction, and drag end
' commits that fraction to the audio. Context-menu commands read the SoundItem that the Opening
' handler stores in cmsSound.Tag. The marquee fields and one shared timer serve both the hovered
' button and the list overlay.
Imports System.IO
Imports NAudio.Wave
Imports System.Drawing.Imaging
Imports M2Mqtt
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Imports NAudio
Imports NAudio.CoreAudioApi
Imports NAudio.Utils
Imports System.Net.Http
Imports System.IO.Pipes
Imports System.Collections.Concurrent

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ' --- WaveformControl seek events ---

    Private Sub WaveformControl1_SeekDragStarted(sender As Object, e As EventArgs) Handles WaveformControl1.SeekDragStarted
        ' A seek gesture starts with no pending position (-1). The playing state is captured here,
        ' before any seek request arrives, so the commit at drag end can decide whether to resume.
        _isSeeking = True
        _seekPendingPosition = -1
        _seekWasPlaying = False
        ' Only the first entry of _activePlayers is examined, and it counts as playing only if
        ' every flag and the WaveOut state agree.
        If _activePlayers.Count > 0 Then
            Dim pi = _activePlayers(0)
            _seekWasPlaying = (pi IsNot Nothing AndAlso Not pi.IsPaused AndAlso Not pi.IsStopped AndAlso
                               pi.WaveOut IsNot Nothing AndAlso pi.WaveOut.PlaybackState = PlaybackState.Playing)
        End If
    End Sub

    Private Sub WaveformControl1_SeekDragEnded(sender As Object, e As EventArgs) Handles WaveformControl1.SeekDragEnded
        ' The commit has to run before _seekWasPlaying is cleared on the next line, because
        ' CommitSeekPosition reads it to decide whether to resume. If the drag produced no seek
        ' request, the pending value is still -1 and nothing is committed.
        If _seekPendingPosition >= 0 Then CommitSeekPosition(_seekPendingPosition)
        _seekPendingPosition = -1
        _seekWasPlaying = False
        _isSeeking = False
    End Sub

    ''' <summary>
    ''' Turns a 0..1 fraction into seconds, moves the reader there, rebuilds the output and restores
    ''' the pre-seek play state. Example: fraction 0.25 of a 200 s track gives 50 s.
    ''' </summary>
    Private Sub CommitSeekPosition(positionFraction As Double)
        If _activePlayers.Count = 0 Then Exit Sub
        Dim pi = _activePlayers(0)
        If pi Is Nothing OrElse pi.Reader Is Nothing Then Exit Sub
        Try
            Dim totalSecs = pi.Reader.TotalTime.TotalSeconds
            ' A zero or unknown length exits early, which also keeps the later targetSecs /
            ' totalSecs from dividing by zero.
            If totalSecs <= 0 Then Exit Sub
            Dim wasPlaying = _seekWasPlaying
            Dim wasStopped = pi.IsStopped
            ' Clamps the target into 0..totalSecs, so a fraction of 1.2 on a 200 s track becomes
            ' 200 s, not 240 s.
            Dim targetSecs = Math.Max(0, Math.Min(totalSecs, positionFraction * totalSecs))

            pi.Reader.CurrentTime = TimeSpan.FromSeconds(targetSecs)
            If pi.PitchShifter IsNot Nothing Then pi.PitchShifter.Reset()
            ' PausedAt is a byte offset, seconds times bytes per second. At 176400 bytes/s, 50 s
            ' gives 8,820,000. Math.Max(1, ...) keeps a zero rate from wiping out the offset.
            pi.PausedAt = CLng(targetSecs * Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond))
            pi.IsStopped = wasStopped
            pi.IsPaused = Not wasPlaying

            ' The flags are set before the rebuild and written again after it, so whatever
            ' RecreatePlayerOutput leaves in them cannot replace the state captured before the
            ' seek. It is passed 1 when the track was playing and 0 otherwise.
            RecreatePlayerOutput(pi, If(wasPlaying, 1, 0))
            pi.IsStopped = wasStopped  ' Ensure it's preserved
            pi.IsPaused = Not wasPlaying

            ' Playback resumes only if it was running when the drag began. A paused or stopped
            ' player stays paused or stopped at the new position.
            If wasPlaying Then
                pi.WaveOut.Play()
                pi.IsPaused = False
                pi.IsStopped = False
            End If
            ' The smoothed position, waveform marker and both time labels are all set from the
            ' same targetSecs so they agree after the jump.
            ResetSmoothPos(pi, targetSecs)
            WaveformControl1.SetPosition(targetSecs / totalSecs)
            Label2.Text = "已播 " & FormatTime(targetSecs)
            Label3.Text = "剩余 " & FormatTime(Math.Max(0, totalSecs - targetSecs))
            Label5.Text = "跳转到 " & FormatTime(targetSecs)
        Catch ex As Exception
            ' On failure the message goes to the status label. SeekDragEnded still clears the seek
            ' state after this returns.
            Label5.Text = "跳转失败：" & ex.Message
        End Try
    End Sub

    Private Sub WaveformControl1_SeekRequested(sender As Object, e As Double) Handles WaveformControl1.SeekRequested
        ' The pending fraction is stored even when there is no player, so a later drag end will
        ' still call CommitSeekPosition, which then exits. Example: e = 1.3 is stored as 1.
        _seekPendingPosition = Math.Max(0, Math.Min(1, e))
        If _activePlayers.Count = 0 Then Exit Sub
        Dim pi = _activePlayers(0)
        If pi Is Nothing OrElse pi.Reader Is Nothing Then Exit Sub
        Dim totalSecs = pi.Reader.TotalTime.TotalSeconds
        If totalSecs <= 0 Then Exit Sub
        Dim targetSecs = _seekPendingPosition * totalSecs
        ' Only the display moves here; the reader is not touched until CommitSeekPosition runs at
        ' drag end.
        WaveformControl1.SetPosition(_seekPendingPosition)
        Label2.Text = "已播 " & FormatTime(targetSecs)
        Label3.Text = "剩余 " & FormatTime(Math.Max(0, totalSecs - targetSecs))
        Label5.Text = "定位到 " & FormatTime(targetSecs)
    End Sub

    Private Sub Button13_Click(sender As Object, e As EventArgs) Handles Button13.Click
        ' Stops every player with the argument False, then reports it in the status label.
        StopAllPlayback(False)
        Label5.Text = "已全部停止"
    End Sub

    Private Sub UpdateModeButtons()
        ' Each mode button is green while its flag is on, so this must run after any change to
        ' _isDragMode, _loopOne or _loopAll.
        Button10.BackColor = If(_isDragMode, ThemeColors.ModeActiveGreen, ThemeColors.ModeInactive)
        Button5.BackColor = If(_loopOne, ThemeColors.ModeActiveGreen, ThemeColors.ModeInactive)
        Button6.BackColor = If(_loopAll, ThemeColors.ModeActiveGreen, ThemeColors.ModeInactive)
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        _loopOne = Not _loopOne
        ' The two loop modes exclude each other. Turning single loop on clears loop-all, but
        ' turning it off leaves loop-all as it is.
        If _loopOne Then _loopAll = False
        UpdateModeButtons()
        Label5.Text = If(_loopOne, "单首循环：开", "单首循环：关")
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        _loopAll = Not _loopAll
        ' Mirrors Button5: switching loop-all on turns single loop off.
        If _loopAll Then _loopOne = False
        UpdateModeButtons()
        Label5.Text = If(_loopAll, "全部循环：开", "全部循环：关")
    End Sub

    Private Sub cmsSound_Opening(sender As Object, e As CancelEventArgs) Handles cmsSound.Opening
        Dim btn = TryCast(cmsSound.SourceControl, Button)
        ' The menu opens only for buttons registered in _soundButtonMap; a right-click anywhere
        ' else cancels it.
        If btn Is Nothing OrElse Not _soundButtonMap.ContainsKey(btn) Then
            e.Cancel = True
            Exit Sub
        End If

        Dim item = _soundButtonMap(btn)

        ' In drag mode, right-clicking an unselected sound replaces the selection with just that
        ' sound. Right-clicking an already selected sound keeps the whole multi-selection, so the
        ' menu acts on all of it.
        If _isDragMode AndAlso Not _selectedSoundItems.Contains(item) Then
            _selectedSoundItems.Clear()
            _selectedSoundItems.Add(item)
            RefreshSelectionVisuals()
        End If

        ' The click handlers below read the target item back from Tag rather than from the button.
        cmsSound.Tag = item

        ' n is the count of selected items that belong to the current bank, or 1 outside drag
        ' mode. Single-item commands are disabled whenever n > 1.
        Dim n = If(_isDragMode, GetSelectedItems().Count, 1)

        删除快捷键ToolStripMenuItem.Enabled = (n = 1) AndAlso Not String.IsNullOrEmpty(item.Hotkey)
        单曲循环ToolStripMenuItem.Enabled = (n = 1) AndAlso Not item.SingleLoop
        取消单曲循环ToolStripMenuItem.Enabled = (n = 1) AndAlso item.SingleLoop

        ' A sound with a RemoteUrl has no local file to reveal, so the explorer entries are hidden
        ' rather than merely disabled. Opening lyrics also needs the local lyrics file to exist on
        ' disk.
        Dim isRem = Not String.IsNullOrWhiteSpace(item.RemoteUrl)
        Dim hasLyr = (n = 1) AndAlso (Not String.IsNullOrWhiteSpace(item.LyricsFile) OrElse
                  Not String.IsNullOrWhiteSpace(item.LyricsRemoteUrl))
        Dim lyrLocal = Not String.IsNullOrWhiteSpace(item.LyricsFile) AndAlso
                  File.Exists(item.LyricsFile)

        miSoundRename.Enabled = (n = 1)
        miSoundShowInExplorer.Visible = (n = 1) AndAlso Not isRem
        miSoundShowInExplorer.Enabled = (n = 1) AndAlso Not isRem
        miSoundHotkey.Enabled = (n = 1)
        变调ToolStripMenuItem.Enabled = (n = 1)
        变速设置ToolStripMenuItem.Enabled = (n = 1)
        miSoundAddLyrics.Enabled = (n = 1)
        ' The same entry reads as "re-pick" when the item already has local or remote lyrics and
        ' as "add" otherwise.
        miSoundAddLyrics.Text = If(hasLyr, "重选唱词", "添加唱词")
        miSoundRemoveLyrics.Enabled = hasLyr
        miSoundOpenLyrics.Visible = Not isRem
        miSoundOpenLyrics.Enabled = If(isRem, False, lyrLocal)
        miSoundOpenLyricsFolder.Visible = Not isRem
        miSoundOpenLyricsFolder.Enabled = If(isRem, False, lyrLocal)

        ' With 3 items selected the entry reads "删除选中的 3 个音频"; otherwise it is a plain delete.
        miSoundDelete.Text = If(n > 1, "删除选中的 " & n & " 个音频", "删除")
    End Sub

    Private Sub miSoundHotkey_Click(sender As Object, e As EventArgs) Handles miSoundHotkey.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        Dim btn = FindButtonForItem(item)
        ' Nothing is returned when the user cancels, and in that case the existing hotkey is left
        ' untouched and nothing is saved.
        Dim result = CaptureHotkey()
        If result IsNot Nothing Then
            item.Hotkey = result
            If btn IsNot Nothing Then btn.Invalidate()
            SaveItemSettings(item)
        End If
    End Sub

    ''' <summary>
    ''' Shows a small modal dialog and returns the first non-modifier key press as text such as
    ''' "Ctrl+Shift+F5", or Nothing on Escape or if the window is closed. KeyPreview lets the form's
    ''' KeyDown see keys before the label does.
    ''' </summary>
    Private Function CaptureHotkey() As String
        Dim resultStr As String = Nothing
        Using f As New Form()
            f.Text = "设置快捷键"
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.StartPosition = FormStartPosition.CenterParent
            f.ClientSize = New Size(300, 80)
            f.MinimizeBox = False
            f.MaximizeBox = False
            f.ShowInTaskbar = False
            f.KeyPreview = True
            f.BackColor = ThemeColors.BgDark
            f.ForeColor = ThemeColors.TextWhite

            Dim lbl As New Label()
            lbl.Text = "请按下快捷键（按 Escape 取消）"
            lbl.AutoSize = False
            lbl.TextAlign = ContentAlignment.MiddleCenter
            lbl.Dock = DockStyle.Fill
            f.Controls.Add(lbl)

            ' The lambda writes resultStr from the enclosing function and closes the dialog by
            ' setting DialogResult, which ends ShowDialog.
            AddHandler f.KeyDown, Sub(s, ev)
                                      Dim k As Keys = CType(ev.KeyCode, Keys)
                                      Dim mod_ = ev.Modifiers

                                      ' Escape = cancel
                                      If k = Keys.Escape Then
                                          f.DialogResult = DialogResult.Cancel
                                          Exit Sub
                                      End If

                                      ' Ignore pure modifier-only presses
                                      If k = Keys.ControlKey OrElse k = Keys.Menu OrElse
                                         k = Keys.ShiftKey OrElse k = Keys.LWin OrElse
                                         k = Keys.RWin Then Exit Sub

                                      ' Build hotkey string like "Ctrl+Shift+F5"
                                      Dim parts As New List(Of String)
                                      ' Modifiers always appear in the order Ctrl, Alt, Shift,
                                      ' whatever order they were pressed in, so the same
                                      ' combination always gives the same string.
                                      If (mod_ And Keys.Control) <> Keys.None Then parts.Add("Ctrl")
                                      If (mod_ And Keys.Alt) <> Keys.None Then parts.Add("Alt")
                                      If (mod_ And Keys.Shift) <> Keys.None Then parts.Add("Shift")
                                      ' Masking with Keys.KeyCode leaves only the key itself. Its
                                      ' enum name is used as is: the A key gives "A", the top-row
                                      ' 1 gives "D1", and F5 gives "F5".
                                      Dim baseKey As Keys = k And Keys.KeyCode ' strip any modifier bits
                                      parts.Add(baseKey.ToString())

                                      resultStr = String.Join("+", parts)
                                      f.DialogResult = DialogResult.OK
                                  End Sub

            ' Closing by the title bar yields Cancel, so only a completed key press returns a
            ' string.
            Return If(f.ShowDialog(Me) = DialogResult.OK, resultStr, Nothing)
        End Using
    End Function

    Private Sub 变调ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 变调ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        ShowPitchDialog(item)
    End Sub

    Private Sub 变速设置ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 变速设置ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        ShowSpeedDialog(item)
    End Sub

    ''' <summary>
    ''' Edits the item's speed ratio with a slider whose integers 1..30 stand for 0.1..3.0 in
    ''' tenths. Example: a ratio of 1.5 starts the slider at 15, and moving it to 8 sets 0.8. All
    ''' pages are saved once when the dialog closes.
    ''' </summary>
    Private Sub ShowSpeedDialog(item As SoundItem)
        Using dlg As New Form()
            dlg.Text = "变速设置"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(420, 180)
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.BackColor = ThemeColors.BgDark
            dlg.ForeColor = ThemeColors.TextWhite

            Dim lblName As New Label() With {
                .Text = item.DisplayName(),
                .Font = New Font("微软雅黑", 14, FontStyle.Bold),
                .ForeColor = ThemeColors.TextLightCyan,
                .Location = New Point(20, 16),
                .Size = New Size(380, 28),
                .TextAlign = ContentAlignment.MiddleCenter
            }

            Dim lblVal As New Label() With {
                .Location = New Point(20, 48),
                .Size = New Size(380, 32),
                .Font = New Font("微软雅黑", 14, FontStyle.Bold),
                .ForeColor = ThemeColors.TextWhite,
                .TextAlign = ContentAlignment.MiddleCenter
            }

            ' The ratio is clamped to 0.1..3.0 before scaling, so 5.0 starts the slider at 30.
            ' Value is set before the ValueChanged handler is attached, so opening the dialog does
            ' not fire it.
            Dim slide As New TrackBar() With {
                .Minimum = 1,
                .Maximum = 30,
                .Value = CInt(Math.Max(0.1, Math.Min(3.0, item.SpeedRatio)) * 10),
                .TickFrequency = 1,
                .SmallChange = 1,
                .LargeChange = 1,
                .Location = New Point(28, 84),
                .Size = New Size(364, 45),
                .BackColor = ThemeColors.BgDark,
                .ForeColor = ThemeColors.TextLightCyan
            }

            Dim lblMin2 As New Label() With {
                .Text = "0.1",
                .Location = New Point(28, 130),
                .Size = New Size(50, 22),
                .ForeColor = ThemeColors.TextLightCyan
            }

            ' The 1.0 label sits left of center because 10 is only (10-1)/(30-1), about 31%, of
            ' the way along the track.
            Dim lblMid2 As New Label() With {
                .Text = "1.0",
                .Location = New Point(123, 125),
                .Size = New Size(50, 22),
                .TextAlign = ContentAlignment.MiddleCenter,
                .ForeColor = ThemeColors.TextWhite
            }

            Dim lblMax2 As New Label() With {
                .Text = "3.0",
                .Location = New Point(342, 130),
                .Size = New Size(50, 22),
                .TextAlign = ContentAlignment.TopRight,
                .ForeColor = ThemeColors.TextLightCyan
            }

            Dim debouncer2 As New Debouncer(AddressOf ApplySpeedFromSlider)

            AddHandler slide.ValueChanged, Sub(s, ev)
                                               ' Each slider move writes the ratio to the item and
                                               ' the label at once. ApplySpeedFromSlider is reached
                                               ' only through debouncer2.Invoke, not called
                                               ' directly.
                                               Dim ratio As Double = slide.Value / 10.0
                                               item.SpeedRatio = ratio
                                               lblVal.Text = ratio.ToString("0.0") & " 倍速"
                                               debouncer2.Invoke()
                                           End Sub

            lblVal.Text = item.SpeedRatio.ToString("0.0") & " 倍速"

            dlg.Controls.AddRange({lblName, lblVal, slide, lblMin2, lblMid2, lblMax2})

            dlg.ShowDialog(Me)
        End Using

        ' Saving is deferred until after the modal dialog returns, so intermediate slider values
        ' are not written one by one.
        BankManager.SavePages(_pages)
    End Sub

    ''' <summary>
    ''' Edits the item's pitch in semitones over -12..+12 with the same layout as the speed dialog.
    ''' The item is written on every slider move and saved with SaveItemSettings after the dialog
    ''' closes.
    ''' </summary>
    Private Sub ShowPitchDialog(item As SoundItem)
        Using dlg As New Form()
            dlg.Text = "变调设置"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(420, 180)
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.BackColor = ThemeColors.BgDark
            dlg.ForeColor = ThemeColors.TextWhite

            Dim lblName As New Label() With {
                .Text = item.DisplayName(),
                .Font = New Font("微软雅黑", 14, FontStyle.Bold),
                .ForeColor = ThemeColors.TextLightCyan,
                .Location = New Point(20, 16),
                .Size = New Size(380, 28),
                .TextAlign = ContentAlignment.MiddleCenter
            }

            Dim lblVal As New Label() With {
                .Location = New Point(20, 48),
                .Size = New Size(380, 32),
                .Font = New Font("微软雅黑", 14, FontStyle.Bold),
                .ForeColor = ThemeColors.TextWhite,
                .TextAlign = ContentAlignment.MiddleCenter
            }

            ' Stored values outside the range are clamped for display, for example 15 shows as 12.
            ' The item keeps 15 until the slider is moved.
            Dim slide As New TrackBar() With {
                .Minimum = -12,
                .Maximum = 12,
                .Value = Math.Max(-12, Math.Min(12, item.PitchSemitones)),
                .TickFrequency = 1,
                .SmallChange = 1,
                .LargeChange = 1,
                .Location = New Point(28, 84),
                .Size = New Size(364, 45),
                .BackColor = ThemeColors.BgDark,
                .ForeColor = ThemeColors.TextLightCyan
            }

            Dim lblMin As New Label() With {
                .Text = "-12",
                .Location = New Point(28, 130),
                .Size = New Size(50, 22),
                .ForeColor = ThemeColors.TextLightCyan
            }

            ' Zero is the midpoint of -12..12, so its label is centered under the track.
            Dim lblMid As New Label() With {
                .Text = "0",
                .Location = New Point(197, 125),
                .Size = New Size(30, 22),
                .TextAlign = ContentAlignment.MiddleCenter,
                .ForeColor = ThemeColors.TextWhite
            }

            Dim lblMax As New Label() With {
                .Text = "+12",
                .Location = New Point(342, 130),
                .Size = New Size(50, 22),
                .TextAlign = ContentAlignment.TopRight,
                .ForeColor = ThemeColors.TextLightCyan
            }

            Dim debouncer As New Debouncer(AddressOf ApplySemitoneFromSlider)

            AddHandler slide.ValueChanged, Sub(s, ev)
                                               item.PitchSemitones = CInt(slide.Value)
                                               ' Positive values get an explicit plus sign, while
                                               ' negatives already carry their minus. Example: 3
                                               ' shows "+3 半音", -2 shows "-2 半音", and 0 shows "0
                                               ' 半音".
                                               lblVal.Text = If(item.PitchSemitones > 0,
                                                               "+" & item.PitchSemitones,
                                                               item.PitchSemitones.ToString()) & " 半音"
                                               debouncer.Invoke()
                                           End Sub

            lblVal.Text = If(item.PitchSemitones > 0,
                            "+" & item.PitchSemitones,
                            item.PitchSemitones.ToString()) & " 半音"

            dlg.Controls.AddRange({lblName, lblVal, slide, lblMin, lblMid, lblMax})

            dlg.ShowDialog(Me)
        End Using

        SaveItemSettings(item)
    End Sub

    Private Sub 删除快捷键ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 删除快捷键ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        ' An item without a hotkey is left alone, with no save and no status message.
        If Not String.IsNullOrEmpty(item.Hotkey) Then
            item.Hotkey = ""
            Dim btn = FindButtonForItem(item)
            If btn IsNot Nothing Then btn.Invalidate()
            SaveItemSettings(item)
            Label5.Text = "已删除快捷键"
        End If
    End Sub

    Private Sub miSoundOpenLyrics_Click(sender As Object, e As EventArgs) Handles miSoundOpenLyrics.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(item.LyricsFile) Then
            Label5.Text = "该歌曲没有设置唱词"
            Exit Sub
        End If
        If Not File.Exists(item.LyricsFile) Then
            Label5.Text = "唱词文件不存在：" & item.LyricsFile
            Exit Sub
        End If
        Try
            ' The path is wrapped in quotes so a lyrics path with spaces reaches Notepad as a
            ' single argument.
            System.Diagnostics.Process.Start("notepad.exe", """" & item.LyricsFile & """")
        Catch ex As Exception
            Label5.Text = "无法打开记事本：" & ex.Message
        End Try
    End Sub

    Private Sub miSoundOpenLyricsFolder_Click(sender As Object, e As EventArgs) Handles miSoundOpenLyricsFolder.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(item.LyricsFile) Then
            Label5.Text = "该歌曲没有设置唱词"
            Exit Sub
        End If
        If Not File.Exists(item.LyricsFile) Then
            Label5.Text = "唱词文件不存在：" & item.LyricsFile
            Exit Sub
        End If
        Try
            ' "/select," makes Explorer open the containing folder with the lyrics file
            ' highlighted.
            System.Diagnostics.Process.Start("explorer.exe", "/select,""" & item.LyricsFile & """")
        Catch ex As Exception
            Label5.Text = "无法打开目录：" & ex.Message
        End Try
    End Sub

    Private Sub miSoundShowInExplorer_Click(sender As Object, e As EventArgs) Handles miSoundShowInExplorer.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        ' Missing paths are caught here with a status message instead of letting Explorer open a
        ' default folder.
        If String.IsNullOrEmpty(item.FilePath) OrElse Not File.Exists(item.FilePath) Then
            Label5.Text = "文件不存在"
            Exit Sub
        End If
        Try
            System.Diagnostics.Process.Start("explorer.exe", "/select,""" & item.FilePath & """")
        Catch ex As Exception
            Label5.Text = "无法打开资源管理器：" & ex.Message
        End Try
    End Sub


    Private Sub 单曲循环ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 单曲循环ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        ' Per-item single loop, stored on the SoundItem and saved, separate from the global
        ' _loopOne toggle.
        item.SingleLoop = True
        SaveItemSettings(item)
        Dim btn = FindButtonForItem(item)
        ' The button is repainted because its look depends on the item's flags.
        If btn IsNot Nothing Then btn.Invalidate()
        Label5.Text = "单曲循环：开  " & item.DisplayName()
    End Sub

    Private Sub 取消单曲循环ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 取消单曲循环ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub
        item.SingleLoop = False
        SaveItemSettings(item)
        Dim btn = FindButtonForItem(item)
        If btn IsNot Nothing Then btn.Invalidate()
        Label5.Text = "单曲循环：关  " & item.DisplayName()
    End Sub

    ''' <summary>
    ''' Clears the played mark on every item in the current bank, not just the selection. It exits
    ''' with a message when the bank is empty or nothing has been played yet.
    ''' </summary>
    Private Sub miClearPage_Click(sender As Object, e As EventArgs) Handles miClearPage.Click
        If _currentBank Is Nothing Then Exit Sub
        If _currentBank.Items.Count = 0 Then
            Label5.Text = "当前合集为空"
            Exit Sub
        End If

        ' Check that at least one item has been played
        Dim hasPlayed As Boolean = False
        For Each item In _currentBank.Items
            If item.HasPlayed Then
                hasPlayed = True
                Exit For
            End If
        Next

        If Not hasPlayed Then
            Label5.Text = "当前合集无已播放项"
            Exit Sub
        End If

        ' Reset all items in the current bank (not just selected)
        For Each item In _currentBank.Items
            item.HasPlayed = False
            ' Each item is saved one by one, so every reset flag is written before the buttons are
            ' refreshed.
            SaveItemSettings(item)
        Next
        UpdateButtonViewport()
        RefreshSelectionVisuals()
        Label5.Text = "已恢复当前合集所有按钮颜色"
    End Sub

    ''' <summary>
    ''' Scans grid cells row by row, starting at (sx, sy). The first row starts at column sx and
    ''' later rows start at 0. Example: with 5 columns and a start of (3, 2), it checks (3,2),
    ''' (4,2), (0,3), (1,3), and so on. If nothing free turns up within 1001 rows, it falls back to
    ''' (0, 0).
    ''' </summary>
    Private Function FindNearestFreeGrid(sx As Integer, sy As Integer) As Point
        If _currentBank Is Nothing Then Return New Point(0, 0)
        Dim maxCols As Integer = MaxGridCols()
        If maxCols < 1 Then maxCols = 1
        For y As Integer = sy To sy + 1000
            For x As Integer = 0 To maxCols - 1
                If y = sy AndAlso x < sx Then Continue For
                If Not IsGridOccupied(x, y) Then
                    Return New Point(x, y)
                End If
            Next
        Next
        Return New Point(0, 0)
    End Function

    ''' <summary>
    ''' Places an item just after the right-most item in the lowest occupied row, wrapping to the
    ''' next row when that row is full. The item itself is skipped in both loops so its own current
    ''' cell does not count.
    ''' </summary>
    Private Sub AssignNextGrid(item As SoundItem)
        If item Is Nothing OrElse _currentBank Is Nothing Then Exit Sub
        Dim maxY As Integer = -1
        For Each existing In _currentBank.Items
            If existing Is item Then Continue For
            If existing.GridY > maxY Then maxY = existing.GridY
        Next
        Dim nx As Integer = 0
        ' With an empty bank maxY stays -1 and is raised to row 0, so the first item lands at (0,
        ' 0).
        Dim ny As Integer = Math.Max(0, maxY)
        For Each existing In _currentBank.Items
            If existing Is item Then Continue For
            ' This ends as the largest GridX in row ny plus 1, whatever the item order. Example: x
            ' values 2 then 0 give 3, and 0 then 2 also give 3.
            If existing.GridY = ny AndAlso existing.GridX >= nx Then nx = existing.GridX + 1
        Next
        Dim maxCols As Integer = MaxGridCols()
        If maxCols < 1 Then maxCols = 1
        ' Example: row 1 holds x = 0 and 2 with 3 columns, so nx = 3 wraps to (0, 2).
        ' FindNearestFreeGrid then confirms or advances past that cell.
        If nx >= maxCols Then
            nx = 0
            ny += 1
        End If
        Dim target = FindNearestFreeGrid(nx, ny)
        item.GridX = target.X
        item.GridY = target.Y
    End Sub

    Private Function AddSoundFile(path As String, gridX As Integer, gridY As Integer) As Boolean
        ' A null, empty or missing path adds nothing and returns False.
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return False
        ' The display name is the bare file name, so "C:\a\Song.mp3" becomes "Song".
        Dim name As String = IO.Path.GetFileNameWithoutExtension(path)
        Dim newItem As New SoundItem(name, path, 0, "")
        Label5.Text = "正在读取时长..."
        ' DoEvents lets the status label repaint before the duration read, which blocks the UI
        ' thread.
        Application.DoEvents()
        newItem.Duration = GetAudioDuration(path)
        newItem.GridX = gridX
        newItem.GridY = gridY
        ' The item is appended to _currentBank.Items here; no button is created and nothing is
        ' saved in this method.
        _currentBank.Items.Add(newItem)
        Return True
    End Function


    ''' <summary>
    ''' Returns the length in seconds, or 0 if the file cannot be opened as audio. The reader is
    ''' disposed in Finally even after the early Return, and errors during disposal are ignored.
    ''' </summary>
    Private Function GetAudioDuration(filePath As String) As Double
        Dim reader As AudioFileReader = Nothing
        Try
            reader = New AudioFileReader(filePath)
            Return reader.TotalTime.TotalSeconds
        Catch
            Return 0
        Finally
            If reader IsNot Nothing Then
                Try : reader.Dispose() : Catch : End Try
            End If
        End Try
    End Function

    Private Sub SoundButton_MouseEnter(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, Button)
        ' Hover effects are suppressed in drag mode, where selection visuals take over.
        If btn Is Nothing OrElse _isDragMode Then Exit Sub
        ' Hover border highlight
        Try
            btn.FlatAppearance.BorderColor = ThemeColors.BorderActive
            btn.FlatAppearance.BorderSize = 2
            btn.Invalidate()
        Catch
        End Try
        ' Name marquee: only for buttons whose text is cut
        Try
            Dim item = TryCast(btn.Tag, SoundItem)
            If item IsNot Nothing Then
                Dim displayText = item.DisplayName()
                If Not String.IsNullOrEmpty(item.Hotkey) Then displayText &= "  [" & item.Hotkey & "]"
                ' The measured text includes the hotkey suffix plus 2 pixels. The visible width is
                ' the button width minus 16. Example: a 120 px button shows 104 px, so 152 px of
                ' text scrolls.
                Dim fullW = TextRenderer.MeasureText(displayText, _nameFont).Width + 2
                Dim visW = btn.Width - 16
                If fullW > visW Then
                    ' Re-entering the same button keeps its scroll offset, while a different
                    ' button starts again from 0.
                    If _marqueeBtn IsNot btn Then
                        _marqueeBtn = btn
                        _marqueeOffset = 0.0!
                    End If
                    _marqueeTextW = fullW
                    If Not _marqueeTimer.Enabled Then _marqueeTimer.Start()
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub SoundButton_MouseLeave(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing OrElse _isDragMode Then Exit Sub
        ' The keyboard-selected button keeps both its highlight and its marquee when the mouse
        ' leaves.
        If btn Is _kbSelectedBtn Then Exit Sub  ' kbd selected — keep glow and marquee
        Try
            btn.FlatAppearance.BorderColor = ThemeColors.BorderNormal
            btn.FlatAppearance.BorderSize = 1
            btn.Invalidate()
        Catch
        End Try
        If _marqueeBtn Is btn Then StopMarquee()
    End Sub

    ''' <summary>
    ''' One timer drives both marquees. Each tick advances by 2 pixels, and the timer stops once
    ''' neither the list overlay nor the button still has room to scroll.
    ''' </summary>
    Private Sub MarqueeTimer_Tick(sender As Object, e As EventArgs)
        Dim anyScrolled As Boolean = False

        ' List marquee overlay
        If _listMarqueeOverlay IsNot Nothing AndAlso _listMarqueeOverlay.Visible Then
            anyScrolled = _listMarqueeOverlay.Advance(2.0!)
        End If

        ' Button name marquee
        Dim btn = _marqueeBtn
        If btn IsNot Nothing AndAlso btn.IsHandleCreated AndAlso btn.Visible Then
            _marqueeOffset += 2.0!
            ' Example: 152 px of text on a 120 px button gives maxScroll 152 - 104 = 48, which is
            ' reached after 24 ticks. The offset then stays at the end instead of wrapping.
            Dim maxScroll = Math.Max(0.0!, CSng(_marqueeTextW - (btn.Width - 16)))
            If _marqueeOffset >= maxScroll Then _marqueeOffset = maxScroll
            btn.Invalidate()
            anyScrolled = anyScrolled OrElse (_marqueeOffset < maxScroll)
        End If

        ' The timer is stopped but _marqueeBtn is kept, so the clipped name stays scrolled to its
        ' end until StopMarquee runs.
        If Not anyScrolled Then _marqueeTimer.Stop()
    End Sub

    Private Sub StopMarquee()
        _marqueeTimer.Stop()
        Dim btn = _marqueeBtn
        ' The fields are cleared before Invalidate, so the repaint that follows no longer finds
        ' this button marked as scrolling.
        _marqueeBtn = Nothing
        _marqueeTextW = 0
        _marqueeOffset = 0.0!
        If btn IsNot Nothing Then btn.Invalidate()
    End Sub

    Private Function GetSelectedItems() As List(Of SoundItem)
        If _currentBank Is Nothing Then Return New List(Of SoundItem)()
        ' Filtering by the current bank drops selections left over from another bank.
        Return _selectedSoundItems.Where(Function(item) _currentBank.Items.Contains(item)).ToList()
    End Function

    Private Sub RefreshSelectionVisuals()
        ' Every mapped button is repainted, since any of them may have entered or left the
        ' selection.
        For Each btn In _soundButtonMap.Keys
            btn.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' Normalizes the drag so it works in any direction. Example: a start of (100,50) and a current
    ''' point of (40,80) give left 40, top 50, right 100, bottom 80.
    ''' </summary>
    Private Function GetSelectionRectangle() As Rectangle
        Dim left = Math.Min(_selectionStart.X, _selectionCurrent.X)
        Dim top = Math.Min(_selectionStart.Y, _selectionCurrent.Y)
        Dim right = Math.Max(_selectionStart.X, _selectionCurrent.X)
        Dim bottom = Math.Max(_selectionStart.Y, _selectionCurrent.Y)
        Return Rectangle.FromLTRB(left, top, right, bottom)
    End Function

    Private Sub UpdateSelectionBox()
        Dim selectionBounds = GetSelectionRectangle()
        ' The selection is rebuilt from scratch on every move. Any button whose bounds overlap the
        ' box, even partly, is selected.
        _selectedSoundItems.Clear()
        For Each pair In _soundButtonMap
            If selectionBounds.IntersectsWith(pair.Key.Bounds) Then
                _selectedSoundItems.Add(pair.Value)
            End If
        Next
        RefreshSelectionVisuals()
        ' The canvas is invalidated so ButtonCanvas_Paint redraws the box at its new size.
        _canvas.Invalidate()
    End Sub


    Private Sub ButtonCanvas_Paint(sender As Object, e As PaintEventArgs)
        If _selectionBoxActive Then
            Dim rect = GetSelectionRectangle()
            ' An alpha of 60 out of 255 keeps the fill translucent so the buttons underneath stay
            ' visible.
            Using fill As New SolidBrush(Color.FromArgb(60, ThemeColors.DragModeGreen)),
                  pen As New Pen(ThemeColors.DragModeGreen, 1)
                e.Graphics.FillRectangle(fill, rect)
                e.Graphics.DrawRectangle(pen, rect)
            End Using
        End If
    End Sub

    Private Sub ButtonArea_MouseWheel(sender As Object, e As MouseEventArgs)
        If _vScroll Is Nothing OrElse Not _vScroll.Visible Then Return
        ' Each wheel event moves one SmallChange step, whatever the size of e.Delta. A positive
        ' delta, meaning the wheel rolled forward, scrolls up.
        Dim step_ As Integer = Math.Max(1, _vScroll.SmallChange)
        Dim delta As Integer = If(e.Delta > 0, -step_, step_)
        ' Maximum - LargeChange + 1 is the highest value a WinForms scrollbar can reach by user
        ' action. Example: Maximum 500 and LargeChange 100 cap the value at 401.
        Dim newVal As Integer = Math.Max(_vScroll.Minimum, Math.Min(_vScroll.Value + delta, _vScroll.Maximum - _vScroll.LargeChange + 1))
        If newVal <> _vScroll.Value Then
            _vScroll.Value = newVal
        End If
        ' The canvas moves up by the scroll value, so a value of 120 shows content starting 120
        ' pixels down.
        _canvas.Top = -_vScroll.Value
    End Sub

    Private Sub ButtonCanvas_MouseDown(sender As Object, e As MouseEventArgs)
        ' Box selection starts only on a left press in drag mode.
        If Not _isDragMode OrElse e.Button <> MouseButtons.Left Then Return
        _selectionStart = e.Location
        _selectionCurrent = e.Location
        _selectionBoxActive = True
        _selectedSoundItems.Clear()
        ' Capturing the mouse keeps MouseMove events arriving after the pointer leaves the canvas.
        _canvas.Capture = True
        ' The box starts with zero size. Rectangle.IntersectsWith still matches a button whose
        ' bounds strictly contain the press point, so a plain click on a button selects it.
        UpdateSelectionBox()
    End Sub

    Private Sub ButtonCanvas_MouseMove(sender As Object, e As MouseEventArgs)
        ' Moves are ignored unless a box drag is active, so hovering in drag mode changes nothing.
        If Not _selectionBoxActive Then Return
        _selectionCurrent = e.Location
        UpdateSelectionBox()
    End Sub

End Class
