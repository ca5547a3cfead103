' Manages the form's paged sound-bank view. Four pages (A–D) each hold a list of banks; the list
' box shows the current page's banks, and a scrollable canvas shows the current bank's sounds as
' buttons placed on a grid. Switching a page or a bank clears the context-menu target and the
' multi-selection, rebuilds the bank list and every sound button, repaints the page buttons and
' persists UI state. Each button refresh disposes the old buttons and their fonts, packs unplaced
' items into free cells and reattaches active players. The canvas height and scrollbar range
' follow the lowest occupied grid row.
Option Strict On

Imports System
Imports System.IO
Imports System.Drawing
Imports System.Web.Script.Serialization
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "合集分页存储"
    ' 合集分页：4页，每页动态

    ' 独立声音按钮映射：控件 -> SoundItem

    ' 按钮区域滚动容器

    ' 播放管理器：当前活跃的播放实例列表

    ' PlayerInfo -> Button映射（用于状态同步）

    ' 编辑模式标志

    ' 键盘选择追踪

    ' 多选集合

    ' 网格大小
    Private Const BTN_W As Integer = 160
    ''' <summary>
    ''' The extra 8 pixels are spacing. GridToPoint adds a 4-pixel margin, so neighbouring 160-wide
    ''' buttons sit 8 pixels apart: column 0 spans x 4–164 and column 1 starts at 172.
    ''' </summary>
    Private Const CELL_W As Integer = BTN_W + 8  ' 168
    Private Const CELL_H As Integer = BTN_H + 8  ' 94

    ' 在线合集

#End Region

