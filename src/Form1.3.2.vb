' Handles part of the main form: saving and loading projects through BankManager, the window
' title, arrow-key and space-bar control of the sound button grid, and the owner-drawn list box
' with its hover marquee. _soundButtonMap links each grid button to its SoundItem. Keyboard
' navigation reads GridX/GridY from those items and maps results back to buttons with
' FindButtonForItem. _kbSelectedBtn holds the keyboard selection, and the button and list marquees
' share _marqueeTimer. Waveform range edits write start/end fractions into the current SoundItem
' and reposition any active PlayerInfo playing it through SeekTo.
Imports System.IO
Imports System.Xml.Serialization

Imports System.Media
Imports System.Runtime.InteropServices

Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Management


Imports NAudio.Wave
Imports NAudio.CoreAudioApi

Imports NAudio.Midi

Imports NAudio.Dsp
Imports NAudio.WinForms
Imports NAudio.Wave.SampleProviders

Imports RubberBandSharp

Imports System.Collections.Concurrent

Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages
Imports System.ComponentModel
Imports System.Web.UI

Partial Public Class Form1
    Inherits Form

    ' ── 数据模型 ─────────────────────────────────────────────

    ' ── 按键网格控件 ─────────────────────────────────────────

    ' ── 正在播放的播放器集合（支持同时播放多只）──

    ' ── 上一个播放的 item（用于波形控件跟随）──


    Private Sub UpdateProjectTitle()
        Dim projectFileName As String = Path.GetFileName(BankManager.GetDataFilePath())
        If String.IsNullOrEmpty(projectFileName) Then
            projectFileName = "默认工程.xml"
        End If
        Dim version = GetType(Form1).Assembly.GetName().Version
        Dim versionText As String = If(version Is Nothing, "", version.Major & "." & version.Minor & "." & version.Build)
        Me.Text = "GaltaTec 演出音频播放器 " & versionText & "    官网 www.player-site.example    当前工程：" & projectFileName
    End Sub

    Private Sub 工程另存为ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 工程另存为ToolStripMenuItem.Click
        Using dialog As New SaveFileDialog()
            dialog.Title = "工程另存为"
            dialog.Filter = "XML 文件 (*.xml)|*.xml"
            dialog.DefaultExt = "xml"
            dialog.AddExtension = True
            ' Offers the current project's name without its extension as the default file name.
            dialog.FileName = Path.GetFileNameWithoutExtension(BankManager.GetDataFilePath())

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' The new path is set before SaveCurrentUiState and SavePages run, so the following
            ' saves, the title and the remembered last project all use the chosen file.
            BankManager.SetDataFilePath(dialog.FileName)
            SetLastProjectPath(dialog.FileName)
            UpdateProjectTitle()
            SaveCurrentUiState()
            BankManager.SavePages(_pages)
            Label5.Text = "工程已另存为：" & Path.GetFileName(dialog.FileName)
        End Using
    End Sub

    Private Sub 载入工程ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 载入工程ToolStripMenuItem.Click
        Using dialog As New OpenFileDialog()
            dialog.Title = "载入工程"
            dialog.Filter = "XML 文件 (*.xml)|*.xml"
            dialog.Multiselect = False

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                ' Playback stops before the page data is replaced.
                StopAllPlayback(False)
                BankManager.SetDataFilePath(dialog.FileName)
                SetLastProjectPath(dialog.FileName)
                UpdateProjectTitle()
                ' EnsurePagesValid then pads the loaded list to at least four pages, so the page
                ' indexes used below exist.
                _pages = BankManager.LoadPages(5)
                EnsurePagesValid()

                ' These locals are passed into LoadUiState and read back afterwards, so their
                ' starting values act as defaults whenever it leaves them unchanged.
                Dim savedPage As Integer = 0
                Dim savedBankId As String = ""
                Dim savedTopMost As Boolean = False
                Dim savedSpectrumEnabled As Boolean = True
                Dim savedWaveformEnabled As Boolean = True
                Dim savedLyricsListEnabled As Boolean = True
                Dim vol As Integer = 100     ' 音量默认值：100
                Dim amp As Integer = 60
                Dim spd As Integer = 30

                BankManager.LoadUiState(savedPage, savedBankId, False, False, vol, amp, spd, savedTopMost, savedSpectrumEnabled, savedWaveformEnabled, savedLyricsListEnabled, "", False, "", False, "", False, True)

                ' The values returned in the amp and spd slots are stored as the MIDI centre note
                ' and the MTC frame rate.
                _midiCenterNote = amp
                _mtcFps = spd

                ' _restoringUiState stays True while controls such as the volume slider are set.
                ' Handlers that check it can tell restored values from user edits. The Finally
                ' block clears it even if loading throws.
                _restoringUiState = True
                _topMostEnabled = savedTopMost
                Me.TopMost = _topMostEnabled

                _spectrumEnabled = savedSpectrumEnabled
                _waveformEnabled = savedWaveformEnabled
                _lyricsListEnabled = savedLyricsListEnabled
                If Not _spectrumEnabled Then SpectrumControl1.Reset()
                If Not _waveformEnabled Then WaveformControl1.Reset()
                TableLayoutPanel4.Visible = False

                VolumeSlider1.Value = vol
                UpdateVolumeLabel()
                _restoringUiState = False

                ' The saved page is clamped to 0..3, so 7 becomes 3 and -1 becomes 0.
                SwitchPage(Math.Min(3, Math.Max(0, savedPage)))
                ' The saved bank is restored only if its Id matches a bank on that page. Otherwise
                ' the bank chosen by SwitchPage stays selected.
                If Not String.IsNullOrEmpty(savedBankId) Then
                    Dim restoredBank = GetPageBanks(_currentPage).FirstOrDefault(Function(bank) bank.Id = savedBankId)
                    If restoredBank IsNot Nothing Then SwitchToBank(restoredBank)
                End If

                UpdateBankButtons()
                Label5.Text = "工程已载入：" & Path.GetFileName(dialog.FileName)
            Catch ex As Exception
                Label5.Text = "载入工程失败：" & ex.Message
                MessageBox.Show("无法载入工程文件。", "载入工程", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                _restoringUiState = False
            End Try
        End Using
    End Sub

    ' ── ESC 停止所有播放 ──
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' ProcessCmdKey sees keys before the focused control does. Returning True for Escape, the
        ' arrows and Space consumes them, so focused buttons do not also react to them.
        If keyData = Keys.Escape Then
            StopAllPlayback(False)
            Return True
        ElseIf keyData = Keys.Left OrElse keyData = Keys.Right OrElse keyData = Keys.Up OrElse keyData = Keys.Down Then
            HandleArrowKey(keyData)
            Return True
        ElseIf keyData = Keys.Space Then
            ' 空格键：有选中按钮时触发其播放逻辑，否则暂停/继续全部
            If _kbSelectedBtn IsNot Nothing AndAlso _soundButtonMap.ContainsKey(_kbSelectedBtn) Then
                ' The selection is cleared after playing, so the next Space press toggles pause
                ' instead of playing the same button again.
                PlaySelectedButton()
                ClearKeyboardSelection()
            Else
                btnPause_Click(Nothing, EventArgs.Empty)
            End If
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ' ── 方向键导航 ──
    Private Sub HandleArrowKey(keyData As Keys)
        ' Only buttons that are still mapped and not disposed take part in navigation.
        Dim visibleBtns As New List(Of Button)
        For Each kv In _soundButtonMap
            If kv.Key IsNot Nothing AndAlso Not kv.Key.IsDisposed Then
                visibleBtns.Add(kv.Key)
            End If
        Next
        If visibleBtns.Count = 0 Then Return

        ' 当前选中按钮
        Dim curBtn As Button = Nothing
        ' The anchor is the keyboard selection if there is one, otherwise the button of the first
        ' active player. If neither exists, the top-left button is selected instead.
        If _kbSelectedBtn IsNot Nothing AndAlso _soundButtonMap.ContainsKey(_kbSelectedBtn) Then
            curBtn = _kbSelectedBtn
        ElseIf _activePlayers.Count > 0 Then
            ' 无手动选中时，同步第一个正在播放的按钮位置（避免已播放但未选中时找歪）
            Dim activeItem = _activePlayers(0)?.Item
            If activeItem IsNot Nothing Then
                curBtn = FindButtonForItem(activeItem)
                If curBtn IsNot Nothing AndAlso Not _soundButtonMap.ContainsKey(curBtn) Then
                    curBtn = Nothing
                End If
            End If
        End If

        ' With no anchor, the first key press only selects the top-left button and does not move.
        If curBtn Is Nothing Then
            SetKeyboardSelection(GetFirstButton())
            Return
        End If

        Dim curItem = _soundButtonMap(curBtn)
        If curItem Is Nothing Then
            SetKeyboardSelection(GetFirstButton())
            Return
        End If

        ' Movement uses grid coordinates from the items, not pixel positions, so rows may be
        ' sparse. For example, from (2,1) Left picks the largest X below 2 in row 1.
        Dim curX = curItem.GridX
        Dim curY = curItem.GridY
        Dim targetItem As SoundItem = Nothing

        Select Case keyData
            Case Keys.Left
                ' 优先同行上一格，回退上一行末尾
                targetItem = visibleBtns.Select(Function(b) _soundButtonMap(b)).
                    Where(Function(it) it.GridY = curY AndAlso it.GridX < curX).
                    OrderByDescending(Function(it) it.GridX).
                    FirstOrDefault()
                ' If nothing lies to the left in the row, Left wraps to the rightmost item of the
                ' nearest row above.
                If targetItem Is Nothing Then
                    targetItem = visibleBtns.Select(Function(b) _soundButtonMap(b)).
                        Where(Function(it) it.GridY < curY).
                        OrderByDescending(Function(it) it.GridY).
                        ThenByDescending(Function(it) it.GridX).
                        FirstOrDefault()
                End If

            Case Keys.Right
                ' 优先同行下一格，回退下一行开头
                targetItem = visibleBtns.Select(Function(b) _soundButtonMap(b)).
                    Where(Function(it) it.GridY = curY AndAlso it.GridX > curX).
                    OrderBy(Function(it) it.GridX).
                    FirstOrDefault()
                ' If nothing lies to the right in the row, Right wraps to the leftmost item of the
                ' nearest row below.
                If targetItem Is Nothing Then
                    targetItem = visibleBtns.Select(Function(b) _soundButtonMap(b)).
                        Where(Function(it) it.GridY > curY).
                        OrderBy(Function(it) it.GridY).
                        ThenBy(Function(it) it.GridX).
                        FirstOrDefault()
                End If

            ' Up and Down go to the nearest row and then the closest column. Ties keep map order
            ' because the LINQ sort is stable. From X=3 with items at X=1 and X=5 above, both are
            ' 2 away, and whichever comes first in the map wins.
            Case Keys.Up
                ' 上方最近的一行
                targetItem = visibleBtns.Select(Function(b) _soundButtonMap(b)).
                    Where(Function(it) it.GridY < curY).
                    OrderByDescending(Function(it) it.GridY).
                    ThenBy(Function(it) Math.Abs(it.GridX - curX)).
                    FirstOrDefault()

            Case Keys.Down
                ' 下方最近的一行
                targetItem = visibleBtns.Select(Function(b) _soundButtonMap(b)).
                    Where(Function(it) it.GridY > curY).
                    OrderBy(Function(it) it.GridY).
                    ThenBy(Function(it) Math.Abs(it.GridX - curX)).
                    FirstOrDefault()
        End Select

        ' The target item is mapped back to its button, because selection works on buttons.
        If targetItem IsNot Nothing Then
            Dim targetBtn = FindButtonForItem(targetItem)
            If targetBtn IsNot Nothing Then
                SetKeyboardSelection(targetBtn)
            End If
        Else
            ' At a grid edge with no keyboard selection yet, the anchor taken from the playing
            ' item is selected, so a highlight still appears.
            If _kbSelectedBtn Is Nothing Then SetKeyboardSelection(curBtn)
        End If
    End Sub

    ' 返回第一个可见按钮（左上角）
    Private Function GetFirstButton() As Button
        ' Scans for the smallest GridY, then the smallest GridX, skipping disposed buttons and
        ' null items. Returns Nothing when no entry qualifies, which SetKeyboardSelection accepts.
        Dim bestBtn As Button = Nothing
        Dim bestY = Integer.MaxValue
        Dim bestX = Integer.MaxValue
        For Each kv In _soundButtonMap
            Dim b = kv.Key
            If b Is Nothing OrElse b.IsDisposed Then Continue For
            Dim item = kv.Value
            If item Is Nothing Then Continue For
            If item.GridY < bestY OrElse (item.GridY = bestY AndAlso item.GridX < bestX) Then
                bestY = item.GridY
                bestX = item.GridX
                bestBtn = b
            End If
        Next
        Return bestBtn
    End Function

    ' 键盘导航时让焦点按钮尽量保持在面板中央，避免靠边时难以看清
    Private Sub KeepKeyboardSelectionCentered(btn As Windows.Forms.Control)
        ' Works only when the vertical scrollbar is shown. Otherwise the whole canvas already
        ' fits.
        If _canvas Is Nothing OrElse _vScroll Is Nothing OrElse Not _vScroll.Visible Then Return

        ' Puts the button's centre at the middle of the viewport, clamped to [0, canvas height -
        ' viewport]. For Top 500, Height 80 and a 400-pixel viewport, the target is
        ' 500+40-200=340. With a 600-pixel canvas the maximum is 200, so 200 is used.
        Dim targetValue As Integer = btn.Top + btn.Height \ 2 - Panel1.ClientSize.Height \ 2
        Dim maxValue As Integer = Math.Max(0, _canvas.Height - Panel1.ClientSize.Height)
        targetValue = Math.Max(0, Math.Min(targetValue, maxValue))
        If targetValue <> _vScroll.Value Then
            _vScroll.Value = targetValue
        End If

        ' Scrolling is done by moving the canvas up by the offset, kept in step with the scrollbar
        ' value.
        _canvas.Top = -targetValue
    End Sub

    ' ── 键盘选中按钮高亮／滚动文字管理 ──────────────────────
    Private Sub SetKeyboardSelection(btn As Button)
        ' The old selection's border is reset only while it still has the active colour. A border
        ' that has since been given another colour is left alone.
        If _kbSelectedBtn IsNot Nothing AndAlso Not ReferenceEquals(_kbSelectedBtn, btn) AndAlso Not _kbSelectedBtn.IsDisposed Then
            Try
                If _kbSelectedBtn.FlatAppearance.BorderColor = ThemeColors.BorderActive Then
                    _kbSelectedBtn.FlatAppearance.BorderColor = ThemeColors.BorderNormal
                    _kbSelectedBtn.FlatAppearance.BorderSize = 1
                    _kbSelectedBtn.Invalidate()
                End If
            Catch
            End Try
            ' A marquee running on the old selection stops with it.
            If ReferenceEquals(_marqueeBtn, _kbSelectedBtn) Then StopMarquee()
        End If
        ' The field is updated before the null/disposed check, so passing Nothing clears the
        ' selection.
        _kbSelectedBtn = btn
        If btn Is Nothing OrElse btn.IsDisposed Then Return
        KeepKeyboardSelectionCentered(btn)
        Try
            btn.FlatAppearance.BorderColor = ThemeColors.BorderActive
            btn.FlatAppearance.BorderSize = 2
            btn.Invalidate()
        Catch
        End Try
        ' Styling and measuring failures are swallowed so that navigation never throws.
        Try
            If TypeOf btn.Tag Is SoundItem Then
                Dim it = CType(btn.Tag, SoundItem)
                Dim dispName = it.DisplayName()
                If Not String.IsNullOrEmpty(it.Hotkey) Then dispName &= "  [" & it.Hotkey & "]"
                ' The measured name includes the hotkey suffix, plus 2 pixels. It scrolls only if
                ' wider than the button minus 16 pixels of padding.
                Dim tw = TextRenderer.MeasureText(dispName, _nameFont).Width + 2
                If tw > btn.Width - 16 Then
                    ' The scroll offset restarts only when the marquee moves to a different
                    ' button. Reselecting the same button keeps its position.
                    If Not ReferenceEquals(_marqueeBtn, btn) Then
                        _marqueeBtn = btn
                        _marqueeOffset = 0.0F
                    End If
                    _marqueeTextW = tw
                    If Not _marqueeTimer.Enabled Then _marqueeTimer.Start()
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub ClearKeyboardSelection()
        ' Unlike SetKeyboardSelection, this resets the border to normal whatever colour it
        ' currently has.
        If _kbSelectedBtn IsNot Nothing AndAlso Not _kbSelectedBtn.IsDisposed Then
            Try
                _kbSelectedBtn.FlatAppearance.BorderColor = ThemeColors.BorderNormal
                _kbSelectedBtn.FlatAppearance.BorderSize = 1
                _kbSelectedBtn.Invalidate()
            Catch
            End Try
            If ReferenceEquals(_marqueeBtn, _kbSelectedBtn) Then StopMarquee()
        End If
        _kbSelectedBtn = Nothing
    End Sub

    Private Sub PlaySelectedButton()
        ' Does nothing unless the selected button is still in the map. Otherwise it reuses the
        ' ordinary click handler.
        If _kbSelectedBtn Is Nothing OrElse Not _soundButtonMap.ContainsKey(_kbSelectedBtn) Then Return
        SoundButton_Click(_kbSelectedBtn, EventArgs.Empty, True)
    End Sub

    ' ── 波形控件范围变更时同步起止时间到当前 item ───────────
    Private Sub WaveformControl1_RangeChanged(sender As Object, e As WaveformControl.RangeEventArgs) Handles WaveformControl1.RangeChanged
        ' Ignores events with no total length, which also guards the divisions below.
        If WaveformControl1 Is Nothing OrElse e Is Nothing OrElse e.TotalMs <= 0 Then Return
        ' The item to edit is the current item, else the first active player's item, else the
        ' first item of the current bank.
        Dim item As SoundItem = _currentItem
        If item Is Nothing Then
            For Each pi In _activePlayers
                If pi?.Item IsNot Nothing Then
                    item = pi.Item
                    Exit For
                End If
            Next
        End If
        If item Is Nothing AndAlso _currentBank IsNot Nothing AndAlso _currentBank.Items.Count > 0 Then
            item = _currentBank.Items(0)
        End If
        If item Is Nothing Then Return
        ' Stored as fractions of the length, so StartMs 15000 of TotalMs 60000 gives 0.25.
        item.StartFrac = CDbl(e.StartMs) / CDbl(e.TotalMs)
        item.EndFrac = CDbl(e.EndMs) / CDbl(e.TotalMs)
        ' Later range events then keep editing this same item.
        _currentItem = item
        For Each pi In _activePlayers
            If ReferenceEquals(pi?.Item, item) Then
                Dim curSec As Double = pi.Reader.CurrentTime.TotalSeconds
                pi.StartSec = e.StartMs / 1000.0
                pi.EndSec = e.EndMs / 1000.0
                ' A playing instance whose position now falls before the new start or after the
                ' new end jumps to the start. Paused instances keep their position.
                If Not pi.IsPaused AndAlso pi.StartSec > curSec Then
                    SeekTo(pi, pi.StartSec)
                ElseIf Not pi.IsPaused AndAlso curSec > pi.EndSec Then
                    SeekTo(pi, pi.StartSec)
                End If
            End If
        Next
        ' Saves the item's settings before the new range is reported in the status label.
        SaveItemSettings(item)
        Label5.Text = "范围：开始 " & FormatMs(e.StartMs) & " / 结束 " & FormatMs(e.EndMs) & "（" & item.Name & "）"
    End Sub

    ''' <summary>
    ''' Formats ms as m:ss plus two digits of hundredths. 83456 gives 1 minute, 23 seconds and
    ''' 456\10=45, so "1:23.45". Negative input shows as 0:00.00.
    ''' </summary>
    Private Function FormatMs(ms As Integer) As String
        If ms < 0 Then ms = 0
        Dim totalSec As Integer = ms \ 1000
        Dim min As Integer = totalSec \ 60
        Dim sec As Integer = totalSec Mod 60
        Dim tenth As Integer = (ms Mod 1000) \ 10
        Return min & ":" & sec.ToString("00") & "." & tenth.ToString("00")
    End Function

    ' ── 从 item 同步起止范围到波形控件 ───────────────────────
    Private Sub SyncRangeSliderFromItem(item As SoundItem)
        If WaveformControl1 Is Nothing Then Return
        ' Sets _currentItem even for Nothing, so the next RangeChanged event targets this item.
        _currentItem = item
        If item Is Nothing OrElse item.Duration <= 0 Then
            WaveformControl1.SetRange(0.0, 1.0)
            Return
        End If
        ' Duration is in seconds. With Duration 120.5, StartFrac 0.1 and EndFrac 0, durMs is
        ' 120500, startMs is 12050 and endMs is 0. The end is not after the start, so it becomes
        ' 120500 and the range runs to the end.
        Dim durMs As Integer = CInt(item.Duration * 1000.0)
        Dim startMs As Integer = CInt(item.StartFrac * durMs)
        Dim endMs As Integer = CInt(item.EndFrac * durMs)
        If endMs <= startMs Then endMs = durMs
        WaveformControl1.SetRangeByMs(startMs, endMs, durMs)
    End Sub

    ' ── 播放位置跳转（丢弃 RubberBand 缓冲区，防止滞后幽灵音）──
    Private Sub SeekTo(p As PlayerInfo, sec As Double)
        Try
            If p Is Nothing OrElse p.Reader Is Nothing Then Return
            ' Negative targets are clamped to zero before setting the reader position.
            Dim newPos As Double = Math.Max(0, sec)
            p.Reader.CurrentTime = TimeSpan.FromSeconds(newPos)
            ' Resetting the pitch shifter drops audio it buffered at the old position, so that
            ' audio does not play after the jump.
            If p.PitchShifter IsNot Nothing Then p.PitchShifter.Reset()

            ' 重置 MTC 四分帧计数，避免跳转后帧计数错误
            p.LastMtcQuarter = CLng(Math.Floor(newPos * _mtcFps * 4)) - 1L
            ' Clearing this flag lets the full-frame state start over at the new position.
            p.MtcFullFrameSent = False

            ' 重置平滑播放位置，使其从新位置继续
            ResetSmoothPos(p, newPos)
        Catch
        End Try
    End Sub

    Private Sub EnsurePagesValid()
        ' Only pads to four pages and never removes extra ones.
        While _pages.Count < 4
            _pages.Add(New List(Of SoundBank))
        End While
    End Sub

    Private Function GetPageBanks(page As Integer) As List(Of SoundBank)
        EnsurePagesValid()
        ' Out-of-range pages return a new empty list that is not stored, so anything added to it
        ' is lost.
        If page < 0 OrElse page >= _pages.Count Then Return New List(Of SoundBank)
        Return _pages(page)
    End Function

    Private Function GetCurrentPageIndex() As Integer
        ' Returns -1 when no bank is current or when the current bank is on no page.
        If _currentBank Is Nothing Then Return -1
        For i As Integer = 0 To _pages.Count - 1
            If _pages(i).Contains(_currentBank) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Gives the current bank's position within its own page, or -1.
    ''' </summary>
    Private Function GetCurrentLocalIndex() As Integer
        If _currentBank Is Nothing Then Return -1
        Dim page = GetCurrentPageIndex()
        If page < 0 Then Return -1
        Return _pages(page).IndexOf(_currentBank)
    End Function

    Private Sub ListBox1_DrawItem(sender As Object, e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= ListBox1.Items.Count Then Return

        Dim isSelected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim isHovered = (e.Index = _listHoverIndex)
        Dim bounds = e.Bounds

        ' Only the selected colours depend on online mode; hover and normal colours are the same
        ' in both modes.
        Dim selBg = If(_onlineMode, Color.FromArgb(40, 95, 60), Color.FromArgb(55, 85, 95))
        Dim hoverBg = If(_onlineMode, Color.FromArgb(60, 60, 60), Color.FromArgb(60, 60, 60))
        Dim selLine = If(_onlineMode, Color.FromArgb(80, 230, 130), Color.FromArgb(80, 230, 250))
        Dim backColor = If(isSelected, selBg, If(isHovered, hoverBg, Color.FromArgb(40, 40, 40)))
        Dim foreColor = If(isSelected, Color.White, Color.FromArgb(220, 220, 220))

        Using backBrush As New SolidBrush(backColor)
            e.Graphics.FillRectangle(backBrush, bounds)
        End Using

        If isSelected Then
            Using lineBrush As New SolidBrush(selLine)
                e.Graphics.FillRectangle(lineBrush, bounds.X, bounds.Y, 4, bounds.Height)
            End Using
        End If

        ' Text ending in a parenthesised part is split at the last "(". "Intro (80%)" is drawn as
        ' a bold "Intro " followed by a smaller "(80%)".
        Dim text = ListBox1.Items(e.Index).ToString()
        Dim restorePart = text
        Dim volumePart = ""
        Dim parenIndex = text.LastIndexOf("("c)
        If parenIndex >= 0 AndAlso text.EndsWith(")") Then
            restorePart = text.Substring(0, parenIndex)
            volumePart = text.Substring(parenIndex)
        End If

        Dim textRect = New Rectangle(bounds.X + 8, bounds.Y, bounds.Width - 12, bounds.Height)

        Using nameFont As New Font(ListBox1.Font, FontStyle.Bold)
            ' The second font is one point smaller than the list font, but never below 8.
            Using volumeFont As New Font(ListBox1.Font.FontFamily, Math.Max(8.0F, ListBox1.Font.Size - 1.0F), FontStyle.Regular)
                Dim flags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter
                Dim restoreWidth = TextRenderer.MeasureText(restorePart, nameFont).Width

                TextRenderer.DrawText(e.Graphics, restorePart, nameFont, textRect, foreColor, flags)

                If volumePart.Length > 0 Then
                    ' The suffix starts right where the bold part ends, pulled back 2 pixels. It
                    ' is drawn in a lighter grey.
                    Dim volumeRect = New Rectangle(textRect.X + restoreWidth - 2, bounds.Y, textRect.Width - restoreWidth + 2, bounds.Height)
                    TextRenderer.DrawText(e.Graphics, volumePart, volumeFont, volumeRect, Color.FromArgb(200, 200, 200), flags)
                End If
            End Using
        End Using
        e.DrawFocusRectangle()

    End Sub

    Private Sub ListBox1_MouseEnter(sender As Object, e As EventArgs)
        ' Builds a mouse-move event at the cursor position, so hovering takes effect as soon as
        ' the mouse enters without waiting for it to move.
        ListBox1_MouseMove(sender, New MouseEventArgs(MouseButtons.None, 0, ListBox1.PointToClient(Cursor.Position).X, ListBox1.PointToClient(Cursor.Position).Y, 0))
    End Sub

    Private Sub ListBox1_MouseMove(sender As Object, e As MouseEventArgs)
        Dim idx = ListBox1.IndexFromPoint(e.Location)
        ' Work happens only when the hovered row changes. Then only the old and new rows are
        ' repainted, not the whole list.
        If idx <> _listHoverIndex Then
            Dim prevIdx = _listHoverIndex
            _listHoverIndex = idx
            HideListMarquee()
            If idx >= 0 Then
                Dim text = ListBox1.Items(idx).ToString()
                Using nameFont As New Font(ListBox1.Font, FontStyle.Bold)
                    ' Measures the full text, suffix included, in bold. Rows wider than the client
                    ' width minus 16 pixels get the scrolling overlay.
                    Dim textW = TextRenderer.MeasureText(text, nameFont).Width
                    If textW > ListBox1.ClientSize.Width - 16 Then
                        ShowListMarquee(idx)
                    End If
                End Using
            End If
            If prevIdx >= 0 AndAlso prevIdx < ListBox1.Items.Count Then
                ListBox1.Invalidate(ListBox1.GetItemRectangle(prevIdx))
            End If
            If idx >= 0 AndAlso idx < ListBox1.Items.Count Then
                ListBox1.Invalidate(ListBox1.GetItemRectangle(idx))
            End If
        End If
    End Sub

    Private Sub ListBox1_MouseLeave(sender As Object, e As EventArgs)
        Dim prevIdx = _listHoverIndex
        _listHoverIndex = -1
        HideListMarquee()
        ' The range check skips repainting when the row has been removed since it was hovered.
        If prevIdx >= 0 AndAlso prevIdx < ListBox1.Items.Count Then
            ListBox1.Invalidate(ListBox1.GetItemRectangle(prevIdx))
        End If
    End Sub

    Private Sub ShowListMarquee(index As Integer)
        If _listMarqueeOverlay Is Nothing Then Return
        Dim itemRect As Rectangle = ListBox1.GetItemRectangle(index)
        Dim isSelected = ListBox1.SelectedIndex = index
        ' These background colours are the same as DrawItem's, so the overlay blends with the row
        ' under it.
        Dim backColor = If(isSelected,
                           If(_onlineMode, Color.FromArgb(40, 95, 60), Color.FromArgb(55, 85, 95)),
                           If(_onlineMode, Color.FromArgb(60, 60, 60), Color.FromArgb(60, 60, 60)))
        _listMarqueeOverlay.SetText(ListBox1.Items(index).ToString(), isSelected, backColor)
        ' The overlay starts 12 pixels in, leaving the selection bar and left margin of the row
        ' visible.
        _listMarqueeOverlay.Location = New Point(12, itemRect.Y)
        _listMarqueeOverlay.Size = New Size(Math.Max(0, ListBox1.ClientSize.Width - 12), itemRect.Height)
        _listMarqueeOverlay.BringToFront()
        _listMarqueeOverlay.Visible = True
        ' The overlay uses the same timer as the button marquee and starts it if it is not already
        ' running.
        If Not _marqueeTimer.Enabled Then _marqueeTimer.Start()
    End Sub

    Private Sub HideListMarquee()
        If _listMarqueeOverlay IsNot Nothing Then
            _listMarqueeOverlay.Visible = False
        End If
    End Sub


    Private Sub ListBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseDown
        Dim idx = ListBox1.IndexFromPoint(e.Location)
        If e.Button = MouseButtons.Left AndAlso idx >= 0 Then
            ' 左键单击：设定选中
            ListBox1.SelectedIndex = idx
            ' When the clicked row is covered by a visible overlay, the overlay switches to
            ' selected colours itself, because it hides the row's own repaint.
            If idx = _listHoverIndex AndAlso _listMarqueeOverlay IsNot Nothing AndAlso _listMarqueeOverlay.Visible Then
                _listMarqueeOverlay.SetSelected(True,
                    If(_onlineMode, Color.FromArgb(40, 95, 60), Color.FromArgb(55, 85, 95)))
            End If
        ElseIf e.Button = MouseButtons.Right AndAlso idx >= 0 Then
            ' 右键单击：仅选中，不播放
            ListBox1.SelectedIndex = idx
        End If
    End Sub


End Class
