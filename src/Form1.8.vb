' Handles the player window's track navigation, play-mode toggles, the right-click menu of sound
' buttons, batch import of audio into grid cells, output-device hot-plug handling, smoothed
' playback position and the wiring of the device settings dialog. The context menu's Opening
' handler stores the clicked SoundItem in cmsSound.Tag, and every menu Click handler reads it back
' from there, so Opening must run before any of them. Almost every change to an item or bank is
' followed by BankManager.SavePages(_pages), which writes all pages at once. Label5 is the shared
' status line. Live audio changes go through _activePlayers.
Imports System.IO
Imports System.Net.Http
Imports System.ComponentModel
Imports NAudio.Wave
Imports System.Runtime.InteropServices
Imports NAudio.Midi
Imports Rubberband

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' 统一按排序后的 Items 视图计算相邻音频，避免按钮实例错位后取错目标。
    Private Function GetPlaylistNeighborOfBank(bank As SoundBank, current As SoundItem, direction As Integer) As SoundItem
        ' Returns Nothing only when there is no bank or no playable item; otherwise it always
        ' returns an item and wraps at both ends.
        If bank Is Nothing Then Return Nothing

        ' Items with no file path are skipped, and the rest are ordered row by row (GridY, then
        ' GridX), so "next" follows the visual reading order of the grid, not the insertion order
        ' of bank.Items.
        Dim items = bank.Items.
                    Where(Function(it) it IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(it.FilePath)).
                    OrderBy(Function(it) it.GridY).
                    ThenBy(Function(it) it.GridX).
                    ToList()

        If items.Count = 0 Then Return Nothing
        ' A missing current item, or one that is not in the filtered list (for example an item
        ' from another bank or one without a path), falls back to the first item.
        If current Is Nothing Then Return items(0)

        Dim currentIndex = items.IndexOf(current)
        If currentIndex < 0 Then Return items(0)

        Dim newIndex As Integer
        ' Zero counts as forward. Worked example with 3 items: current at index 2 going forward
        ' wraps to index 0, and current at index 0 going backward wraps to index 2.
        If direction >= 0 Then
            newIndex = currentIndex + 1
            If newIndex >= items.Count Then newIndex = 0
        Else
            newIndex = currentIndex - 1
            If newIndex < 0 Then newIndex = items.Count - 1
        End If

        Return items(newIndex)
    End Function

    ''' <summary>
    ''' Steps to the previous track. Nothing happens when the neighbour has no on-screen button,
    ''' because playback is started through that button's click handler, with True as the extra
    ''' argument.
    ''' </summary>
    Private Sub Button14_Click(sender As Object, e As EventArgs) Handles Button14.Click
        Dim current = GetCurrentTrackItem()
        Dim prev = GetPlaylistNeighbor(current, -1)
        If prev IsNot Nothing Then
            Dim btn = FindButtonForItem(prev)
            If btn IsNot Nothing Then SoundButton_Click(btn, EventArgs.Empty, True)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of Button14_Click with direction +1. The same rule applies: a neighbour without a
    ''' visible button is silently skipped.
    ''' </summary>
    Private Sub Button11_Click(sender As Object, e As EventArgs) Handles Button11.Click
        Dim current = GetCurrentTrackItem()
        Dim nextItem = GetPlaylistNeighbor(current, 1)
        If nextItem IsNot Nothing Then
            Dim btn = FindButtonForItem(nextItem)
            If btn IsNot Nothing Then SoundButton_Click(btn, EventArgs.Empty, True)
        End If
    End Sub

    ''' <summary>
    ''' Clearing ActiveControl as soon as the button gains focus stops it from holding focus, so
    ''' Space or Enter is not turned into another click on it. The other GotFocus handlers below use
    ''' the same pattern.
    ''' </summary>
    Private Sub Button14_GotFocus(sender As Object, e As EventArgs) Handles Button14.GotFocus
        ActiveControl = Nothing
    End Sub

    Private Sub Button11_GotFocus(sender As Object, e As EventArgs) Handles Button11.GotFocus
        ActiveControl = Nothing
    End Sub

    ' 更新EQ按钮颜色
    Private Sub UpdateEqButton()
        ' The button shows as active only when the EQ is not bypassed and at least one band gain
        ' is more than 0.05 dB away from zero. For example, gains {0, 0.03, -0.1} are active
        ' because of the -0.1 band. Null Gains always count as inactive.
        Dim eq = BankManager.GetEqSettings()
        Dim hasChange = eq.Gains IsNot Nothing AndAlso eq.Gains.Any(Function(g) Math.Abs(g) > 0.05F)
        Button12.BackColor = If(hasChange AndAlso Not eq.Bypassed, ThemeColors.ModeActiveGreen, ThemeColors.ModeInactive)
    End Sub

    ' ========== EQ均衡器 ==========
    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        Dim activeEQ As EqualizerSampleProvider = Nothing
        ' Only the first active player's equalizer is handed to the dialog. With nothing playing
        ' the dialog receives Nothing.
        If _activePlayers.Count > 0 Then activeEQ = _activePlayers(0).Equalizer
        Using eqForm As New EqualizerForm(activeEQ)
            eqForm.ShowDialog(Me)
        End Using
        ' Runs after the modal dialog closes, so the button colour reflects whatever the dialog
        ' left in BankManager's EQ settings.
        UpdateEqButton()
        ActiveControl = Nothing
    End Sub


    Private Sub Button12_GotFocus(sender As Object, e As EventArgs) Handles Button12.GotFocus
        ActiveControl = Nothing
    End Sub

    ' 保存单个按钮的设置
    Private Sub SaveItemSettings(item As SoundItem)
        ' The item is only checked for Nothing; the save itself writes every page, not just this
        ' item.
        If item Is Nothing OrElse _pages Is Nothing Then Return
        BankManager.SavePages(_pages)
    End Sub

    ' 更新页控按钮颜色
    Private Sub UpdateModeButtons()
        ' Each of the four mode buttons turns green exactly when its flag is set.
        Button10.BackColor = If(_isDragMode, ThemeColors.ModeActiveGreen, ThemeColors.ModeInactive)
        Button5.BackColor = If(_loopOne, ThemeColors.ModeActiveGreen, ThemeColors.ModeInactive)
        Button6.BackColor = If(_loopAll, ThemeColors.ModeActiveGreen, ThemeColors.ModeInactive)
        Button15.BackColor = If(_continuousPlay, ThemeColors.ModeActiveGreen, ThemeColors.ModeInactive)
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' The three play modes are mutually exclusive. In a single-line If both colon-separated
        ' assignments belong to Then, so switching one mode on clears the other two, while
        ' switching it off leaves all three off.
        _loopOne = Not _loopOne
        If _loopOne Then _loopAll = False : _continuousPlay = False
        UpdateModeButtons()
        Label5.Text = If(_loopOne, "单首循环：开", "单首循环：关")
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        _loopAll = Not _loopAll
        If _loopAll Then _loopOne = False : _continuousPlay = False
        UpdateModeButtons()
        Label5.Text = If(_loopAll, "全部循环：开", "全部循环：关")
    End Sub

    Private Sub Button15_Click(sender As Object, e As EventArgs) Handles Button15.Click
        _continuousPlay = Not _continuousPlay
        If _continuousPlay Then _loopAll = False : _loopOne = False
        UpdateModeButtons()
        Label5.Text = If(_continuousPlay, "连续播放：开", "连续播放：关")
    End Sub

    ' 连续播放按钮
    Private Sub Button15_GotFocus(sender As Object, e As EventArgs) Handles Button15.GotFocus
        ActiveControl = Nothing
    End Sub

    ''' <summary>
    ''' Builds the menu state for the right-clicked sound button. The menu is cancelled when the
    ''' source control is not a mapped sound button.
    ''' </summary>
    Private Sub CmsSound_Opening(sender As Object, e As CancelEventArgs) Handles cmsSound.Opening
        Dim btn = TryCast(cmsSound.SourceControl, Button)
        If btn Is Nothing OrElse Not _soundButtonMap.ContainsKey(btn) Then
            e.Cancel = True
            Return
        End If
        Dim item = _soundButtonMap(btn)
        ' In drag (multi-select) mode, right-clicking an unselected button replaces the selection
        ' with just that item. Right-clicking an already selected button keeps the whole
        ' selection, so Delete can act on all of it.
        If _isDragMode AndAlso Not _selectedSoundItems.Contains(item) Then
            _selectedSoundItems.Clear()
            _selectedSoundItems.Add(item)
            RefreshSelectionVisuals()
        End If
        cmsSound.Tag = item
        ' Outside drag mode the count is always 1. Example: drag mode with 3 selected items gives
        ' cnt 3, which disables the single-item entries and labels Delete "删除选中的 3 个音频".
        Dim cnt = If(_isDragMode, GetSelectedItems().Count, 1)
        删除快捷键ToolStripMenuItem.Enabled = (cnt = 1 AndAlso Not String.IsNullOrEmpty(item.Hotkey))
        单曲循环ToolStripMenuItem.Enabled = (cnt = 1 AndAlso Not item.SingleLoop)
        取消单曲循环ToolStripMenuItem.Enabled = (cnt = 1 AndAlso item.SingleLoop)
        miSoundRename.Enabled = (cnt = 1)
        miSoundShowInExplorer.Visible = (cnt = 1)
        miSoundShowInExplorer.Enabled = (cnt = 1)
        miSoundHotkey.Enabled = (cnt = 1)
        变调ToolStripMenuItem.Enabled = (cnt = 1)
        变速设置ToolStripMenuItem.Enabled = (cnt = 1)
        MIDI设置ToolStripMenuItem.Enabled = (cnt = 1)
        Dim hasLyrics = (cnt = 1 AndAlso Not String.IsNullOrWhiteSpace(item.LyricsFile))
        ' lyricsExists ignores the selection count and checks only that the file is on disk, so
        ' the open-lyrics entries follow the file, while remove follows hasLyrics.
        Dim lyricsExists = Not String.IsNullOrWhiteSpace(item.LyricsFile) AndAlso File.Exists(item.LyricsFile)
        miSoundAddLyrics.Enabled = (cnt = 1)
        miSoundAddLyrics.Text = If(hasLyrics, "重选唱词", "添加唱词")
        miSoundRemoveLyrics.Enabled = hasLyrics
        miSoundOpenLyrics.Visible = True
        miSoundOpenLyrics.Enabled = lyricsExists
        miSoundOpenLyricsFolder.Visible = True
        miSoundOpenLyricsFolder.Enabled = lyricsExists
        miSoundDelete.Text = If(cnt > 1, "删除选中的 " & cnt & " 个音频", "删除按钮")
    End Sub
    ' 主页面按钮右键菜单 - 设置按钮名称
    Private Sub MiSoundRename_Click(sender As Object, e As EventArgs) Handles miSoundRename.Click
        ' PromptForInput returning Nothing means the prompt was cancelled. A name that trims to
        ' empty, or that is unchanged, is dropped without saving.
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        Dim btn = FindButtonForItem(item)
        Dim oldName = item.Name
        Dim newName = PromptForInput("重命名", "请输入新名称：", oldName)
        If newName Is Nothing Then Return

        newName = newName.Trim()
        If String.IsNullOrEmpty(newName) OrElse newName = oldName Then Return
        item.Name = newName
        ' Invalidate makes the button repaint with the new name; the button can be absent when the
        ' item is not currently shown.
        If btn IsNot Nothing Then btn.Invalidate()
        BankManager.SavePages(_pages)
    End Sub

    Private Sub MiSoundHotkey_Click(sender As Object, e As EventArgs) Handles miSoundHotkey.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        Dim btn = FindButtonForItem(item)

        ' A Nothing result means the capture was cancelled with Escape or the dialog was closed.
        Dim newHotkey = CaptureHotkey()
        If newHotkey Is Nothing Then Return

        ' 直接赋值，不查重
        item.Hotkey = newHotkey
        If btn IsNot Nothing Then btn.Invalidate()
        SaveItemSettings(item)
    End Sub

    ''' <summary>
    ''' Opens a small modal dialog and returns the first non-modifier key combination pressed, as
    ''' text such as "Ctrl+Alt+F5", or Nothing on cancel.
    ''' </summary>
    Private Function CaptureHotkey() As String
        Dim result As String = Nothing

        Using captureDialog As New Form()
            captureDialog.Text = "设置快捷键"
            captureDialog.FormBorderStyle = FormBorderStyle.FixedDialog
            captureDialog.StartPosition = FormStartPosition.CenterParent
            captureDialog.ClientSize = New Size(300, 80)
            captureDialog.MinimizeBox = False
            captureDialog.MaximizeBox = False
            captureDialog.ShowInTaskbar = False
            ' KeyPreview lets the form receive key events even though the docked label covers the
            ' whole client area.
            captureDialog.KeyPreview = True
            captureDialog.BackColor = ThemeColors.BgDark
            captureDialog.ForeColor = ThemeColors.TextWhite

            Dim hintLabel As New Label() With {
                .Text = "请按下快捷键（按 Escape 取消）",
                .AutoSize = False,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Dock = DockStyle.Fill
            }
            captureDialog.Controls.Add(hintLabel)

            AddHandler captureDialog.KeyDown,
            Sub(s, ev)
                If ev.KeyCode = Keys.Escape Then
                    captureDialog.DialogResult = DialogResult.Cancel
                    Return
                End If
                ' A bare Ctrl, Shift, Alt (Keys.Menu) or Windows key is ignored, so the dialog
                ' keeps waiting until a real key arrives together with its modifiers. Escape is
                ' checked first and can therefore never become a hotkey.
                If ev.KeyCode = Keys.ControlKey OrElse ev.KeyCode = Keys.ShiftKey OrElse
                   ev.KeyCode = Keys.Menu OrElse ev.KeyCode = Keys.LWin OrElse ev.KeyCode = Keys.RWin Then Return
                ' Modifiers always come in the order Ctrl, Alt, Shift, the order KeyDataToString
                ' matches in, so pressing Shift+Ctrl+F5 is stored as "Ctrl+Shift+F5".
                Dim parts As New List(Of String)
                If ev.Control Then parts.Add("Ctrl")
                If ev.Alt Then parts.Add("Alt")
                If ev.Shift Then parts.Add("Shift")
                ' The key part is the Keys enum name, so the digit 1 becomes "D1" and F5 stays
                ' "F5".
                parts.Add(ev.KeyCode.ToString())
                result = String.Join("+", parts)
                captureDialog.DialogResult = DialogResult.OK
            End Sub

            If captureDialog.ShowDialog(Me) = DialogResult.OK Then
                Return result
            End If
        End Using
        Return Nothing
    End Function

    Private Sub 变调ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 变调ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        ShowPitchDialog(item)
    End Sub

    Private Sub 变速设置ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 变速设置ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        ShowSpeedDialog(item)
    End Sub

    ''' <summary>
    ''' Lets the user set the item's playback speed with a slider.
    ''' </summary>
    Private Sub ShowSpeedDialog(item As SoundItem)
        ' 倍速改完立刻静默保存，不要求点“确定”才写入。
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

            Dim lblName As New Label() With {.Text = item.DisplayName(), .Font = New Font("微软雅黑", 14, FontStyle.Bold), .ForeColor = ThemeColors.TextLightCyan, .Location = New Point(20, 16), .Size = New Size(380, 28), .TextAlign = ContentAlignment.MiddleCenter}
            Dim lblValue As New Label() With {.Location = New Point(20, 48), .Size = New Size(380, 32), .Font = New Font("微软雅黑", 14, FontStyle.Bold), .ForeColor = ThemeColors.TextWhite, .TextAlign = ContentAlignment.MiddleCenter}
            ' The slider's integer range 1..30 stands for 0.1x..3.0x in steps of 0.1. Minimum and
            ' Maximum come before Value in the initializer so the value is range-checked against
            ' 1..30 rather than the TrackBar default. The stored ratio is clamped first; CInt
            ' rounds to even, so 1.25 gives 12 (1.2x) and 3.7 clamps to 30.
            Dim trk As New TrackBar() With {.Minimum = 1, .Maximum = 30, .Value = CInt(Math.Max(0.1, Math.Min(3.0, item.SpeedRatio)) * 10), .TickFrequency = 1, .SmallChange = 1, .LargeChange = 1, .Location = New Point(28, 84), .Size = New Size(364, 45), .BackColor = ThemeColors.BgDark, .ForeColor = ThemeColors.TextLightCyan}
            Dim l01 As New Label() With {.Text = "0.1", .Location = New Point(28, 130), .Size = New Size(50, 22), .ForeColor = ThemeColors.TextLightCyan}
            Dim l1 As New Label() With {.Text = "1.0", .Location = New Point(123, 125), .Size = New Size(50, 22), .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = ThemeColors.TextWhite}
            Dim l3 As New Label() With {.Text = "3.0", .Location = New Point(342, 130), .Size = New Size(50, 22), .TextAlign = ContentAlignment.TopRight, .ForeColor = ThemeColors.TextLightCyan}

            Dim applySpeed = Sub()
                                 BankManager.SavePages(_pages)
                                 UpdateItemSpeed(item)
                             End Sub

            AddHandler trk.ValueChanged,
                Sub(s, ev)
                    ' Assigning Value in the initializer happens before this handler is attached,
                    ' so opening the dialog does not trigger a save. Every later tick writes
                    ' SpeedRatio, saves all pages and pushes the new tempo to the live player.
                    Dim value = trk.Value * 0.1
                    item.SpeedRatio = value
                    lblValue.Text = value.ToString("0.0") & " 倍速"
                    applySpeed()
                End Sub

            ' The initial label shows the stored ratio, not the clamped slider position.
            lblValue.Text = item.SpeedRatio.ToString("0.0") & " 倍速"

            dlg.Controls.AddRange({lblName, lblValue, trk, l01, l1, l3})
            dlg.ShowDialog(Me)
        End Using

        ' Saves once more after the dialog closes, even when the slider was never moved.
        BankManager.SavePages(_pages)
    End Sub

    ''' <summary>
    ''' Same pattern as ShowSpeedDialog, but for pitch in whole semitones from -12 to +12, applied
    ''' live on each slider change.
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

            Dim lblName As New Label() With {.Text = item.DisplayName(), .Font = New Font("微软雅黑", 14, FontStyle.Bold), .ForeColor = ThemeColors.TextLightCyan, .Location = New Point(20, 16), .Size = New Size(380, 28), .TextAlign = ContentAlignment.MiddleCenter}
            Dim lblValue As New Label() With {.Location = New Point(20, 48), .Size = New Size(380, 32), .Font = New Font("微软雅黑", 14, FontStyle.Bold), .ForeColor = ThemeColors.TextWhite, .TextAlign = ContentAlignment.MiddleCenter}
            ' The stored semitone count is clamped into the slider range, so a stored 15 opens at
            ' +12.
            Dim trk As New TrackBar() With {.Minimum = -12, .Maximum = 12, .Value = Math.Max(-12, Math.Min(12, item.PitchSemitones)), .TickFrequency = 1, .SmallChange = 1, .LargeChange = 1, .Location = New Point(28, 84), .Size = New Size(364, 45), .BackColor = ThemeColors.BgDark, .ForeColor = ThemeColors.TextLightCyan}
            Dim lNeg As New Label() With {.Text = "-12", .Location = New Point(28, 130), .Size = New Size(50, 22), .ForeColor = ThemeColors.TextLightCyan}
            Dim lZero As New Label() With {.Text = "0", .Location = New Point(197, 125), .Size = New Size(30, 22), .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = ThemeColors.TextWhite}
            Dim lPos As New Label() With {.Text = "+12", .Location = New Point(342, 130), .Size = New Size(50, 22), .TextAlign = ContentAlignment.TopRight, .ForeColor = ThemeColors.TextLightCyan}

            Dim applyPitch = Sub()
                                 BankManager.SavePages(_pages)
                                 UpdateItemPitch(item)
                             End Sub

            AddHandler trk.ValueChanged,
                Sub(s, ev)
                    Dim value = trk.Value
                    item.PitchSemitones = value
                    ' Positive values get an explicit "+" (for example "+3 半音"); zero and negative
                    ' values use plain ToString, such as "0" and "-5".
                    lblValue.Text = If(value > 0, "+" & value, value.ToString()) & " 半音"
                    applyPitch()
                End Sub

            lblValue.Text = If(item.PitchSemitones > 0, "+" & item.PitchSemitones, item.PitchSemitones.ToString()) & " 半音"

            dlg.Controls.AddRange({lblName, lblValue, trk, lNeg, lZero, lPos})
            dlg.ShowDialog(Me)
        End Using

        SaveItemSettings(item)
    End Sub

    Private Sub 删除快捷键ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 删除快捷键ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        ' Does nothing when there is no hotkey to remove, so the status text only changes when
        ' something was actually cleared.
        If item Is Nothing OrElse String.IsNullOrEmpty(item.Hotkey) Then Return
        item.Hotkey = ""
        Dim btn = FindButtonForItem(item)
        If btn IsNot Nothing Then btn.Invalidate()
        SaveItemSettings(item)
        Label5.Text = "已删除快捷键"
    End Sub

    ' 主页面按钮右键菜单 - 为单个按钮添加唱词
    ' 关联 txt 唱词文件为单首歌曲
    Private Sub MiSoundAddLyrics_Click(sender As Object, e As EventArgs) Handles miSoundAddLyrics.Click
        ' Attaches a chosen lyrics file to the item. The filter also allows any file type, so the
        ' path is not checked for format here.
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return

        Dim btn = FindButtonForItem(item)
        Using ofd As New OpenFileDialog()
            ofd.Filter = "唱词文本 (*.txt;*.lrc;*.lst)|*.txt;*.lrc;*.lst|所有文件 (*.*)|*.*"
            ofd.Title = "选择本歌曲的唱词文件（格式：[mm:ss.ff]唱词）"
            If ofd.ShowDialog() <> DialogResult.OK Then Return
            item.LyricsFile = ofd.FileName
            ' The cached flag is set directly because the file was just picked from disk.
            item.CachedLyricsExists = True
            If btn IsNot Nothing Then btn.Invalidate()
            BankManager.SavePages(_pages)
            ' 若该歌曲正在播放，立即加载唱词
            If FindPlayerForItem(item) IsNot Nothing Then
                LoadLyricsForItem(item, -1)
            End If
            Label5.Text = "已设置唱词：" & Path.GetFileName(ofd.FileName)
        End Using
    End Sub
    ' 从歌曲上移除唱词文件
    Private Sub MiSoundRemoveLyrics_Click(sender As Object, e As EventArgs) Handles miSoundRemoveLyrics.Click
        ' Clears the lyrics path. If the item is playing, the lyrics grid, _currentLyrics and
        ' Panel3 are emptied and the track info is redrawn for the current play-request
        ' generation.
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return

        item.LyricsFile = ""
        Dim btn = FindButtonForItem(item)
        If btn IsNot Nothing Then btn.Invalidate()

        If FindPlayerForItem(item) IsNot Nothing Then
            dgvLyrics.Rows.Clear()
            _currentLyrics = New List(Of LyricsLine)()
            Panel3.SetLyrics(New List(Of LyricsLine)())
            ShowTrackInfo(item, _playRequestGen)
        End If

        BankManager.SavePages(_pages)
        Label5.Text = "已删除唱词"
        ' Hides the lyrics panel whether or not the item was playing.
        TableLayoutPanel4.Visible = False
    End Sub

    ' 主页面按钮右键菜单 - 查看唱词
    ' 使用记事本打开该歌曲的唱词文件
    Private Sub MiSoundOpenLyrics_Click(sender As Object, e As EventArgs) Handles miSoundOpenLyrics.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        ' A blank LyricsFile also fails File.Exists, so it takes this early return too.
        If Not File.Exists(item.LyricsFile) Then
            Label5.Text = "唱词文件不存在：" & item.LyricsFile
            Return
        End If
        Try
            ' The path is wrapped in quotes so paths with spaces reach Notepad as a single
            ' argument. Start failures are reported on the status line instead of being thrown.
            Process.Start("notepad.exe", """" & item.LyricsFile & """")
        Catch ex As Exception
            Label5.Text = "无法打开记事本：" & ex.Message
        End Try
    End Sub


    Private Sub MiSoundOpenLyricsFolder_Click(sender As Object, e As EventArgs) Handles miSoundOpenLyricsFolder.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        If Not File.Exists(item.LyricsFile) Then
            Label5.Text = "唱词文件不存在：" & item.LyricsFile
            Return
        End If
        Try
            ' explorer's "/select," switch opens the containing folder with the file highlighted.
            ' The quotes keep paths with spaces intact.
            Process.Start("explorer.exe", "/select,""" & item.LyricsFile & """")
        Catch ex As Exception
            Label5.Text = "无法打开目录：" & ex.Message
        End Try
    End Sub

    ' 打开源文件所在的资源管理器
    Private Sub MiSoundShowInExplorer_Click(sender As Object, e As EventArgs) Handles miSoundShowInExplorer.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        ' Checks that the file exists before launching explorer, so a missing source is reported
        ' on the status line instead.
        If String.IsNullOrEmpty(item.FilePath) OrElse Not File.Exists(item.FilePath) Then
            Label5.Text = "文件不存在"
            Return
        End If
        Try
            Process.Start("explorer.exe", "/select,""" & item.FilePath & """")
        Catch ex As Exception
            Label5.Text = "无法打开资源管理器：" & ex.Message
        End Try
    End Sub
    ' 主页面按钮右键菜单 - 删除歌曲按钮
    ' 这不会删除本地硬盘上的歌曲文件，只是删除了本软件播放列表中的一个按钮
    ' 右键选中集合多选情况下，允许一次性删除多个歌曲按钮
    Private Sub MiSoundDelete_Click(sender As Object, e As EventArgs) Handles miSoundDelete.Click
        ' Removes the selected items from the current bank. When the selection is empty, it falls
        ' back to the right-clicked item, but only if that item belongs to the current bank.
        If _currentBank Is Nothing Then Return
        Dim items = GetSelectedItems()
        If items.Count = 0 Then
            Dim cur = TryCast(cmsSound.Tag, SoundItem)
            If cur IsNot Nothing AndAlso _currentBank.Items.Contains(cur) Then items.Add(cur)
        End If
        If items.Count = 0 Then Return
        Dim msg As String
        If items.Count = 1 Then
            msg = "确定要从当前合集中移除 [" & items(0).DisplayName() & "] 吗？" & Environment.NewLine &
                  "不会删除磁盘上的源文件。"
        Else
            msg = "确定要从当前合集中移除选中的 " & items.Count & " 个音频吗？" & Environment.NewLine &
                  "不会删除磁盘上的源文件。"
        End If

        Dim confirm = MessageBox.Show(msg, "删除", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirm <> DialogResult.Yes Then Return

        ' If any of the items has an active player, all playback is stopped before removal, so no
        ' player is left pointing at an item that is no longer in the bank.
        Dim needStop = items.Any(Function(item) FindPlayerForItem(item) IsNot Nothing)
        If needStop Then StopAllPlayback(False, False)

        For Each item In items
            _currentBank.Items.Remove(item)
        Next
        ' The selection is cleared because it may still reference the removed items; the buttons
        ' and the bank list are then rebuilt from the changed Items.
        _selectedSoundItems.Clear()
        RefreshSoundButtons()
        RefreshBankList()

        BankManager.SavePages(_pages)
        Label5.Text = "已从当前合集中移除 " & items.Count & " 个音频"
    End Sub

    Private Sub 单曲循环ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 单曲循环ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        ' Sets the per-item loop flag, which is separate from the window-wide _loopOne mode
        ' toggled by Button5.
        item.SingleLoop = True
        SaveItemSettings(item)
        Dim btn = FindButtonForItem(item)
        If btn IsNot Nothing Then btn.Invalidate()
        Label5.Text = "单曲循环：开  " & item.DisplayName()
    End Sub

    Private Sub 取消单曲循环ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 取消单曲循环ToolStripMenuItem.Click
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        item.SingleLoop = False
        SaveItemSettings(item)
        Dim btn = FindButtonForItem(item)
        If btn IsNot Nothing Then btn.Invalidate()
        Label5.Text = "单曲循环：关  " & item.DisplayName()
    End Sub

    Private Sub MiAddSounds_Click(sender As Object, e As EventArgs) Handles miAddSounds.Click
        AddSoundsToBank()
    End Sub

    ''' <summary>
    ''' Resets the played marker on every item of the current bank. When the bank is empty, or
    ''' nothing has been played yet, it only reports that on the status line.
    ''' </summary>
    Private Sub MiClearPage_Click(sender As Object, e As EventArgs) Handles miClearPage.Click
        If _currentBank Is Nothing Then Return
        If _currentBank.Items.Count = 0 Then
            Label5.Text = "当前合集为空"
            Return
        End If
        Dim anyPlayed = False
        For Each it In _currentBank.Items
            If it.HasPlayed Then anyPlayed = True : Exit For
        Next
        If Not anyPlayed Then
            Label5.Text = "当前合集无已播放项"
            Return
        End If
        ' SaveItemSettings writes all pages on every call, so this loop saves once per item.
        For Each item In _currentBank.Items
            item.HasPlayed = False
            SaveItemSettings(item)
        Next
        UpdateButtonViewport()
        RefreshSelectionVisuals()
        Label5.Text = "已恢复当前合集所有按钮颜色"
    End Sub

    ''' <summary>
    ''' Imports one or more audio files into the current bank.
    ''' </summary>
    Private Sub AddSoundsToBank()
        ' 右键合集唯一内容都是音频，因此它也承担批量导入音频的职责。
        If _currentBank Is Nothing Then
            MessageBox.Show("请先在左侧合集列表添加一个合集。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using ofd As New OpenFileDialog()
            ofd.Filter = AUDIO_FILTER
            ofd.Title = "选择音频文件（可多选）"
            ofd.Multiselect = True
            If ofd.ShowDialog() <> DialogResult.OK Then Return

            Dim placeSX As Integer = -1, placeSY As Integer = -1
            ' A non-negative _panelRightClickPoint means the import came from right-clicking empty
            ' grid space. Files are then placed from that cell onward, or from the next free cell
            ' if it is taken. Otherwise -1 is passed through as the grid position.
            If _panelRightClickPoint.X >= 0 AndAlso _panelRightClickPoint.Y >= 0 Then
                Dim cell = PointToGrid(_panelRightClickPoint)
                placeSX = cell.X : placeSY = cell.Y
                If IsGridOccupied(placeSX, placeSY) Then
                    Dim free = FindNearestFreeGrid(placeSX, placeSY)
                    placeSX = free.X : placeSY = free.Y
                End If
            End If
            Dim added = 0
            For Each fp In ofd.FileNames
                If AddSoundFile(fp, placeSX, placeSY) Then
                    added += 1
                    ' After each successful add the cursor moves right and wraps to the next row
                    ' at MaxGridCols. Example with 4 columns starting at (3,0): the first file
                    ' goes to (3,0) and the second to (0,1), or the next free cell after it. Files
                    ' that fail to add do not move the cursor.
                    If placeSX >= 0 Then
                        placeSX += 1
                        If placeSX >= MaxGridCols() Then
                            placeSX = 0
                            placeSY += 1
                        End If
                        If placeSX >= 0 AndAlso placeSY >= 0 AndAlso IsGridOccupied(placeSX, placeSY) Then
                            Dim free = FindNearestFreeGrid(placeSX, placeSY)
                            placeSX = free.X : placeSY = free.Y
                        End If
                    End If
                End If
            Next
            ' The click point is cleared so a later import from the menu does not reuse the old
            ' position.
            _panelRightClickPoint = New Point(-1, -1)
            RefreshBankList() : RefreshSoundButtons()
            BankManager.SavePages(_pages)
            Label5.Text = "已添加 " & added & " 个音频"
        End Using
    End Sub

    ' 在网格中寻找最近的空闲格子
    Private Function FindNearestFreeGrid(sx As Integer, sy As Integer) As Point
        If _currentBank Is Nothing Then Return New Point(0, 0)
        Dim cols = MaxGridCols()
        if cols < 1 Then cols = 1

        For y = sy To sy + 1000
            For x = 0 To cols - 1
                ' Cells left of sx are skipped only on the starting row. Example with 4 columns
                ' from (2,1) where (2,1) and (3,1) are taken: the next cell checked is (0,2).
                If y = sy AndAlso x < sx Then Continue For
                If Not IsGridOccupied(x, y) Then Return New Point(x, y)
            Next
        Next

        Return New Point(0, 0)
    End Function

    ''' <summary>
    ''' Places an item after the last occupied cell of the bottom-most row used by the other items,
    ''' ignoring the item's own position.
    ''' </summary>
    Private Sub AssignNextGrid(item As SoundItem)
        If item Is Nothing OrElse _currentBank Is Nothing Then Return

        Dim maxY = -1
        For Each it In _currentBank.Items
            If it IsNot item AndAlso it.GridY > maxY Then maxY = it.GridY
        Next

        Dim nextX = 0
        ' With no other items maxY stays -1 and the start becomes (0,0). Example: others at (0,2)
        ' and (2,2) give (3,2) with 4 columns. With (3,2) also taken, nextX reaches 4 and wraps to
        ' (0,3).
        Dim nextY = Math.Max(0, maxY)
        For Each it In _currentBank.Items
            If it IsNot item AndAlso it.GridY = nextY AndAlso it.GridX >= nextX Then nextX = it.GridX + 1
        Next

        Dim cols = MaxGridCols()
        if cols < 1 Then cols = 1
        If nextX >= cols Then
            nextX = 0
            nextY += 1
        End If

        ' The final cell still goes through FindNearestFreeGrid, so an occupied computed cell
        ' moves on to the next free one.
        Dim cell = FindNearestFreeGrid(nextX, nextY)
        item.GridX = cell.X
        item.GridY = cell.Y
    End Sub

    ''' <summary>
    ''' Adds one file to _currentBank and returns False only for an empty path or a missing file.
    ''' The parameter named path hides the Path class, hence the IO.Path qualification below.
    ''' </summary>
    Private Function AddSoundFile(path As String, gridX As Integer, gridY As Integer) As Boolean
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return False

        Dim name = IO.Path.GetFileNameWithoutExtension(path)
        Dim newItem As New SoundItem(name, path, 0.0, "")
        Label5.Text = "正在读取时长..."
        ' DoEvents lets the status text repaint before the duration read, which runs synchronously
        ' and may take a while.
        Application.DoEvents()
        newItem.Duration = GetAudioDuration(path)
        newItem.GridX = gridX
        ' Grid coordinates are stored as given, including -1 when no placement was chosen.
        newItem.GridY = gridY

        _currentBank.Items.Add(newItem)
        Return True
    End Function

    ''' <summary>
    ''' Maps the 0..100 slider to 0..1 and clamps it: 75 gives 0.75 and 130 gives 1.0. Without a
    ''' slider the volume is 1.
    ''' </summary>
    Private Sub ApplyVolumeToAll()
        Dim vol As Single = 1.0F
        If VolumeSlider1 IsNot Nothing Then
            vol = Math.Max(0.0F, Math.Min(1.0F, VolumeSlider1.Value / 100.0F))
        End If
        For Each p In _activePlayers
            Try
                ' An exception from one player is swallowed so the remaining players still get the
                ' new volume.
                If p.VolumeProvider IsNot Nothing Then p.VolumeProvider.Volume = vol
            Catch
            End Try
        Next
    End Sub

    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        ShowDeviceSettingsDialog()
    End Sub

    Private Sub ShowDeviceSettingsDialog()
        ' The dialog is seeded with the current settings. Each change event is handled while it is
        ' still open, so settings take effect and are saved immediately, not when it closes.
        Using dlg As New DeviceSettingsForm(_outputDeviceName, _midiInputDeviceName, _midiOutputDeviceName, _lyricsAutoPlayEnabled, _midiCenterNote, _mtcFps, _topMostEnabled, _spectrumEnabled, _waveformEnabled, _lyricsListEnabled, _soundButtonScale)
            AddHandler dlg.AudioOutputDeviceChanged, AddressOf DeviceSettingsForm_AudioOutputDeviceChanged
            AddHandler dlg.MidiInputDeviceChanged, AddressOf DeviceSettingsForm_MidiInputDeviceChanged
            AddHandler dlg.MidiOutputDeviceChanged, AddressOf DeviceSettingsForm_MidiOutputDeviceChanged
            AddHandler dlg.LyricsAutoPlayChanged, AddressOf DeviceSettingsForm_LyricsAutoPlayChanged
            AddHandler dlg.MidiCenterNoteChanged, AddressOf DeviceSettingsForm_MidiCenterNoteChanged
            AddHandler dlg.MtcFpsChanged, AddressOf DeviceSettingsForm_MtcFpsChanged
            AddHandler dlg.TopMostChanged, AddressOf DeviceSettingsForm_TopMostChanged
            AddHandler dlg.SpectrumEnabledChanged, AddressOf DeviceSettingsForm_SpectrumEnabledChanged
            AddHandler dlg.WaveformEnabledChanged, AddressOf DeviceSettingsForm_WaveformEnabledChanged
            AddHandler dlg.LyricsListEnabledChanged, AddressOf DeviceSettingsForm_LyricsListEnabledChanged
            AddHandler dlg.SoundButtonScaleChanged, AddressOf DeviceSettingsForm_SoundButtonScaleChanged

            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Watches WM_DEVICECHANGE to notice audio hardware being added or removed.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_DEVICECHANGE Then
            Dim eventId As Integer = CInt(m.WParam)
            Dim shouldRefresh As Boolean = False

            Select Case eventId
                ' DBT_DEVNODES_CHANGED carries no payload and always triggers a refresh.
                Case DBT_DEVNODES_CHANGED
                    shouldRefresh = True
                Case DBT_DEVICEARRIVAL, DBT_DEVICEREMOVECOMPLETE
                    If m.LParam <> IntPtr.Zero Then
                        Try
                            ' The common header is read first to learn the broadcast type; only
                            ' device-interface broadcasts are then re-read as the larger structure
                            ' and matched on the volume interface class GUID.
                            Dim hdr As DEV_BROADCAST_HDR = Marshal.PtrToStructure(Of DEV_BROADCAST_HDR)(m.LParam)
                            If hdr.dbch_devicetype = DBT_DEVTYP_DEVICEINTERFACE Then
                                Dim iface As DEV_BROADCAST_DEVICEINTERFACE = Marshal.PtrToStructure(Of DEV_BROADCAST_DEVICEINTERFACE)(m.LParam)
                                If iface.dbcc_classguid = GUID_DEVINTERFACE_VOLUME Then
                                    shouldRefresh = True
                                End If
                            End If
                        Catch
                            ' ignore parsing errors
                        End Try
                    End If
            End Select

            If shouldRefresh Then
                ScheduleOutputDeviceRefresh()
            End If
        End If
        ' The base procedure runs for every message, including device changes, so normal window
        ' handling is never skipped.
        MyBase.WndProc(m)
    End Sub

    Private Sub ScheduleOutputDeviceRefresh()
        Dim nowTick As Long = Stopwatch.GetTimestamp()
        ' Converts the Stopwatch tick difference to milliseconds. For example, with a frequency of
        ' 10,000,000 a gap of 3,000,000 ticks is 300 ms and is ignored. Notifications inside the
        ' 500 ms window are dropped, not queued.
        Dim elapsed As Long = (nowTick - _lastDeviceChangeTick) * 1000 \ Stopwatch.Frequency
        If elapsed < 500 Then Return
        _lastDeviceChangeTick = nowTick
        RefreshOutputDeviceList(False)
    End Sub

    ''' <summary>
    ''' Re-resolves the configured output device and, when recreatePlayers is True, moves active
    ''' players onto it. Hot-plug refreshes pass False and so only update the device ID and save it.
    ''' </summary>
    Private Sub RefreshOutputDeviceList(Optional recreatePlayers As Boolean = False)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        ' The message can arrive off the UI thread, so the call is re-posted with BeginInvoke; the
        ' handle check above keeps that from running on a closed form.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() RefreshOutputDeviceList(recreatePlayers))
            Return
        End If
        Dim newCount As Integer = WaveOut.DeviceCount
        ' Without recreation requested, an unchanged device count means nothing needs
        ' re-resolving.
        If Not recreatePlayers AndAlso newCount = _outputDeviceCount Then
            Return
        End If
        _outputDeviceCount = newCount

        Dim newDeviceId As Integer = FindOutputDevice(_outputDeviceName)
        ' A -1 result means the saved name was not found. Only when the user never chose a device
        ' does it fall back to device 0 and remember that name; a device the user did choose stays
        ' unresolved at -1.
        If newDeviceId < 0 AndAlso Not _audioDeviceConfigured AndAlso newCount > 0 Then
            newDeviceId = 0
            _outputDeviceName = WaveOut.GetCapabilities(newDeviceId).ProductName
            _audioDeviceConfigured = True
        End If
        Dim deviceChanged As Boolean = (_currentOutputDeviceId <> newDeviceId)
        _currentOutputDeviceId = newDeviceId

        SaveAudioDeviceSettings()

        If Not recreatePlayers Then Return
        If deviceChanged AndAlso _activePlayers.Count > 0 Then
            If _currentOutputDeviceId < 0 Then
                StopAllPlayback(False)
                Label5.Text = "声卡输出已禁用"
            Else
                ' Iterates over a snapshot so changes to _activePlayers during recreation do not
                ' disturb the loop. Players that were paused or stopped are recreated with 0, so
                ' they do not start playing.
                Dim playersCopy = _activePlayers.ToArray()
                For Each info In playersCopy
                    If info Is Nothing OrElse info.WaveOut Is Nothing Then Continue For
                    Dim wasPlaying As Integer = If(info.IsPaused OrElse info.IsStopped, 0, 1)
                    Try
                        RecreatePlayerOutput(info, wasPlaying)
                    Catch ex As Exception
                        Label5.Text = "切换声卡失败：" & ex.Message
                    End Try
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches product names case-insensitively and returns the lowest matching ID, so of two
    ''' devices with the same name the first one wins.
    ''' </summary>
    Private Function FindOutputDevice(name As String) As Integer
        If String.IsNullOrEmpty(name) Then Return -1
        For devId As Integer = 0 To WaveOut.DeviceCount - 1
            If String.Equals(WaveOut.GetCapabilities(devId).ProductName, name, StringComparison.OrdinalIgnoreCase) Then
                Return devId
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The reader's CurrentTime advances in buffer-sized jumps, so between jumps the position is
    ''' extrapolated from a stopwatch started at the last jump. The estimate is capped at 0.25 s
    ''' past the raw value.
    ''' </summary>
    Private Function GetSmoothPos(p As PlayerInfo) As Double
        If p Is Nothing OrElse p.Reader Is Nothing Then Return 0.0
        Dim raw As Double = p.Reader.CurrentTime.TotalSeconds

        If raw < 0 Then
            raw = 0.0
        End If
        ' A negative SmoothPosPrevRaw marks an uninitialised player; the first call just anchors
        ' at the raw position.
        If p.SmoothPosPrevRaw < 0 Then
            p.SmoothPosAnchor = raw
            p.SmoothPosSW.Restart()
            p.SmoothPosPrevRaw = raw
            Return raw
        End If

        ' Raw moved forward, so the estimate re-anchors. A backwards jump such as a seek is not
        ' re-anchored here, which is what ResetSmoothPos is for.
        If raw > p.SmoothPosPrevRaw + 0.0001 Then
            p.SmoothPosAnchor = raw
            p.SmoothPosSW.Restart()
            p.SmoothPosPrevRaw = raw
            Return raw
        End If

        Dim estimated As Double = p.SmoothPosAnchor + p.SmoothPosSW.Elapsed.TotalSeconds
        ' Example: anchor 10.0 with raw stuck at 10.0. After 0.1 s this returns 10.1; after 0.4 s
        ' it is capped at 10.25. While paused the value sits at that cap.
        If estimated > raw + 0.25 Then
            estimated = raw + 0.25
        End If
        Return estimated
    End Function

    ''' <summary>
    ''' Re-anchors the smoothing at a known position, for example after a seek, so the next forward
    ''' raw step is measured from pos.
    ''' </summary>
    Private Sub ResetSmoothPos(p As PlayerInfo, pos As Double)
        If p Is Nothing Then Return
        p.SmoothPosAnchor = pos
        p.SmoothPosSW.Restart()
        p.SmoothPosPrevRaw = pos
    End Sub

    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        Dim item As SoundItem = _currentItem
        ' Missing files are passed as empty paths so the sync dialog opens without audio or
        ' lyrics.
        Dim audioPath As String = If(item IsNot Nothing AndAlso File.Exists(item.FilePath), item.FilePath, "")
        Dim lyricsPath As String = If(item IsNot Nothing AndAlso File.Exists(item.LyricsFile), item.LyricsFile, "")
        Dim lyricsSavePath As String = lyricsPath
        Using dlg As New LyricSyncForm(audioPath, lyricsSavePath)
            dlg.ShowDialog(Me)
            ' The follow-up (repaint, save, live lyrics reload) runs only when a file exists at
            ' lyricsSavePath after the dialog closes.
            If item IsNot Nothing AndAlso File.Exists(lyricsSavePath) Then
                Dim btn As Button = FindButtonForItem(item)
                If btn IsNot Nothing Then btn.Invalidate()
                BankManager.SavePages(_pages)
                If FindPlayerForItem(item) IsNot Nothing Then
                    LoadLyricsForItem(item, -1)
                End If
                Label5.Text = "歌词对时已保存：" & Path.GetFileName(lyricsSavePath)
            End If
        End Using
    End Sub

    ''' <summary>Applies the item's speed and pitch to its playing player.</summary>
    Private Sub UpdateItemSpeed(item As SoundItem)
        For Each pi In _activePlayers
            If pi.Item Is item AndAlso pi.PitchShifter IsNot Nothing Then
                ' Semitones become a frequency ratio of 2^(n/12): +12 gives 2.0, -12 gives 0.5 and
                ' +7 gives about 1.498.
                pi.PitchShifter.PitchScale = Math.Pow(2, item.PitchSemitones / 12.0)
                pi.PitchShifter.TempoScale = item.SpeedRatio
                ' The shifter is bypassed only when both pitch and tempo are neutral. Players
                ' without a PitchShifter are left unchanged.
                pi.PitchShifter.IsBypassed = (item.PitchSemitones = 0 AndAlso item.SpeedRatio = 1.0)
            End If
        Next
        FindButtonForItem(item)?.Invalidate()
    End Sub

    ''' <summary>
    ''' Pitch and tempo share one shifter, so the pitch update reuses the same routine.
    ''' </summary>
    Private Sub UpdateItemPitch(item As SoundItem)
        UpdateItemSpeed(item)
    End Sub

    Private Sub DeviceSettingsForm_AudioOutputDeviceChanged(sender As Object, e As EventArgs)
        _outputDeviceName = DirectCast(sender, DeviceSettingsForm).AudioOutputDeviceName
        ' Marking the device as configured stops RefreshOutputDeviceList from falling back to
        ' device 0. Passing True moves the players that are playing now.
        _audioDeviceConfigured = True
        RefreshOutputDeviceList(True)
    End Sub

    Private Sub DeviceSettingsForm_MidiInputDeviceChanged(sender As Object, e As EventArgs)
        _midiInputDeviceName = DirectCast(sender, DeviceSettingsForm).MidiInputDeviceName
        _midiInputConfigured = True
        ' The device named in the dialog is opened at once and the choice is then persisted.
        OpenMidiInput(FindMidiInputDevice(_midiInputDeviceName))
        SaveMidiDeviceSettings()
    End Sub

    Private Sub DeviceSettingsForm_MidiOutputDeviceChanged(sender As Object, e As EventArgs)
        _midiOutputDeviceName = DirectCast(sender, DeviceSettingsForm).MidiOutputDeviceName
        _midiOutputConfigured = True
        OpenMidiOutput(FindMidiOutputDevice(_midiOutputDeviceName))
        SaveMidiDeviceSettings()
    End Sub

    Private Sub DeviceSettingsForm_LyricsAutoPlayChanged(sender As Object, e As EventArgs)
        _lyricsAutoPlayEnabled = DirectCast(sender, DeviceSettingsForm).LyricsAutoPlayEnabled
        SaveLyricsAutoPlaySetting()
    End Sub

    Private Sub DeviceSettingsForm_MidiCenterNoteChanged(sender As Object, e As EventArgs)
        _midiCenterNote = DirectCast(sender, DeviceSettingsForm).MidiCenterNote
        SaveMidiDeviceSettings()
    End Sub

    Private Sub DeviceSettingsForm_MtcFpsChanged(sender As Object, e As EventArgs)
        _mtcFps = DirectCast(sender, DeviceSettingsForm).MtcFps
        SaveMidiDeviceSettings()
    End Sub

    Private Sub DeviceSettingsForm_TopMostChanged(sender As Object, e As EventArgs)
        _topMostEnabled = DirectCast(sender, DeviceSettingsForm).TopMostEnabled
        ' Applied to the window immediately, then persisted with the rest of the UI state.
        TopMost = _topMostEnabled
        SaveCurrentUiState()
    End Sub

    Private Sub DeviceSettingsForm_SpectrumEnabledChanged(sender As Object, e As EventArgs)
        _spectrumEnabled = DirectCast(sender, DeviceSettingsForm).SpectrumEnabled
        ' Turning the spectrum off resets the control so its last frame does not stay on screen;
        ' the waveform handler below does the same.
        If Not _spectrumEnabled Then SpectrumControl1.Reset()
        SaveCurrentUiState()
    End Sub

    Private Sub DeviceSettingsForm_WaveformEnabledChanged(sender As Object, e As EventArgs)
        _waveformEnabled = DirectCast(sender, DeviceSettingsForm).WaveformEnabled
        If Not _waveformEnabled Then WaveformControl1.Reset()
        SaveCurrentUiState()
    End Sub

    Private Sub DeviceSettingsForm_LyricsListEnabledChanged(sender As Object, e As EventArgs)
        _lyricsListEnabled = DirectCast(sender, DeviceSettingsForm).LyricsListEnabled
        ' Turning the list off only hides the panel; turning it on does not show it here.
        If Not _lyricsListEnabled Then TableLayoutPanel4.Visible = False
        SaveCurrentUiState()
    End Sub

    Private Sub DeviceSettingsForm_SoundButtonScaleChanged(sender As Object, e As EventArgs)
        _soundButtonScale = DirectCast(sender, DeviceSettingsForm).SoundButtonScaleValue
        ' The new scale is applied to the buttons before the UI state is saved.
        ApplySoundButtonScale()
        SaveCurrentUiState()
    End Sub

    Private Sub Button16_Click(sender As Object, e As EventArgs) Handles Button16.Click
        ' Keeps a single Search window, creating a new one only when none exists or the old one
        ' was disposed. Show(Me) makes this form its owner.
        If _searchForm Is Nothing OrElse _searchForm.IsDisposed Then
            _searchForm = New Search With {.OwnerForm = Me}
        End If
        If Not _searchForm.Visible Then _searchForm.Show(Me)
        ' Focuses the search box every time, including when the window was already open.
        _searchForm.ActivateSearchBox()
    End Sub

    Private Sub Button17_Click(sender As Object, e As EventArgs) Handles Button17.Click
        ' Reuses the menu handler, so the button behaves exactly like the clear-page menu entry.
        MiClearPage_Click(sender, e)
    End Sub

    Friend Function GetAllPages() As List(Of List(Of SoundBank))
        ' Returns the _pages list itself, not a copy, so changes made by the caller affect the
        ' live data that SavePages writes.
        Return _pages
    End Function

    ''' <summary>Shows the item's page and bank and selects its button (Search window).</summary>
    Friend Sub LocateSoundItem(bank As SoundBank, item As SoundItem)
        ' The bank is switched before the button lookup; a Nothing button is passed straight to
        ' SetKeyboardSelection.
        SwitchToBank(bank)
        SetKeyboardSelection(FindButtonForItem(item))
    End Sub

    ''' <summary>
    ''' Plays through the normal button click path without the extra True flag used by the
    ''' previous/next buttons. It does nothing when the item has no button.
    ''' </summary>
    Friend Sub PlayLocatedSoundItem(item As SoundItem)
        Dim btn As Button = FindButtonForItem(item)
        If btn IsNot Nothing Then SoundButton_Click(btn, EventArgs.Empty)
    End Sub

End Class