#Region "独立声音按钮管理"

    ''' <summary>
    ''' A drag is accepted only when at least one dropped path is an existing directory; a drop of
    ''' plain files alone shows no drop effect.
    ''' </summary>
    Private Sub ListBox1_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files IsNot Nothing AndAlso files.Any(AddressOf Directory.Exists) Then
                e.Effect = DragDropEffects.Copy
                Return
            End If
        End If
        e.Effect = DragDropEffects.None
    End Sub

    ''' <summary>
    ''' 切换到指定合集，自动更新上下页码，刷新按钮，保存UI状态
    ''' </summary>
    Private Sub SwitchToBank(bank As SoundBank)
        ' A null bank leaves all state untouched, including the multi-selection and the menu
        ' target.
        If bank Is Nothing Then Return

        ' 清除右键菜单关联的按钮
        cmsSound.Tag = Nothing

        ' 清空跨页多选
        _selectedSoundItems.Clear()

        _currentBank = bank
        Dim pageIdx = GetCurrentPageIndex()
        ' The list is rebuilt only when the bank lives on another page; a negative page index
        ' keeps the current page and list as they are.
        If pageIdx >= 0 AndAlso pageIdx <> _currentPage Then
            _currentPage = pageIdx
            RefreshBankList()
        End If
        Dim localIdx = GetCurrentLocalIndex()
        ' The index is bounds-checked because the list may hold fewer entries than the computed
        ' local index.
        If localIdx >= 0 AndAlso localIdx < ListBox1.Items.Count Then
            ListBox1.SelectedIndex = localIdx
        End If
        RefreshSoundButtons()

        ' 更新分页按钮文本和颜色
        UpdateBankButtons()

        Label5.Text = "合集：" + _currentBank.Name
        SaveCurrentUiState()
    End Sub

    ''' <summary>
    ''' 切换到指定页（0-3），自动选择首个合集
    ''' </summary>
    Private Sub SwitchPage(page As Integer)
        If page < 0 OrElse page > 3 Then Return
        ' Leaving online mode matters for the repaint: UpdateBankButtons highlights the current
        ' page only while _onlineMode is False, and GetSelectedBank stops returning the online
        ' bank.
        _onlineRequestVersion += 1
        _onlineMode = False

        ' 清除右键菜单关联的按钮
        cmsSound.Tag = Nothing

        _selectedSoundItems.Clear()

        _currentPage = page
        RefreshBankList()
        Dim pageBanks = GetPageBanks(page)
        If pageBanks.Count > 0 Then
            ' For a non-empty page, SwitchToBank selects the first bank, rebuilds the buttons and
            ' updates the labels itself.
            SwitchToBank(pageBanks(0))
        Else
            ' 空页
            _currentBank = Nothing
            ListBox1.SelectedIndex = -1
            RefreshSoundButtons()
            UpdateBankButtons()
            ' Chr(65 + page) turns the page index into its letter, so page 2 shows "第 C 页（空）".
            Label5.Text = "第 " + Chr(65 + page) + " 页（空）"
        End If
        SaveCurrentUiState()
    End Sub

    ''' <summary>刷新合集列表</summary>
    Private Sub RefreshBankList()
        ListBox1.Items.Clear()
        For Each bank As SoundBank In GetPageBanks(_currentPage)
            Dim itemCount = bank.Items.Count
            ' Non-empty banks show their item count, so a bank "Drums" with 3 items appears as
            ' "Drums(3)"; an empty bank shows only its name.
            ListBox1.Items.Add(If(itemCount > 0, $"{bank.Name}({itemCount})", bank.Name))
        Next
        ' 确保选中正确
        Dim localIdx = GetCurrentLocalIndex()
        If localIdx >= 0 AndAlso localIdx < ListBox1.Items.Count Then
            ListBox1.SelectedIndex = localIdx
        End If
    End Sub

    ''' <summary>
    ''' 更新分页按钮文本：页字母 + 换行 + 合集数量
    ''' </summary>
    Private Sub UpdateBankButtons()
        ' Pages are validated first because GetPageBanks is read for all four indexes right after.
        EnsurePagesValid()
        Dim btns As Button() = {Button1, Button2, Button3, Button4}
        For i As Integer = 0 To btns.Length - 1
            Dim bankCount = GetPageBanks(i).Count
            ' Each page button shows its letter over its bank count; for example, page 0 with 5
            ' banks reads "A", a line break, then "5".
            btns(i).Text = Chr(65 + i) + vbCrLf + bankCount.ToString()
            btns(i).Enabled = True
            ' Only the current page is highlighted, and only outside online mode; in online mode
            ' all four buttons use the inactive color.
            If Not _onlineMode AndAlso i = _currentPage Then
                btns(i).BackColor = Color.FromArgb(55, 85, 95)
            Else
                btns(i).BackColor = ThemeColors.ModeInactive
            End If
        Next
    End Sub

    ''' <summary>通过分页按钮切换页码（0-indexed）</summary>
    Private Sub BankButton_Click(page As Integer)
        SwitchPage(page)
    End Sub

    ''' <summary>分页按钮 A-D</summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        BankButton_Click(0)
    End Sub
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        BankButton_Click(1)
    End Sub
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        BankButton_Click(2)
    End Sub
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        BankButton_Click(3)
    End Sub

    ''' <summary>获取当前选中的合集（优先返回在线合集）</summary>
    Private Function GetSelectedBank() As SoundBank
        ' Online mode takes precedence over the list selection.
        If _onlineMode Then Return _onlineBank
        Dim localIdx = ListBox1.SelectedIndex
        If localIdx >= 0 Then
            Dim pageBanks = GetPageBanks(_currentPage)
            If localIdx < pageBanks.Count Then
                Return pageBanks(localIdx)
            End If
        End If
        ' Falls back to _currentBank when nothing is selected or the index is past the end of the
        ' page's list.
        Return _currentBank
    End Function

    ''' <summary>获取文件扩展名徽章</summary>
    Private Function ResolveExtensionBadge(item As SoundItem) As String
        If item Is Nothing Then Return ""
        Dim source = ""
        ' RemoteKey wins over FilePath when both are set.
        If Not String.IsNullOrWhiteSpace(item.RemoteKey) Then
            source = item.RemoteKey
        ElseIf Not String.IsNullOrWhiteSpace(item.FilePath) Then
            source = item.FilePath
        End If
        If String.IsNullOrWhiteSpace(source) Then Return ""
        Dim ext = Path.GetExtension(source).TrimStart("."c).ToLowerInvariant()
        ' Empty extensions and extensions longer than 5 characters give no badge: "clip.MP3"
        ' yields "mp3", while "a.backup1" yields "".
        If ext.Length = 0 OrElse ext.Length > 5 Then Return ""
        Return ext
    End Function

    ''' <summary>
    ''' 判断合集名称是否在所有页中已存在（去掉前后空格后比较）。
    ''' </summary>
    Private Function IsBankNameExistsInAllPages(name As String) As Boolean
        ' A blank name counts as already existing, so callers that reject duplicates also reject
        ' blank names. Names are trimmed and compared case-insensitively, so " Drums " matches
        ' "drums".
        If String.IsNullOrWhiteSpace(name) Then Return True
        Dim normalized = name.Trim()
        For Each page As List(Of SoundBank) In _pages
            If page Is Nothing Then Continue For
            For Each bank As SoundBank In page
                If bank Is Nothing Then Continue For
                If String.Equals((If(bank.Name, "")).Trim(), normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' 判断合集名称是否在指定页中已存在。
    ''' </summary>
    Private Function IsBankNameExistsInPage(page As List(Of SoundBank), name As String) As Boolean
        ' A null page returns False before the blank-name check, so a blank name checked against a
        ' null page is reported as not existing.
        If page Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(name) Then Return True
        Dim normalized = name.Trim()
        For Each bank As SoundBank In page
            If bank Is Nothing Then Continue For
            If String.Equals((If(bank.Name, "")).Trim(), normalized, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' 判断合集名称是否在指定页中已存在（排除指定合集自身）。
    ''' </summary>
    Private Function IsBankNameExistsInPageExcept(page As List(Of SoundBank), name As String, [except] As SoundBank) As Boolean
        If page Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(name) Then Return True
        Dim normalized = name.Trim()
        For Each bank As SoundBank In page
            ' The bank being renamed is skipped by reference, so keeping its own name is not a
            ' clash.
            If bank Is Nothing OrElse ReferenceEquals(bank, [except]) Then Continue For
            If String.Equals((If(bank.Name, "")).Trim(), normalized, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' 获取所有页中的合集总数。
    ''' </summary>
    Private Function GetTotalBankCount() As Integer
        Dim total As Integer = 0
        For Each page As List(Of SoundBank) In _pages
            ' Sums the bank count of each page list.
            total += page.Count
        Next
        Return total
    End Function

    ''' <summary>获取文件大小徽章</summary>
    Private Function ResolveFileSizeBadge(item As SoundItem) As String
        If item Is Nothing Then Return ""
        Dim length As Long = 0
        Try
            ' A positive cached FileSize is used without touching the disk; otherwise the file is
            ' measured if it exists. Any exception while reading it yields no badge.
            If item.FileSize > 0 Then
                length = item.FileSize
            ElseIf Not String.IsNullOrWhiteSpace(item.FilePath) AndAlso File.Exists(item.FilePath) Then
                Dim fi As New FileInfo(item.FilePath)
                length = fi.Length
            End If
        Catch
            Return ""
        End Try
        If length <= 0 Then Return ""
        ' Units step by 1024. 1536 bytes gives "1.5KB", 5,000,000 bytes gives "4.8MB", and GB
        ' values keep two decimals.
        If length < 1024 Then
            Return length.ToString() & "B"
        ElseIf length < 1024 * 1024 Then
            Return (length / 1024.0).ToString("0.#") & "KB"
        ElseIf length < 1024 * 1024 * 1024 Then
            Return (length / 1048576.0).ToString("0.#") & "MB"
        Else
            Return (length / 1073741824.0).ToString("0.##") & "GB"
        End If
    End Function

#Region "ButtonArea 垂直滚动条支持"

    ''' <summary>滚动条滚动时，按位移平移画布</summary>
    Private Sub ButtonVScroll_Scroll(sender As Object, e As ScrollEventArgs)
        If _canvas IsNot Nothing Then
            ' The canvas is moved up by the scroll value, so a value of 300 puts its top at -300
            ' inside the panel.
            _canvas.Top = -e.NewValue
        End If
    End Sub

    ''' <summary>窗口大小变化时重新计算滚动范围</summary>
    Private Sub ButtonViewport_Resize(sender As Object, e As EventArgs)
        UpdateButtonViewport()
    End Sub

    ''' <summary>根据当前内容重新设置画布尺寸和滚动条范围（不依赖设计器控件）</summary>
    Private Sub UpdateButtonViewport()
        If _canvas Is Nothing OrElse _vScroll Is Nothing Then Return

        ' The scrollbar gets its own strip on the right, so the canvas width excludes it whether
        ' or not the bar is visible.
        Dim scrollWidth = SystemInformation.VerticalScrollBarWidth
        ' 可被按钮占用的有效区域不包括专用的滚动条
        Dim viewWidth = Math.Max(0, Panel1.ClientSize.Width - scrollWidth)

        ' 根据网格布局计算内容总高度
        Dim totalHeight As Integer
        If _currentBank IsNot Nothing Then
            ' Height comes from the deepest GridY: items reaching row 2 give 3 * CELL_H. An empty
            ' bank still counts as one row because of DefaultIfEmpty(0).
            Dim maxRow = _currentBank.Items.Select(Function(i) i.GridY).DefaultIfEmpty(0).Max()
            totalHeight = (maxRow + 1) * CELL_H
        Else
            totalHeight = 0
        End If

        Dim viewHeight = Panel1.ClientSize.Height
        Dim maxScroll = Math.Max(0, totalHeight - viewHeight)

        _canvas.Width = viewWidth
        ' The canvas is never shorter than the viewport, so short content still fills the panel.
        _canvas.Height = Math.Max(viewHeight, totalHeight)

        _vScroll.Bounds = New Rectangle(viewWidth, 0, scrollWidth, viewHeight)
        _vScroll.Minimum = 0
        _vScroll.LargeChange = Math.Max(1, viewHeight)
        _vScroll.SmallChange = 47
        ' A scrollbar's highest reachable Value is Maximum - LargeChange + 1, so this sets the top
        ' value to exactly maxScroll. For example, viewHeight 400 and totalHeight 1000 give
        ' maxScroll 600, LargeChange 400 and Maximum 999.
        _vScroll.Maximum = maxScroll + _vScroll.LargeChange - 1
        _vScroll.Visible = (maxScroll > 0)

        ' When the content shrinks, the current value is clamped so the canvas does not stay
        ' scrolled past its new end.
        If _vScroll.Value > maxScroll Then
            _vScroll.Value = maxScroll
        End If

        _canvas.Top = -_vScroll.Value
    End Sub

#End Region

    ''' <summary>将按钮的屏幕位置与网格数据同步</summary>
    Private Sub SyncButtonLocationsToGrid()
        ' Moves existing buttons to their items' grid cells without rebuilding them.
        For Each kvp As KeyValuePair(Of Button, SoundItem) In _soundButtonMap
            Dim btn = kvp.Key
            If btn IsNot Nothing AndAlso Not btn.IsDisposed Then
                Dim item = kvp.Value
                btn.Location = GridToPoint(item.GridX, item.GridY)
            End If
        Next
    End Sub

    ''' <summary>刷新声音按钮UI：根据网格位置创建按钮</summary>
    Private Sub RefreshSoundButtons()
        ' 停止滚动文字动画（按钮将被重建）
        StopMarquee()

        ' Players are detached from the buttons that are about to be disposed; they are reattached
        ' by item at the end of this method.
        For Each pi In _activePlayers
            pi.Button = Nothing
        Next
        _playerButtonMap.Clear()
        _kbSelectedBtn = Nothing

        _canvas.SuspendLayout()
        ' The keys are copied first because Controls.Clear removes the buttons from the canvas,
        ' and the map is cleared afterwards.
        Dim oldButtons As New List(Of Button)(_soundButtonMap.Keys)
        _canvas.Controls.Clear()
        For Each oldBtn In oldButtons
            If oldBtn Is Nothing OrElse oldBtn.IsDisposed Then Continue For
            ' Each button owns a Font created during the refresh, so the font is captured and
            ' disposed along with its button.
            Dim oldFont = oldBtn.Font
            oldBtn.Dispose()
            oldFont.Dispose()
        Next
        _soundButtonMap.Clear()

        ' With no bank, the viewport is still recalculated so the scrollbar hides and the canvas
        ' collapses to the panel height.
        If _currentBank Is Nothing Then
            _canvas.ResumeLayout(False)
            UpdateButtonViewport()
            Return
        End If

        ' 自动分配位置给旧数据
        AutoAssignGridPositions()

        Dim maxRow = 0
        For Each sound In _currentBank.Items
            maxRow = Math.Max(maxRow, sound.GridY)
            Dim btn As New SoundButtonControl
            btn.Size = New Size(BTN_W, BTN_H)
            btn.Location = GridToPoint(sound.GridX, sound.GridY)
            btn.Text = GetButtonText(sound)
            btn.TextAlign = ContentAlignment.MiddleCenter
            btn.TabStop = False

            btn.BackColor = ThemeColors.ModeInactive
            btn.ForeColor = ThemeColors.TextWhite
            btn.FlatStyle = FlatStyle.Flat
            ' In drag mode the buttons get a thicker green border.
            btn.FlatAppearance.BorderSize = If(_isDragMode, 2, 1)
            btn.FlatAppearance.BorderColor = If(_isDragMode, ThemeColors.DragModeGreen, ThemeColors.BorderNormal)
            btn.Font = New Font("微软雅黑", 10, FontStyle.Bold)

            btn.ContextMenuStrip = cmsSound
            ' The SoundItem is stored both in Tag and in _soundButtonMap, keyed by the same
            ' button.
            btn.Tag = sound
            btn.AllowDrop = True

            AddHandler btn.DragEnter, AddressOf SoundButton_DragEnter
            AddHandler btn.DragDrop, AddressOf SoundButton_DragDrop
            ' The lambda adds True as the third argument to the shared click handler.
            AddHandler btn.Click, Sub(sender, evt) SoundButton_Click(sender, evt, True)
            AddHandler btn.MouseDown, AddressOf SoundButton_MouseDown
            AddHandler btn.MouseMove, AddressOf SoundButton_MouseMove
            AddHandler btn.MouseUp, AddressOf SoundButton_MouseUp
            ' Wheel events over a button go to the area handler, so scrolling still works while
            ' the pointer is on a button.
            AddHandler btn.MouseWheel, AddressOf ButtonArea_MouseWheel
            AddHandler btn.MouseEnter, AddressOf SoundButton_MouseEnter
            AddHandler btn.MouseLeave, AddressOf SoundButton_MouseLeave
            AddHandler btn.Paint, AddressOf SoundButton_Paint

            _canvas.Controls.Add(btn)
            _soundButtonMap.Add(btn, sound)
        Next

        _canvas.ResumeLayout(False)
        UpdateButtonViewport()

        ' 同步播放器按钮
        For Each pi In _activePlayers
            If pi.Item Is Nothing Then Continue For
            For Each btn In _soundButtonMap.Keys
                ' Players are matched to buttons by item reference; the first match is highlighted
                ' with the player's paused state and becomes its button.
                If _soundButtonMap(btn) Is pi.Item Then
                    HighlightButtonState(btn, True, pi.IsPaused)
                    pi.Button = btn
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>网格坐标转像素位置（带边距）</summary>
    Private Function GridToPoint(gx As Integer, gy As Integer) As Point
        ' A 4-pixel margin is added to each axis, so cell (2, 1) maps to x = 2 * 168 + 4 = 340 and
        ' y = CELL_H + 4.
        Return New Point(gx * CELL_W + 4, gy * CELL_H + 4)
    End Function

    ''' <summary>像素坐标转网格坐标</summary>
    Private Function PointToGrid(p As Point) As Point
        ' Integer division floors positive coordinates to a cell, so x = 350 gives column 2.
        ' Negative results are clamped to 0.
        Dim gx = p.X \ CELL_W
        Dim gy = p.Y \ CELL_H
        If gx < 0 Then gx = 0
        If gy < 0 Then gy = 0
        Return New Point(gx, gy)
    End Function

    ''' <summary>检查指定格是否已有声音</summary>
    Private Function IsGridOccupied(gx As Integer, gy As Integer) As Boolean
        If _currentBank Is Nothing Then Return False
        For Each sound In _currentBank.Items
            ' Linear scan over the bank that returns on the first item found in the cell.
            If sound.GridX = gx AndAlso sound.GridY = gy Then Return True
        Next
        Return False
    End Function

    ''' <summary>获取指定格的SoundItem（可能为空）</summary>
    Private Function GetItemAtGrid(gx As Integer, gy As Integer) As SoundItem
        If _currentBank Is Nothing Then Return Nothing
        For Each sound In _currentBank.Items
            If sound.GridX = gx AndAlso sound.GridY = gy Then Return sound
        Next
        Return Nothing
    End Function

    ''' <summary>为没有网格位置的旧数据自动分配位置</summary>
    Private Sub AutoAssignGridPositions()
        If _currentBank Is Nothing Then Return
        ' Occupied cells are keyed as "x,y" strings, so (3, 1) becomes "3,1".
        Dim occupied = New HashSet(Of String)
        For Each sound In _currentBank.Items
            If sound.GridX >= 0 AndAlso sound.GridY >= 0 Then
                occupied.Add(sound.GridX & "," & sound.GridY)
            End If
        Next
        ' 为未分配的自动找位置
        Dim col = 0
        Dim row = 0
        ' The search cursor is not reset between items, so each unplaced item continues from the
        ' last cell assigned. With 3 columns and (0,0) and (1,0) taken, the first unplaced item
        ' gets (2,0) and the next gets (0,1).
        For Each sound In _currentBank.Items
            If sound.GridX < 0 OrElse sound.GridY < 0 Then
                ' 找第一个空位
                Do While occupied.Contains(col & "," & row)
                    col += 1
                    ' The wrap width comes from the current canvas width, so positions assigned in
                    ' a narrow window use fewer columns.
                    If col >= MaxGridCols() Then
                        col = 0
                        row += 1
                    End If
                Loop
                sound.GridX = col
                sound.GridY = row
                occupied.Add(col & "," & row)
            End If
        Next
    End Sub

    ''' <summary>获取每行最大列数（基于ButtonArea宽度）</summary>
    Private Function MaxGridCols() As Integer
        ' The canvas width is preferred over the panel's; anything narrower than one cell still
        ' gives one column.
        Dim w = If(_canvas Is Nothing, Panel1.ClientSize.Width, _canvas.ClientSize.Width)
        If w < CELL_W Then Return 1
        Return Math.Max(1, w \ CELL_W)
    End Function

    ''' <summary>生成按钮文本：第一行名字，可选快捷键，第二行时长</summary>
    Private Function GetButtonText(item As SoundItem) As String
        Dim name = item.DisplayName()
        Dim duration = item.DurationText()

        If String.IsNullOrEmpty(item.Hotkey) Then
            ' The first line holds the name plus an optional hotkey, and the second holds the
            ' duration; "Bell" with hotkey "F1" shows "Bell [F1]" above its duration.
            Return name & Environment.NewLine & duration
        Else
            Return name & " [" & item.Hotkey & "]" & Environment.NewLine & duration
        End If
    End Function

#End Region

End Class
