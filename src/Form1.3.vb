' Implements keyboard navigation over the grid of sound buttons, the waveform start/end range
' editor, and the owner-drawn bank list with its page bookkeeping. Arrow keys move a keyboard
' selection using each item's GridX/GridY. SetKeyboardSelection and ClearKeyboardSelection own the
' highlight border, canvas scrolling and the shared marquee state (_marqueeBtn, _marqueeOffset,
' _marqueeTimer). Range edits are stored on a SoundItem as fractions of its length and pushed to
' live players through SeekTo, which also resets pitch-shift and time-code state. List selection,
' folder drops and the add-folder menu all end in SwitchToBank, which clears per-bank state, syncs
' page and list index and rebuilds the buttons.
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.Midi
Imports Microsoft.Win32
Imports System.IO.Pipes
Imports System.Web.Script.Serialization
Imports System.Net.Sockets
Imports System.Net.Http
Imports System.Management
Imports System.Drawing.Drawing2D
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' 列表项字体缓存（窗体构造时一次性创建，避免每次 DrawItem 重建）

    Private Sub HandleArrowKey(keyData As Keys)
        ' 收集所有有效声音按钮
        Dim btns As New List(Of Button)
        ' The map can still hold buttons that have been disposed, so only live ones become
        ' navigation candidates.
        For Each kb As Button In _soundButtonMap.Keys
            If kb IsNot Nothing AndAlso Not kb.IsDisposed Then btns.Add(kb)
        Next
        ' With no live button there is nothing to move to, and the current selection is left
        ' untouched.
        If btns.Count = 0 Then Return

        ' 以键盘选中按钮为当前位置基准
        ' 用 GridX/GridY 而非 Location，避免 BeginInvoke 延迟布局与按键事件的排序问题
        Dim curBtn As Button = Nothing
        ' The stored selection counts only while it is still a key of the map, so a button left
        ' over from an earlier rebuild falls through to the player-based fallback.
        If _kbSelectedBtn IsNot Nothing AndAlso _soundButtonMap.ContainsKey(_kbSelectedBtn) Then
            curBtn = _kbSelectedBtn
        ElseIf _activePlayers.Count > 0 Then
            ' 若尚未有键盘选中，从正在发声项取一个作为起始
            Dim curPI As PlayerInfo = _activePlayers(0)
            If curPI IsNot Nothing AndAlso curPI.Item IsNot Nothing Then
                ' The button found for the playing item must also be a map key, because the
                ' lookups below index _soundButtonMap directly with it.
                curBtn = FindButtonForItem(curPI.Item)
                If curBtn IsNot Nothing AndAlso Not _soundButtonMap.ContainsKey(curBtn) Then
                    curBtn = Nothing
                End If
            End If
        End If

        If curBtn Is Nothing Then
            ' 没有任何基准，选第一个
            SetKeyboardSelection(GetFirstButton())
            Return
        End If

        ' 记录当前按钮的布局坐标，供区分"正下方行"和"同行"时使用
        Dim curItem As SoundItem = _soundButtonMap(curBtn)
        If curItem Is Nothing Then
            ' 防御性处理：映射遗漏（不应发生，但防止崩溃）
            SetKeyboardSelection(GetFirstButton())
            Return
        End If
        Dim curX As Integer = curItem.GridX  ' 使用 GridX/GridY，避免 BeginInvoke 异步更新 Location 导致判断失准
        Dim curY As Integer = curItem.GridY

        Dim best As SoundItem = Nothing

        ' Left and Right walk the grid in reading order and wrap across rows. Up and Down stay
        ' near the same column.
        Select Case keyData
            ' Example from (3,2): among row-2 buttons with GridX below 3, the largest GridX wins.
            ' If there is none, the nearest row above that has any button is used, taking its
            ' rightmost one. That row need not be row 1.
            Case Keys.Left
                ' 优先同行往左，其次上一行最右
                best = btns.Select(Function(b) _soundButtonMap(b)).
                    Where(Function(it) it.GridY = curY AndAlso it.GridX < curX).
                    OrderByDescending(Function(it) it.GridX).FirstOrDefault()
                If best Is Nothing Then
                    best = btns.Select(Function(b) _soundButtonMap(b)).
                        Where(Function(it) it.GridY < curY).
                        OrderByDescending(Function(it) it.GridY).
                        ThenByDescending(Function(it) it.GridX).FirstOrDefault()
                End If
            ' Mirror of Left: from (3,2) the smallest GridX above 3 in row 2 wins. Otherwise the
            ' leftmost button of the nearest lower row is chosen.
            Case Keys.Right
                ' 优先同行往右，其次下一行最左
                best = btns.Select(Function(b) _soundButtonMap(b)).
                    Where(Function(it) it.GridY = curY AndAlso it.GridX > curX).
                    OrderBy(Function(it) it.GridX).FirstOrDefault()
                If best Is Nothing Then
                    best = btns.Select(Function(b) _soundButtonMap(b)).
                        Where(Function(it) it.GridY > curY).
                        OrderBy(Function(it) it.GridY).
                        ThenBy(Function(it) it.GridX).FirstOrDefault()
                End If
            ' Up and Down rank first by row distance; within the nearest row the button in the
            ' nearest column is taken.
            Case Keys.Up
                ' Example from (5,4) with row 3 holding GridX 1 and 4: row 3 is nearest, and GridX
                ' 4 wins with distance 1. Equal distances keep the order of btns.
                best = btns.Select(Function(b) _soundButtonMap(b)).
                    Where(Function(it) it.GridY < curY).
                    OrderByDescending(Function(it) it.GridY).
                    ThenBy(Function(it) Math.Abs(it.GridX - curX)).FirstOrDefault()
            Case Keys.Down
                best = btns.Select(Function(b) _soundButtonMap(b)).
                    Where(Function(it) it.GridY > curY).
                    OrderBy(Function(it) it.GridY).
                    ThenBy(Function(it) Math.Abs(it.GridX - curX)).FirstOrDefault()
        End Select

        ' When no neighbour exists in that direction, an existing selection stays where it is. A
        ' base taken from a playing item is promoted to the selection, so the first press still
        ' shows a highlight.
        If best IsNot Nothing Then
            Dim bestBtn As Button = FindButtonForItem(best)
            If bestBtn IsNot Nothing Then SetKeyboardSelection(bestBtn)
        ElseIf _kbSelectedBtn Is Nothing Then
            SetKeyboardSelection(curBtn)
        End If
    End Sub

    ''' <summary>
    ''' Returns the top-most, then left-most live button by GridY/GridX, or Nothing when no live
    ''' button with an item exists. For a position shared by several buttons, the first one met in
    ''' map order is kept.
    ''' </summary>
    Private Function GetFirstButton() As Button
        Dim firstBtn As Button = Nothing
        Dim minY As Integer = Integer.MaxValue
        Dim minX As Integer = Integer.MaxValue
        For Each kvp As KeyValuePair(Of Button, SoundItem) In _soundButtonMap
            Dim kb As Button = kvp.Key
            If kb Is Nothing OrElse kb.IsDisposed Then Continue For
            Dim it As SoundItem = kvp.Value
            If it Is Nothing Then Continue For
            If it.GridY < minY OrElse (it.GridY = minY AndAlso it.GridX < minX) Then
                minY = it.GridY
                minX = it.GridX
                firstBtn = kb
            End If
        Next
        Return firstBtn
    End Function

    ' 滚动画布，使按钮保持在视口中央。
    Private Sub KeepKeyboardSelectionCentered(btn As Control)
        If _canvas Is Nothing Then Return
        If _vScroll Is Nothing Then Return
        If Not _vScroll.Visible Then Return
        ' 计算令按钮垂直居中所需的 _vScroll.Value，夹紧到合法范围
        Dim desired As Integer = btn.Top + btn.Height \ 2 - (Panel1.ClientSize.Height \ 2)
        Dim maxVal As Integer = Math.Max(0, _canvas.Height - Panel1.ClientSize.Height)
        desired = Math.Max(0, Math.Min(desired, maxVal))
        If desired <> _vScroll.Value Then
            _vScroll.Value = desired
        End If
        ' The canvas is moved even when the scrollbar value is already equal, so the canvas
        ' position and the scrollbar cannot drift apart.
        _canvas.Top = -desired
    End Sub

    Private Sub SetKeyboardSelection(btn As Button)
        Dim oldBtn As Button = _kbSelectedBtn
        ' The old button is restored only when it differs from the new one. Reselecting the same
        ' button therefore keeps its border and marquee.
        If oldBtn IsNot Nothing AndAlso Not Object.ReferenceEquals(oldBtn, btn) AndAlso Not oldBtn.IsDisposed Then
            Try
                ' Only the active-highlight colour is reverted, so a border set to any other
                ' colour is left as it is.
                If oldBtn.FlatAppearance.BorderColor = ThemeColors.BorderActive Then
                    oldBtn.FlatAppearance.BorderColor = ThemeColors.BorderNormal
                    oldBtn.FlatAppearance.BorderSize = 1
                    oldBtn.Invalidate()
                End If
            Catch
            End Try
            ' 若旧按钮跑马灯仍在运行，停止它
            If Object.ReferenceEquals(_marqueeBtn, _kbSelectedBtn) Then
                StopMarquee()
            End If
        End If
        _kbSelectedBtn = btn ' 始终赋值（含 Nothing）
        If btn IsNot Nothing AndAlso Not btn.IsDisposed Then
            KeepKeyboardSelectionCentered(btn)   ' 滚动画布使按钮居中（_kbSelectedBtn 已更新）
            Try
                btn.FlatAppearance.BorderColor = ThemeColors.BorderActive
                btn.FlatAppearance.BorderSize = 2
                btn.Invalidate()
            Catch
            End Try
            ' 跑马灯：文字被截断时启动滚动
            Try
                ' The button's Tag is read here, not the map, to build the full caption, including
                ' the hotkey suffix, that the button may have truncated.
                Dim si As SoundItem = TryCast(btn.Tag, SoundItem)
                If si IsNot Nothing Then
                    Dim fullName As String = si.DisplayName()
                    If Not String.IsNullOrEmpty(si.Hotkey) Then fullName &= "  [" & si.Hotkey & "]"
                    ' Example: a 120-wide button leaves 104 pixels. A caption measuring 130 (+2 =
                    ' 132) starts the marquee, and one measuring 100 does not.
                    Dim fullW As Integer = TextRenderer.MeasureText(fullName, _nameFont).Width + 2
                    Dim btnPad As Integer = btn.Width - 16
                    If fullW > btnPad Then
                        ' The scroll offset resets only when the marquee moves to a different
                        ' button. The text width is refreshed every time because the caption may
                        ' have changed.
                        If Not Object.ReferenceEquals(_marqueeBtn, btn) Then
                            _marqueeBtn    = btn
                            _marqueeOffset = 0
                        End If
                        _marqueeTextW = fullW
                        If Not _marqueeTimer.Enabled Then _marqueeTimer.Start()
                    End If
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Unlike SetKeyboardSelection, this resets the border whatever colour it currently has, and it
    ''' always leaves no selection.
    ''' </summary>
    Private Sub ClearKeyboardSelection()
        If _kbSelectedBtn IsNot Nothing AndAlso Not _kbSelectedBtn.IsDisposed Then
            Try
                _kbSelectedBtn.FlatAppearance.BorderColor = ThemeColors.BorderNormal
                _kbSelectedBtn.FlatAppearance.BorderSize = 1
                _kbSelectedBtn.Invalidate()
            Catch
            End Try
            If Object.ReferenceEquals(_marqueeBtn, _kbSelectedBtn) Then
                StopMarquee()
            End If
        End If
        _kbSelectedBtn = Nothing
    End Sub

    Private Sub PlaySelectedButton()
        ' The selection must still be a key of the map. A stale button from a previous bank or
        ' rebuild is ignored.
        If _kbSelectedBtn Is Nothing OrElse Not _soundButtonMap.ContainsKey(_kbSelectedBtn) Then Return
        ' 以 keepKbSel=True 播放（不是点击），保留当前键盘焦点位置
        SoundButton_Click(_kbSelectedBtn, EventArgs.Empty, True)
    End Sub

    ' ============================================================
    ' 波形控件范围改变时同步到当前 SoundItem + 正在发声的播放器
    ' ============================================================
    Private Sub WaveformControl1_RangeChanged(sender As Object, e As WaveformControl.RangeEventArgs) Handles WaveformControl1.RangeChanged
        ' A zero or negative total length would make the fractions below undefined, so such events
        ' are dropped.
        If WaveformControl1 Is Nothing OrElse e Is Nothing OrElse e.TotalMs <= 0 Then Return
        ' The target item falls back in order: the current item, the first active player with an
        ' item, then the first item of the current bank.
        Dim si As SoundItem = _currentItem
        If si Is Nothing Then
            For Each piEarly As PlayerInfo In _activePlayers
                If piEarly IsNot Nothing AndAlso piEarly.Item IsNot Nothing Then
                    si = piEarly.Item
                    Exit For
                End If
            Next
        End If
        If si Is Nothing AndAlso _currentBank IsNot Nothing AndAlso _currentBank.Items.Count > 0 Then
            si = _currentBank.Items(0)
        End If
        If si Is Nothing Then Return
        ' Positions are kept as fractions of the total length. For example, StartMs 1500 of
        ' TotalMs 6000 stores 0.25, so the range survives any change in reported duration.
        si.StartFrac = CDbl(e.StartMs) / CDbl(e.TotalMs)
        si.EndFrac = CDbl(e.EndMs) / CDbl(e.TotalMs)
        _currentItem = si
        ' Every player on the same item gets the new bounds in seconds. A running player whose
        ' position now lies before the start or after the end jumps to the new start. Paused
        ' players keep their position.
        For Each pi As PlayerInfo In _activePlayers
            If pi IsNot Nothing AndAlso pi.Item Is si Then
                Dim curSec As Double = pi.Reader.CurrentTime.TotalSeconds
                pi.StartSec = e.StartMs / 1000.0
                pi.EndSec = e.EndMs / 1000.0
                If Not pi.IsPaused AndAlso pi.StartSec > curSec Then
                    SeekTo(pi, pi.StartSec)
                ElseIf Not pi.IsPaused AndAlso curSec > pi.EndSec Then
                    SeekTo(pi, pi.StartSec)
                End If
            End If
        Next
        ' The new range is persisted immediately on each change event.
        SaveItemSettings(si)
        Label5.Text = "范围：开始 " & FormatMs(e.StartMs) & " / 结束 " & FormatMs(e.EndMs) & "（" & si.Name & "）"
    End Sub

    ''' <summary>
    ''' Example: 83456 ms gives 83 s, so 1 minute, 23 seconds and 456 ms. That is shown as
    ''' "1:23.45", because milliseconds are cut to hundredths. Negative input shows as 0:00.00.
    ''' </summary>
    Private Function FormatMs(ms As Integer) As String
        If ms < 0 Then ms = 0
        Dim t As Integer = ms \ 1000
        Dim mm As Integer = t \ 60
        Dim ss As Integer = t Mod 60
        Dim remMs As Integer = ms Mod 1000
        Return mm & ":" & ss.ToString("00") & "." & (remMs \ 10).ToString("00")
    End Function

    ''' <summary>
    ''' Sets _currentItem even when the range cannot be computed. An item without a positive
    ''' duration resets the control to the full 0–1 span.
    ''' </summary>
    Private Sub SyncRangeSliderFromItem(item As SoundItem)
        If WaveformControl1 Is Nothing Then Return
        _currentItem = item
        If item Is Nothing OrElse item.Duration <= 0 Then
            WaveformControl1.SetRange(0, 1)
            Return
        End If
        ' Example: Duration 6.0 s gives 6000 ms. StartFrac 0.25 gives 1500 and EndFrac 0 gives 0.
        ' Because the end is not after the start, it becomes the full 6000.
        Dim totalMs As Integer = CInt(item.Duration * 1000)
        Dim startMsVal As Integer = CInt(item.StartFrac * totalMs)
        Dim endMsVal As Integer = CInt(item.EndFrac * totalMs)
        If endMsVal <= startMsVal Then endMsVal = totalMs
        WaveformControl1.SetRangeByMs(startMsVal, endMsVal, totalMs)
    End Sub

    ''' <summary>
    ''' Any failure during the seek is swallowed, so a bad position leaves the player as it was
    ''' instead of throwing into UI handlers.
    ''' </summary>
    Private Sub SeekTo(p As PlayerInfo, sec As Double)
        Try
            If p Is Nothing OrElse p.Reader Is Nothing Then Return
            Dim target As Double = Math.Max(0, sec)
            p.Reader.CurrentTime = TimeSpan.FromSeconds(target)
            ' The pitch shifter is reset so samples buffered before the jump are not played after
            ' it.
            If p.PitchShifter IsNot Nothing Then p.PitchShifter.Reset()
            ' The last time-code quarter is set one below the index at the target, for example 2.0
            ' s at 25 fps gives 199. The full-frame flag is also cleared, so time-code output
            ' restarts from the new position.
            p.LastMtcQuarter = CLng(Math.Floor(target * _mtcFps * 4)) - 1
            p.MtcFullFrameSent = False
            ResetSmoothPos(p, target)
        Catch
        End Try
    End Sub


    ' Helper: 确保 _pages 有4项
    Private Sub EnsurePagesValid()
        ' Pads _pages up to four entries and never removes extra pages.
        While _pages.Count < 4
            _pages.Add(New List(Of SoundBank))
        End While
    End Sub

    ' Helper: 获取当前页的 bank 列表
    Private Function GetPageBanks(page As Integer) As List(Of SoundBank)
        EnsurePagesValid()
        ' An out-of-range page yields a fresh empty list that is not stored in _pages.
        If page < 0 OrElse page >= _pages.Count Then Return New List(Of SoundBank)
        Return _pages(page)
    End Function

    ' Helper: 根据当前 _currentBank 找到它所在的页码（0-based），找不到返回 -1
    Private Function GetCurrentPageIndex() As Integer
        If _currentBank Is Nothing Then Return -1
        For p As Integer = 0 To _pages.Count - 1
            ' Matches by list Contains, and the first page holding the bank wins. -1 means the
            ' bank is on no page.
            If _pages(p).Contains(_currentBank) Then Return p
        Next
        Return -1
    End Function

    ' Helper: 获取当前 bank 在当前页内的索引
    Private Function GetCurrentLocalIndex() As Integer
        If _currentBank Is Nothing Then Return -1
        Dim pi As Integer = GetCurrentPageIndex()
        If pi < 0 Then Return -1
        Return _pages(pi).IndexOf(_currentBank)
    End Function

    ' 列表项自定义绘制：暗色主题（深灰底色、蓝灰选中、亮蓝竖条标记）
    ' 非选中：深灰（#282828）背景，浅灰白文字
    ' 选中状态：蓝灰色（#37555F）背景 + 左侧亮蓝竖条（#50E6FA）高亮，白色文字
    ' 鼠标悬停（非选中）：稍亮（#3C3C3C）背景
    Private Sub ListBox1_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' Guards against draw requests arriving while the item list is being rebuilt or is empty
        ' (index -1).
        If e.Index < 0 OrElse e.Index >= ListBox1.Items.Count Then Return
        Dim isSelected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim isHovered As Boolean = (e.Index = _listHoverIndex)
        Dim r = e.Bounds

        ' 颜色定义
        Dim selBgColor As Color = Color.FromArgb(55, 85, 95)         ' 选中：蓝灰色（#37555F）
        Dim hoverBgColor As Color = Color.FromArgb(60, 60, 60)       ' 鼠标悬停（非选中）：稍亮（#3C3C3C）
        Dim normalBgColor As Color = Color.FromArgb(40, 40, 40)      ' 普通：深灰（#282828）
        Dim selTextColor As Color = Color.White                      ' 选中文字：纯白
        Dim normalTextColor As Color = Color.FromArgb(220, 220, 220) ' 普通文字：浅灰白
        Dim textColor As Color = If(isSelected, selTextColor, normalTextColor)

        ' 填充背景
        Dim bgColor As Color
        If isSelected Then
            bgColor = selBgColor
        ElseIf isHovered Then
            bgColor = hoverBgColor
        Else
            bgColor = normalBgColor
        End If
        Using bgBrush As New SolidBrush(bgColor)
            e.Graphics.FillRectangle(bgBrush, r)
        End Using

        ' 选中状态：在左侧添加亮蓝色竖条标记
        If isSelected Then
            Using accentBrush As New SolidBrush(Color.FromArgb(80, 230, 250))  ' #50E6FA 亮蓝色
                e.Graphics.FillRectangle(accentBrush, r.X, r.Y, 4, r.Height)
            End Using
        End If

        Dim rawText As String = ListBox1.Items(e.Index).ToString()
        Dim nameText As String = rawText
        Dim countText As String = ""

        ' 列表文本以 "(N)" 结尾时拆分，以便不同颜色分开显示
        Dim parenIdx As Integer = rawText.LastIndexOf("("c)
        If parenIdx >= 0 AndAlso rawText.EndsWith(")") Then
            nameText = rawText.Substring(0, parenIdx)
            countText = rawText.Substring(parenIdx)
        End If

        ' 合集名 与 右侧 (N) 计数分开绘制：
        Dim textBounds As New Rectangle(r.X + 8, r.Y, r.Width - 12, r.Height)
        Using bankFont As New Font(ListBox1.Font, FontStyle.Bold),
              countFont As New Font(ListBox1.Font.FontFamily, Math.Max(8, ListBox1.Font.Size - 1), FontStyle.Regular)
            Dim flags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter
            Dim nameW As Integer = TextRenderer.MeasureText(nameText, bankFont).Width
            ' 合集名：选中白，否则浅灰白
            TextRenderer.DrawText(e.Graphics, nameText, bankFont, textBounds, textColor, flags)
            If countText.Length > 0 Then
                ' 计数：徽标色，紧跟在名字后
                Dim countBounds As New Rectangle(textBounds.X + nameW - 2, r.Y, textBounds.Width - nameW + 2, r.Height)
                TextRenderer.DrawText(e.Graphics, countText, countFont, countBounds, ThemeColors.TextCountBadge, flags)
            End If
        End Using

        e.DrawFocusRectangle()
    End Sub

    ' ─── ListBox 悬停跑马灯 ───

    Private Sub ListBox1_MouseEnter(sender As Object, e As EventArgs)
        ' Synthesises a move event at the current cursor position, so entering the list over a row
        ' shows its hover state at once.
        ListBox1_MouseMove(sender, New MouseEventArgs(MouseButtons.None, 0, ListBox1.PointToClient(Cursor.Position).X, ListBox1.PointToClient(Cursor.Position).Y, 0))
    End Sub

    Private Sub ListBox1_MouseMove(sender As Object, e As MouseEventArgs)
        Dim idx = ListBox1.IndexFromPoint(e.Location)
        ' Work happens only when the hovered row changes. Both the old and the new row are
        ' invalidated so DrawItem repaints their hover backgrounds.
        If idx <> _listHoverIndex Then
            Dim oldIdx = _listHoverIndex
            _listHoverIndex = idx
            HideListMarquee()
            If idx >= 0 Then
                ' 只在文本确实会被截断时才启动跑马灯
                Dim itemText = ListBox1.Items(idx).ToString()
                Using bf = New Font(ListBox1.Font, FontStyle.Bold)
                    ' The bold font and the 16-pixel margin roughly match DrawItem's bold name
                    ' inside its 8-pixel left inset, so the marquee appears only for text that
                    ' would be cut off.
                    If TextRenderer.MeasureText(itemText, bf).Width > ListBox1.ClientSize.Width - 16 Then
                        ShowListMarquee(idx)
                    End If
                End Using
            End If
            If oldIdx >= 0 AndAlso oldIdx < ListBox1.Items.Count Then
                ListBox1.Invalidate(ListBox1.GetItemRectangle(oldIdx))
            End If
            If idx >= 0 AndAlso idx < ListBox1.Items.Count Then
                ListBox1.Invalidate(ListBox1.GetItemRectangle(idx))
            End If
        End If
    End Sub

    Private Sub ListBox1_MouseLeave(sender As Object, e As EventArgs)
        Dim oldIdx = _listHoverIndex
        _listHoverIndex = -1
        HideListMarquee()
        If oldIdx >= 0 Then ListBox1.Invalidate(ListBox1.GetItemRectangle(oldIdx))
    End Sub

    Private Sub ShowListMarquee(index As Integer)
        If _listMarqueeOverlay Is Nothing Then Return
        Dim rect = ListBox1.GetItemRectangle(index)
        Dim sel As Boolean = (ListBox1.SelectedIndex = index)
        ' The overlay background repeats DrawItem's selected and hover colours, so it blends with
        ' the row it covers.
        _listMarqueeOverlay.SetText(ListBox1.Items(index).ToString(), sel, If(sel, Color.FromArgb(55, 85, 95), Color.FromArgb(60, 60, 60)))
        ' The overlay starts at x 12 and spans the rest of the client width, leaving the row's
        ' left edge visible.
        _listMarqueeOverlay.Location = New Point(12, rect.Y)
        _listMarqueeOverlay.Size = New Size(Math.Max(0, ListBox1.ClientSize.Width - 12), rect.Height)
        _listMarqueeOverlay.BringToFront()
        _listMarqueeOverlay.Visible = True
        If Not _marqueeTimer.Enabled Then _marqueeTimer.Start()
    End Sub

    Private Sub HideListMarquee()
        If _listMarqueeOverlay IsNot Nothing Then _listMarqueeOverlay.Visible = False
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        Dim idx As Integer = ListBox1.SelectedIndex
        If idx >= 0 Then
            ' 若叠加层正显示在此项（如鼠标悬停时程序化选中），同步选中状态
            If _listMarqueeOverlay IsNot Nothing AndAlso _listMarqueeOverlay.Visible AndAlso idx = _listHoverIndex Then
                _listMarqueeOverlay.SetSelected(True, Color.FromArgb(55, 85, 95))
            End If
            ListBox1.Invalidate()
            ' 索引必须小于当前页合集数
            Dim pageBanks As List(Of SoundBank) = GetPageBanks(_currentPage)
            If idx < pageBanks.Count Then
                SwitchToBank(pageBanks(idx))
            End If
        End If
    End Sub

    Private Sub ListBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseDown
        Dim idx As Integer = ListBox1.IndexFromPoint(e.Location)
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso idx >= 0 Then
            ListBox1.SelectedIndex = idx
            ' 鼠标悬停时点击：SelectedIndexChanged 不会触发，手动同步叠加层选中状态
            If idx = _listHoverIndex AndAlso _listMarqueeOverlay IsNot Nothing AndAlso _listMarqueeOverlay.Visible Then
                _listMarqueeOverlay.SetSelected(True, Color.FromArgb(55, 85, 95))
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Right AndAlso idx >= 0 Then
            ' A right click selects the row under the cursor first, so actions from the context
            ' menu apply to that bank.
            ListBox1.SelectedIndex = idx
        End If
    End Sub

    Private Sub ListBox1_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim drops = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            ' The drag is accepted as soon as at least one dropped path is an existing folder.
            ' Plain files alone are refused.
            If drops IsNot Nothing AndAlso drops.Any(AddressOf IO.Directory.Exists) Then
                e.Effect = DragDropEffects.Copy
                Return
            End If
        End If
        e.Effect = DragDropEffects.None
    End Sub

    ' 将若干文件夹导入为 SoundBank（同名文件夹在当前合集列表中自动追加 (n) 后缀），
    ' 并加入当前页合集列表，返回新加入的 bank 列表（按提供顺序）。
    ' 不进行切换、刷新、持久化 —— 调用方负责。
    Private Function ImportFoldersAsBanks(folders As List(Of String)) As List(Of SoundBank)
        Dim addedBanks As New List(Of SoundBank)
        Dim currentPageBanks As List(Of SoundBank) = GetPageBanks(_currentPage)
        For Each folder In folders
            ' Trailing separators are trimmed first so that a path like "C:\Sounds\" still yields
            ' "Sounds" as the name.
            Dim baseName As String = IO.Path.GetFileName(folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
            Dim bankName As String = baseName
            Dim suffix As Integer = 2
            ' Example: if "Drums" and "Drums (2)" both exist on the page, the name becomes "Drums
            ' (3)". Banks added earlier in this same call count as well.
            While currentPageBanks.Any(Function(b) b.Name = bankName)
                bankName = baseName & " (" & suffix & ")"
                suffix += 1
            End While
            Dim newBank As New SoundBank(bankName)
            ' Subfolders are scanned recursively. Extensions are compared in lower case against
            ' _audioExtensions, and each matching file starts with grid coordinates -1.
            For Each audioFile In IO.Directory.EnumerateFiles(folder, "*", IO.SearchOption.AllDirectories)
                If _audioExtensions.Contains(IO.Path.GetExtension(audioFile).ToLowerInvariant()) Then
                    Dim si As New SoundItem(IO.Path.GetFileNameWithoutExtension(audioFile), audioFile, GetAudioDuration(audioFile), "") With {.GridX = -1, .GridY = -1}
                    newBank.Items.Add(si)
                End If
            Next
            ' A folder without audio still adds an empty bank. Callers decide how to report that.
            currentPageBanks.Add(newBank)
            addedBanks.Add(newBank)
        Next
        Return addedBanks
    End Function

    Private Sub ListBox1_DragDrop(sender As Object, e As DragEventArgs)
        Dim drops = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If drops Is Nothing Then Return
        Dim dirTargets = drops.Where(AddressOf IO.Directory.Exists).ToList()
        If dirTargets.Count = 0 Then Return

        ' Non-folder paths were already filtered out. The list is refreshed before switching so
        ' the new bank has a list row that can be selected.
        Dim addedBanks = ImportFoldersAsBanks(dirTargets)
        If addedBanks.Count = 0 Then Return

        RefreshBankList()
        UpdateBankButtons()

        ' 将焦点自动转移到最后拖入的合集
        SwitchToBank(addedBanks(addedBanks.Count - 1))

        ' 持久化合集列表
        BankManager.SavePages(_pages)
    End Sub

    Private Sub 添加文件夹ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 添加文件夹ToolStripMenuItem.Click
        Using ofd As New OpenFileDialog()
            ofd.Title = "选择要导入为合集的文件夹"
            ' With name validation and existence checks off, the user can confirm inside a folder
            ' with the prefilled dummy name. The folder is then taken from the directory part of
            ' the returned path.
            ofd.ValidateNames = False
            ofd.CheckFileExists = False
            ofd.CheckPathExists = True
            ofd.FileName = "选择此文件夹"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim folderPath As String = IO.Path.GetDirectoryName(ofd.FileName)
            If String.IsNullOrEmpty(folderPath) OrElse Not IO.Directory.Exists(folderPath) Then Return

            Dim addedBanks = ImportFoldersAsBanks(New List(Of String) From {folderPath})

            ' An empty import still keeps the empty bank, so the list is refreshed and saved, but
            ' the view does not switch to it.
            If addedBanks.Count = 0 OrElse addedBanks(0).Items.Count = 0 Then
                RefreshBankList()
                UpdateBankButtons()
                BankManager.SavePages(_pages)
                Label5.Text = "文件夹内没有音频文件"
                Return
            End If

            RefreshBankList()
            UpdateBankButtons()
            SwitchToBank(addedBanks(0))
            BankManager.SavePages(_pages)
            Label5.Text = "已导入合集：" & addedBanks(0).Name & "（" & addedBanks(0).Items.Count & " 个）"
        End Using
    End Sub

    ' Helper: 切换合集
    Private Sub SwitchToBank(bank As SoundBank)
        If bank Is Nothing Then Return
        ' 清除右键菜单保留的旧按钮引用，防止切合集后强制弹出输入框
        cmsSound.Tag = Nothing
        _selectedSoundItems.Clear()  ' 清除多选，防止跨合集泄漏
        _currentBank = bank
        ' 若 ListBox 点击跨越了页边界，同步切换页码
        Dim bankPage As Integer = GetCurrentPageIndex()
        ' If the bank lies on another page, the list is rebuilt for that page before its row index
        ' is looked up.
        If bankPage >= 0 AndAlso bankPage <> _currentPage Then
            _currentPage = bankPage
            RefreshBankList()
        End If
        Dim listIdx = GetCurrentLocalIndex()
        ' Setting SelectedIndex can raise SelectedIndexChanged, which calls back here with the
        ' same bank. That nested call finds the page and row already matching.
        If listIdx >= 0 AndAlso listIdx < ListBox1.Items.Count Then ListBox1.SelectedIndex = listIdx
        RefreshSoundButtons()
        UpdateBankButtons()
        Label5.Text = "合集：" & _currentBank.Name
        SaveCurrentUiState()
    End Sub


End Class
