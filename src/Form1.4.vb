' Manages four pages of sound banks and the sound-button canvas for the selected bank. Page
' switching, the bank list in ListBox1, the four page buttons, and the add, rename, delete and
' reorder commands all read and change _pages, _currentPage and _currentBank, and each persisting
' command ends with BankManager.SavePages(_pages). The list is filled in page order, so a ListBox
' index is also a position in the current page's list. RefreshSoundButtons rebuilds one button per
' item of the current bank and places it by the item's GridX/GridY cell. A separate vertical
' scrollbar scrolls the canvas by setting its Top to a negative offset, and UpdateButtonViewport
' recomputes that range whenever the rows or the sizes change.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' ---- 多合集状态 ----
    ' 声音按钮↔数据项映射
    ' ---- 画布滚动视图 ----

    ' ---- 多播放容器（支持并行播放、独立拖放） ----

    ' ---- 拖放模式 ----

    ' ===== 多合集管理 =====

    ''' <summary>切换到指定页面</summary>
    Private Sub SwitchPage(page As Integer)
        ' 严谨处理⑥：页码越界保护
        If page < 0 OrElse page > 3 Then Return

        ' 切换前清空 Tag 和多选，防止残留到同一页其他合集
        cmsSound.Tag = Nothing
        ' Clearing the menu Tag and the multi-selection before the page changes keeps items picked
        ' in the old bank from being acted on in a bank on the new page.
        _selectedSoundItems.Clear()

        ' _currentPage must be set before RefreshBankList, which reads it to choose which banks to
        ' list.
        _currentPage = page
        RefreshBankList()

        ' 切换到新页面的第一个合集
        Dim pageList As List(Of SoundBank) = GetPageBanks(page)
        ' A non-empty page opens its first bank; an empty page clears the current bank, the list
        ' selection and the canvas instead.
        If pageList.Count > 0 Then
            SwitchToBank(pageList(0))
        Else
            _currentBank = Nothing
            ListBox1.SelectedIndex = -1
            RefreshSoundButtons()
            UpdateBankButtons()
            ' Chr(65 + page) turns page 0–3 into the letters A–D, so page 2 shows "第 C 页（空）".
            Label5.Text = "第 " & Chr(65 + page) & " 页（空）"
        End If
        ' 保存草稿
        SaveCurrentUiState()
    End Sub

    ''' <summary>刷新 ListBox，显示当前页合集名，附加数量标注</summary>
    Private Sub RefreshBankList()
        ListBox1.Items.Clear()
        ' Rows are added in page-list order, so GetSelectedBank can map a ListBox index straight
        ' back to a bank.
        For Each bank In GetPageBanks(_currentPage)
            ' 只显示合集名，隐藏顺序数字（ListBox索引即为排列顺序）
            Dim cnt = bank.Items.Count
            ' A bank "Drums" with 3 items shows as "Drums(3)", and an empty one as plain "Drums".
            ListBox1.Items.Add(If(cnt > 0, $"{bank.Name}({cnt})", bank.Name))
        Next
        ' 选中当前 bank
        Dim idx = GetCurrentLocalIndex()
        ' The range check leaves the selection untouched when the current index is negative or
        ' past the rebuilt list.
        If idx >= 0 AndAlso idx < ListBox1.Items.Count Then
            ListBox1.SelectedIndex = idx
        End If
    End Sub

    ''' <summary>刷新四个按钮的文字，显示各页合集数量</summary>
    Private Sub UpdateBankButtons()
        EnsurePagesValid()
        ' Button i always shows page i, with the letter and the bank count on two lines, for
        ' example "B" over "5". Every button stays enabled, and only the back colour marks the
        ' current page.
        Dim buttons() As Button = {Button1, Button2, Button3, Button4}
        For i = 0 To buttons.Length - 1
            Dim cnt As Integer = GetPageBanks(i).Count
            ' 严谨处理⑥：只高亮当前页，不冻结其他页按钮
            buttons(i).Text = Chr(65 + i) & vbCrLf & cnt
            buttons(i).Enabled = True
            Dim isSelectedPage As Boolean = (i = _currentPage)
            If isSelectedPage Then
                buttons(i).BackColor = Color.FromArgb(55, 85, 95)
            Else
                buttons(i).BackColor = ThemeColors.ModeInactive
            End If
        Next
    End Sub

    ' ---- 按钮点击事件 ----

    Private Sub BankButton_Click(page As Integer)
        SwitchPage(page)
    End Sub

    ''' <summary>
    ''' Buttons 1 to 4 map to pages 0 to 3 through BankButton_Click.
    ''' </summary>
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

    ' ---- 右键菜单：全局 Bank 操作 ----

    ''' <summary>获取 ListBox 当前选中的 Bank，fallback 到 _currentBank</summary>
    Private Function GetSelectedBank() As SoundBank
        ' The highlighted ListBox row wins. The code falls back to _currentBank when no row is
        ' selected or the index is past the page's list.
        Dim localIdx As Integer = ListBox1.SelectedIndex
        If localIdx >= 0 Then
            Dim pageList As List(Of SoundBank) = GetPageBanks(_currentPage)
            If localIdx < pageList.Count Then Return pageList(localIdx)
        End If
        Return _currentBank
    End Function

    ''' <summary>
    ''' Returns the lowercase extension without its dot, so "C:\a\Song.MP3" gives "mp3". It returns
    ''' "" for a null item, a blank path, no extension, or an extension longer than five characters,
    ''' such as "backup".
    ''' </summary>
    Private Function ResolveExtensionBadge(item As SoundItem) As String
        If item Is Nothing Then Return ""

        Dim filePath As String = ""
        If Not String.IsNullOrWhiteSpace(item.FilePath) Then
            filePath = item.FilePath
        End If
        If String.IsNullOrWhiteSpace(filePath) Then Return ""

        Dim ext As String = Path.GetExtension(filePath).TrimStart("."c).ToLowerInvariant()
        If ext.Length = 0 OrElse ext.Length > 5 Then Return ""
        Return ext
    End Function


    ''' <summary>
    ''' Produces a size badge from the file on disk. It gives "" for a null item, a missing file, a
    ''' zero-length file or any error while reading the size.
    ''' </summary>
    Private Function ResolveFileSizeBadge(item As SoundItem) As String
        If item Is Nothing Then Return ""

        Dim bytes As Long = 0
        Try
            If Not String.IsNullOrWhiteSpace(item.FilePath) AndAlso File.Exists(item.FilePath) Then
                Dim fi As New FileInfo(item.FilePath)
                bytes = fi.Length
            End If
        Catch
            Return ""
        End Try
        If bytes <= 0 Then Return ""

        ' Each unit starts at the next power of 1024: 500 bytes gives "500B", 1536 gives "1.5KB",
        ' and 2621440 gives "2.5MB". Only GB shows two decimals.
        If bytes < 1024 Then
            Return bytes.ToString() & "B"
        ElseIf bytes < 1024 * 1024 Then
            Return (bytes / 1024.0).ToString("0.#") & "KB"
        ElseIf bytes < 1024 * 1024 * 1024 Then
            Return (bytes / (1024.0 * 1024.0)).ToString("0.#") & "MB"
        Else
            Return (bytes / (1024.0 * 1024.0 * 1024.0)).ToString("0.##") & "GB"
        End If
    End Function

    ''' <summary>
    ''' Adds a bank to the current page. The user gets up to four prompts to enter a name that is
    ''' not already on that page. Names are compared trimmed and case-insensitively, and only within
    ''' the page.
    ''' </summary>
    Private Sub MiAddBank_Click(sender As Object, e As EventArgs) Handles miAddBank.Click
        EnsurePagesValid()
        ' 默认名称：「音乐合集」+ 当前页已有合集数量+1，碰撞时递增（页内唯一）
        Dim pageList As List(Of SoundBank) = GetPageBanks(_currentPage)
        ' The suggested name is "音乐合集" plus the page count plus 1, bumped past taken names. With
        ' banks 音乐合集1 and 音乐合集3 on the page, it starts at 3, finds it taken, and suggests 音乐合集4.
        Dim defaultCnt As Integer = pageList.Count + 1
        Dim newName As String = Nothing
        For attempt = 1 To 4
            Dim cand As Integer = defaultCnt
            Dim cName As String = "音乐合集" + cand.ToString()
            ' The 100-step cap bounds the search, so after that many collisions the suggestion may
            ' still be taken and the duplicate check below catches it.
            While IsBankNameExistsInPage(pageList, cName) AndAlso (cand - defaultCnt) < 100
                cand += 1
                cName = "音乐合集" + cand.ToString()
            End While

            newName = PromptForInput("添加音乐合集", "请输入合集名称：", cName)
            ' A Nothing result from the prompt ends the command with nothing changed.
            If newName Is Nothing Then Return

            newName = newName.Trim()
            If newName = "" Then
                Label5.Text = "合集名不能为空"
                Return
            End If

            ' A unique name leaves the loop. A duplicate reports on Label5 and prompts again, and
            ' the fourth duplicate aborts.
            If Not IsBankNameExistsInPage(pageList, newName) Then Exit For
            Label5.Text = ("合集已存在！" & newName)
            If attempt = 4 Then
                Label5.Text = ("合集已存在，禁止创建：" & newName)
                Return
            End If
            newName = Nothing
        Next
        If newName Is Nothing Then Exit Sub

        Dim newBank = New SoundBank(newName)
        ' Adding the bank to the list before RefreshBankList makes the new row exist before
        ' SwitchToBank selects it. UpdateBankButtons then shows the new count, and the save comes
        ' last.
        pageList.Add(newBank)
        RefreshBankList()
        SwitchToBank(newBank)
        UpdateBankButtons()
        BankManager.SavePages(_pages)
        Label5.Text = ("已添加合集到第 " & Chr(65 + _currentPage) & " 页：" & newName)
    End Sub

    ''' <summary>
    ''' Searches every page, skipping null page lists and null banks and treating a null bank name
    ''' as "". A blank or whitespace name counts as existing, so a check through this method rejects
    ''' it.
    ''' </summary>
    Private Function IsBankNameExistsInAllPages(name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return True
        Dim target = name.Trim()

        For Each pageList In _pages
            If pageList Is Nothing Then Continue For
            For Each b In pageList
                If b Is Nothing Then Continue For
                If String.Equals(If(b.Name, "").Trim(), target, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same match rule within one page. A null page reports no conflict, while a blank name still
    ''' reports a conflict.
    ''' </summary>
    Private Function IsBankNameExistsInPage(page As List(Of SoundBank), name As String) As Boolean
        If page Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(name) Then Return True
        Dim target = name.Trim()
        For Each b In page
            If b Is Nothing Then Continue For
            If String.Equals(If(b.Name, "").Trim(), target, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same as the page check, but skips the given bank by reference so the bank being renamed
    ''' never conflicts with itself.
    ''' </summary>
    Private Function IsBankNameExistsInPageExcept(page As List(Of SoundBank), name As String, except As SoundBank) As Boolean
        If page Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(name) Then Return True
        Dim target = name.Trim()
        For Each b In page
            If b Is Nothing OrElse ReferenceEquals(b, except) Then Continue For
            If String.Equals(If(b.Name, "").Trim(), target, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Counts banks over all pages; delete uses it to keep at least one bank overall.
    ''' </summary>
    Private Function GetTotalBankCount() As Integer
        Dim total As Integer = 0
        For Each pageList In _pages
            total += pageList.Count
        Next
        Return total
    End Function

    Private Sub MiRenameBank_Click(sender As Object, e As EventArgs) Handles miRenameBank.Click
        Dim target As SoundBank = GetSelectedBank()
        If target Is Nothing Then
            MessageBox.Show("请先选择要重命名的合集。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim newName As String = PromptForInput("重命名合集", "新名称：", target.Name)
        If newName Is Nothing Then Return
        If String.IsNullOrWhiteSpace(newName) Then
            Label5.Text = ("合集名不能为空")
            Return
        End If
        ' The name is trimmed before comparing, so a change only in case or surrounding spaces,
        ' such as "Intro" to " intro", counts as the same name and returns without renaming.
        newName = newName.Trim()
        If String.Equals(newName, target.Name.Trim(), StringComparison.OrdinalIgnoreCase) Then Return
        ' Uniqueness is enforced only on the current page, so the same name can still exist on
        ' another page.
        If IsBankNameExistsInPageExcept(GetPageBanks(_currentPage), newName, target) Then
            Label5.Text = "合集名已存在：" & newName
            Return
        End If
        target.Name = newName
        RefreshBankList()
        UpdateBankButtons()
        BankManager.SavePages(_pages)
    End Sub

    Private Sub MiDeleteBank_Click(sender As Object, e As EventArgs) Handles miDeleteBank.Click
        Dim target As SoundBank = GetSelectedBank()
        If target Is Nothing Then
            MessageBox.Show("请先选择要删除的合集。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The limit counts all pages, so the last bank of a page can be deleted while other pages
        ' still hold banks.
        If GetTotalBankCount() <= 1 Then
            MessageBox.Show("至少保留一个合集。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show($"确定要删除合集 [{target.Name}] 及其所有音频吗？", "确认",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim pageIdx As Integer = GetCurrentPageIndex()
            If pageIdx < 0 Then Return
            Dim pageList = _pages(pageIdx)
            ' If the selected bank is not found on the current page, nothing is removed and
            ' nothing is saved.
            Dim localIdx As Integer = pageList.IndexOf(target)
            If localIdx >= 0 Then
                pageList.RemoveAt(localIdx)
                ' 选中下一个 bank（优先同页，否则切到其他非空页）
                Dim nextBank As SoundBank = Nothing
                ' The next bank is the one that slid into the freed slot, or else the new last
                ' one. Deleting index 2 of three banks leaves two, so index 1 is chosen.
                If localIdx < pageList.Count Then
                    nextBank = pageList(localIdx)
                ElseIf pageList.Count > 0 Then
                    nextBank = pageList(pageList.Count - 1)
                Else
                    ' 当前页已空，尝试切到前一个非空页
                    For p As Integer = pageIdx - 1 To 0 Step -1
                        If _pages(p).Count > 0 Then
                            nextBank = _pages(p)(_pages(p).Count - 1)
                            _currentPage = p
                            Exit For
                        End If
                    Next
                    If nextBank Is Nothing Then
                        ' 向后找非空页
                        For p As Integer = pageIdx + 1 To _pages.Count - 1
                            If _pages(p).Count > 0 Then
                                nextBank = _pages(p)(0)
                                _currentPage = p
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' RefreshBankList runs after any page change above so the list shows the page that
                ' now holds nextBank.
                If nextBank IsNot Nothing Then
                    RefreshBankList()
                    SwitchToBank(nextBank)
                Else
                    _currentBank = Nothing
                    ListBox1.SelectedIndex = -1
                    RefreshSoundButtons()
                    UpdateBankButtons()
                End If
                BankManager.SavePages(_pages)
            End If
        End If
    End Sub

    Private Sub MiBankUp_Click(sender As Object, e As EventArgs) Handles miBankUp.Click
        Dim target As SoundBank = GetSelectedBank()
        If target Is Nothing Then Return
        Dim pageIdx As Integer = GetCurrentPageIndex()
        If pageIdx < 0 Then Return
        Dim pageList = _pages(pageIdx)
        Dim localIdx As Integer = pageList.IndexOf(target)
        ' Index 0 cannot move up and -1 means not on this page, so both exit.
        If localIdx <= 0 Then Return
        ' Swaps with the previous bank, so a bank at index 3 moves to index 2. It is then
        ' re-selected so it stays current after the list is rebuilt.
        Dim temp = pageList(localIdx)
        pageList(localIdx) = pageList(localIdx - 1)
        pageList(localIdx - 1) = temp
        RefreshBankList()
        SwitchToBank(target)
        UpdateBankButtons()
        BankManager.SavePages(_pages)
    End Sub

    Private Sub MiBankDown_Click(sender As Object, e As EventArgs) Handles miBankDown.Click
        Dim target As SoundBank = GetSelectedBank()
        If target Is Nothing Then Return
        Dim pageIdx As Integer = GetCurrentPageIndex()
        If pageIdx < 0 Then Return
        Dim pageList = _pages(pageIdx)
        Dim localIdx As Integer = pageList.IndexOf(target)
        ' The last bank cannot move down, and a bank not on this page is ignored.
        If localIdx < 0 OrElse localIdx >= pageList.Count - 1 Then Return
        Dim temp = pageList(localIdx)
        pageList(localIdx) = pageList(localIdx + 1)
        pageList(localIdx + 1) = temp
        RefreshBankList()
        SwitchToBank(target)
        UpdateBankButtons()
        BankManager.SavePages(_pages)
    End Sub

#Region "按钮区滚动与缩放"

    ''' <summary>滚动条滚动回调：移动画布位置实现滚动</summary>
    Private Sub ButtonVScroll_Scroll(sender As Object, e As ScrollEventArgs)
        If _canvas Is Nothing Then Return
        ' 把滚动条的值反向应用到画布偏移
        _canvas.Top = -e.NewValue
        ' Invalidate(True) also repaints the child buttons, and Update paints at once so the view
        ' keeps up while the thumb is dragged.
        _canvas.Invalidate(True)
        _canvas.Update()
    End Sub

    ''' <summary>画布容器尺寸变化时刷新滚动条范围（窗口缩放后槽位行数增加，滚动范围自动更新）</summary>
    Private Sub ButtonViewport_Resize(sender As Object, e As EventArgs)
        UpdateButtonViewport()
    End Sub

    ''' <summary>更新画布容器的滚动范围和滚动条参数</summary>
    Private Sub UpdateButtonViewport()
        If _canvas Is Nothing OrElse _vScroll Is Nothing Then Return

        ' The scrollbar's width is always reserved on the right, so the canvas width does not
        ' change when the bar appears or hides.
        Dim scrollBarW As Integer = SystemInformation.VerticalScrollBarWidth

        ' 画布宽度：正好填满容器可用宽度
        Dim canvasW As Integer = Math.Max(0, Panel1.ClientSize.Width - scrollBarW)

        ' 画布总高度：最大行号 * CurCellH + CurCellH（留一行尾部余量）
        Dim totalH As Integer
        If _currentBank IsNot Nothing Then
            ' Height covers rows 0 through the largest GridY. With max GridY 4 and CurCellH 80
            ' that is 400. An empty bank gives one row through DefaultIfEmpty(0).
            totalH = (_currentBank.Items.Select(Function(i) i.GridY).DefaultIfEmpty(0).Max() + 1) * CurCellH
        Else
            totalH = 0
        End If
        Dim containerH As Integer = Panel1.ClientSize.Height
        ' A container 300 high with content 400 high gives maxScroll 100, and content that fits
        ' gives 0.
        Dim maxScroll As Integer = Math.Max(0, totalH - containerH)

        ' 画布宽度 = 容器可用宽度（始终填满，按钮横向按 CurCellW 排列不撑宽）
        _canvas.Width = canvasW
        ' The canvas is never shorter than the panel, so it always fills the visible area.
        _canvas.Height = Math.Max(containerH, totalH)

        ' 位置滚动条紧贴容器右边缘
        _vScroll.Bounds = New Rectangle(canvasW, 0, scrollBarW, containerH)
        _vScroll.Minimum = 0
        _vScroll.LargeChange = Math.Max(1, containerH)
        _vScroll.SmallChange = Math.Max(1, CurCellH \ 2)
        ' A WinForms scrollbar only reaches Maximum - LargeChange + 1. Adding LargeChange - 1
        ' makes the top value exactly maxScroll, so 100 + 300 - 1 = 399 lets Value reach 100.
        _vScroll.Maximum = maxScroll + _vScroll.LargeChange - 1
        _vScroll.Visible = (maxScroll > 0)

        ' After a resize or a shorter bank, the old value is clamped and the canvas offset
        ' re-synced so no blank space shows past the content.
        If _vScroll.Value > maxScroll Then _vScroll.Value = maxScroll
        _canvas.Top = -_vScroll.Value
    End Sub

    ''' <summary>按 GridX/GridY 刷新所有按钮位置（缩放变化时调用，不搬动数据，只重算像素坐标）</summary>
    Private Sub SyncButtonLocationsToGrid()
        ' Only pixel positions are recomputed from each item's cell; buttons that are null or
        ' disposed are skipped.
        For Each kvp In _soundButtonMap
            If kvp.Key IsNot Nothing AndAlso Not kvp.Key.IsDisposed Then
                Dim si As SoundItem = kvp.Value
                kvp.Key.Location = GridToPoint(si.GridX, si.GridY)
            End If
        Next
    End Sub

    ''' <summary>应用音频按钮整体缩放：更新字体、按钮尺寸，重算时长右对齐。调用后触发网格重排。</summary>
    Private Sub ApplySoundButtonScale(Optional relocate As Boolean = True)
        ' Maps _soundButtonScale linearly, so scale 1 gives factor 1.0 and scale 9 gives factor
        ' 2.0.
        Dim factor As Double = 1.0 + (_soundButtonScale - 1) / 8.0   ' 1.0 ~ 2.0
        ' 更新共享字体
        _nameFont.Dispose() : _durFont.Dispose() : _lyricFont.Dispose()
        _nameFont = New Font("微软雅黑", CSng(Math.Round(12.0 * factor, 1)), FontStyle.Bold, GraphicsUnit.Point)
        _durFont = New Font("Consolas", CSng(Math.Round(14.0 * factor, 1)), FontStyle.Bold, GraphicsUnit.Point)
        _lyricFont = New Font("微软雅黑", CSng(Math.Round(8.5 * (1.0 + (factor - 1.0) / 2.0), 1)), FontStyle.Regular, GraphicsUnit.Point)
        ' 更新所有已有按钮
        For Each kvp In _soundButtonMap
            Dim btn As Button = kvp.Key
            If btn IsNot Nothing AndAlso Not btn.IsDisposed Then
                btn.Size = New Size(CurBtnW, CurBtnH)
                ' Each button was given its own Font in RefreshSoundButtons, so the old one is
                ' disposed only after the replacement is assigned.
                Dim oldFont As Font = btn.Font
                btn.Font = New Font("微软雅黑", CurBtnFontSize, FontStyle.Bold)
                oldFont.Dispose()
            End If
        Next
        ' Order matters: sizes first, then grid-based positions, then optional overflow
        ' relocation, then the scroll range, which may grow with new rows, and finally a repaint.
        SyncButtonLocationsToGrid()
        If relocate Then RelocateOverflowButtons()
        UpdateButtonViewport()
        _canvas.Invalidate()
    End Sub

    ''' <summary>将超出可见区域（向右）的按钮重新定位到可见的空格子</summary>
    Private Sub RelocateOverflowButtons()
        If _canvas Is Nothing Then Return
        ' 可见右边界：屏幕工作区宽度减去窗体与画布的宽度差
        Dim scrollBarW As Integer = Width - _canvas.ClientSize.Width
        Dim workArea As Rectangle = Screen.GetWorkingArea(Me)
        Dim curRight As Integer = workArea.Width - scrollBarW

        ' 收集已占用格子
        Dim occupied As New HashSet(Of String)
        For Each kvp In _soundButtonMap
            Dim si = kvp.Value
            If si IsNot Nothing Then occupied.Add(si.GridX & "," & si.GridY)
        Next

        ' 求最大行号
        Dim maxRow As Integer = 0
        For Each kvp In _soundButtonMap
            If kvp.Value IsNot Nothing AndAlso kvp.Value.GridY > maxRow Then maxRow = kvp.Value.GridY
        Next

        ' 收集超出可见区域的按钮
        Dim overflowBtns As New List(Of KeyValuePair(Of Button, SoundItem))
        For Each kvp In _soundButtonMap
            Dim btn As Button = kvp.Key
            Dim si As SoundItem = kvp.Value
            If btn Is Nothing OrElse btn.IsDisposed OrElse si Is Nothing Then Continue For
            ' A tenth of a button width of slack is allowed. With CurBtnW 100 and curRight 1000, a
            ' button overflows only when its Left exceeds 910.
            If btn.Left + CurBtnW > curRight + CurBtnW \ 10 Then
                overflowBtns.Add(New KeyValuePair(Of Button, SoundItem)(btn, si))
                occupied.Remove(si.GridX & "," & si.GridY)
            End If
        Next

        If overflowBtns.Count = 0 Then Return

        For Each kvp In overflowBtns
            Dim si = kvp.Value
            Dim placed As Boolean = False
            ' Scans row by row, up to 12 rows past the current last row and 65 columns, for the
            ' first free cell whose button fits inside curRight. Only GridX/GridY change here.
            For r As Integer = 0 To maxRow + 12
                For c As Integer = 0 To 64
                    Dim key As String = c & "," & r
                    If Not occupied.Contains(key) Then
                        Dim newX As Integer = c * CurCellW + (CurCellW - CurBtnW) \ 2
                        Dim newY As Integer = r * CurCellH + (CurCellH - CurBtnH) \ 2
                        If newX + CurBtnW <= curRight Then
                            si.GridX = c
                            si.GridY = r
                            occupied.Add(key)
                            placed = True
                            Exit For
                        End If
                    End If
                Next
                If placed Then Exit For
            Next
            ' With no fitting cell, the button opens a new row at column 0, and maxRow grows so
            ' later leftovers stack on separate rows.
            If Not placed Then
                si.GridX = 0
                si.GridY = maxRow + 1
                maxRow += 1
            End If
        Next

        ' 执行搬动
        SyncButtonLocationsToGrid()
    End Sub

#End Region ' 按钮区滚动与缩放

    ' ---- 声音按钮 ----

    ''' <summary>刷新声音按钮面板（含流式定位）</summary>
    Private Sub RefreshSoundButtons()
        ' Players keep playing but drop their button references before the old buttons are
        ' disposed. Each player is reattached at the end of the rebuild.
        StopMarquee()
        For Each p In _activePlayers
            p.Button = Nothing
        Next
        _playerButtonMap.Clear()
        _kbSelectedBtn = Nothing
        _canvas.SuspendLayout()
        ' Controls.Clear does not dispose the removed controls, so the loop below disposes each
        ' old button and its own font explicitly.
        _canvas.Controls.Clear()
        For Each oldBtn In _soundButtonMap.Keys
            If oldBtn Is Nothing OrElse oldBtn.IsDisposed Then Continue For
            Dim oldBtnFont As Font = oldBtn.Font
            oldBtn.Dispose()
            oldBtnFont.Dispose()
        Next
        _soundButtonMap.Clear()
        ' Without a bank the canvas stays empty, and the viewport update collapses the scroll
        ' range.
        If _currentBank Is Nothing Then
            _canvas.ResumeLayout(False)
            UpdateButtonViewport()
            Return
        End If

        ' Items without coordinates must get cells before any button is positioned from
        ' GridX/GridY.
        AutoAssignGridPositions()

        Dim maxGy As Integer = 0
        For Each item In _currentBank.Items
            maxGy = Math.Max(maxGy, item.GridY)
            Dim btn As New SoundButtonControl
            btn.Size = New Size(CurBtnW, CurBtnH)
            btn.Location = GridToPoint(item.GridX, item.GridY)
            btn.Text = GetButtonText(item)
            btn.TextAlign = ContentAlignment.MiddleCenter
            btn.TabStop = False
            btn.BackColor = ThemeColors.ModeInactive
            btn.ForeColor = ThemeColors.TextWhite
            btn.FlatStyle = FlatStyle.Flat
            ' In drag mode each button gets a thicker green border.
            btn.FlatAppearance.BorderSize = If(_isDragMode, 2, 1)
            btn.FlatAppearance.BorderColor = If(_isDragMode, ThemeColors.DragModeGreen, ThemeColors.BorderNormal)
            btn.Font = New Font("微软雅黑", CurBtnFontSize, FontStyle.Bold)
            btn.ContextMenuStrip = cmsSound
            btn.Tag = item
            btn.AllowDrop = True
            AddHandler btn.DragEnter, AddressOf SoundButton_DragEnter
            AddHandler btn.DragDrop, AddressOf SoundButton_DragDrop
            AddHandler btn.Click, Sub(s, e) SoundButton_Click(s, e, True)
            AddHandler btn.MouseDown, AddressOf SoundButton_MouseDown
            AddHandler btn.MouseMove, AddressOf SoundButton_MouseMove
            AddHandler btn.MouseUp, AddressOf SoundButton_MouseUp
            AddHandler btn.MouseWheel, AddressOf ButtonArea_MouseWheel
            AddHandler btn.MouseEnter, AddressOf SoundButton_MouseEnter
            AddHandler btn.MouseLeave, AddressOf SoundButton_MouseLeave
            AddHandler btn.Paint, AddressOf SoundButton_Paint
            _canvas.Controls.Add(btn)
            ' The button-to-item map duplicates the Tag and is what position syncing, relocation
            ' and highlight recovery iterate.
            _soundButtonMap.Add(btn, item)
        Next

        _canvas.ResumeLayout(False)
        UpdateButtonViewport()

        ' 恢复每个播放器各自的高亮状态
        For Each p In _activePlayers
            If p.Item IsNot Nothing Then
                For Each kvp In _soundButtonMap.Keys
                    If _soundButtonMap(kvp) Is p.Item Then
                        HighlightButtonState(kvp, True, p.IsPaused)
                        p.Button = kvp
                        Exit For
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>格子坐标转像素坐标（每个格子内水平、垂直居中）</summary>
    Private Function GridToPoint(gx As Integer, gy As Integer) As Point
        ' Centers the button in its cell. With CurCellW 120, CurBtnW 100 and gx 2, X = 240 + 10 =
        ' 250.
        Return New Point(gx * CurCellW + (CurCellW - CurBtnW) \ 2,
                         gy * CurCellH + (CurCellH - CurBtnH) \ 2)
    End Function

    ''' <summary>
    ''' Inverse of GridToPoint using integer division. With 120×80 cells, (250, 95) maps to cell (2,
    ''' 1), and large negatives such as X = -130 give -1, which is clamped to 0.
    ''' </summary>
    Private Function PointToGrid(p As Point) As Point
        Dim gx As Integer = p.X \ CurCellW
        Dim gy As Integer = p.Y \ CurCellH
        If gx < 0 Then gx = 0
        If gy < 0 Then gy = 0
        Return New Point(gx, gy)
    End Function

    ''' <summary>
    ''' Linear scans of the current bank; the first item on the cell wins, and a null bank has no
    ''' occupied cells.
    ''' </summary>
    Private Function IsGridOccupied(gx As Integer, gy As Integer) As Boolean
        If _currentBank Is Nothing Then Return False
        For Each item In _currentBank.Items
            If item.GridX = gx AndAlso item.GridY = gy Then Return True
        Next
        Return False
    End Function

    Private Function GetItemAtGrid(gx As Integer, gy As Integer) As SoundItem
        If _currentBank Is Nothing Then Return Nothing
        For Each item In _currentBank.Items
            If item.GridX = gx AndAlso item.GridY = gy Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 根据画布当前宽度自动逐行摆放尚未分配格子坐标的音频按钮。
    ''' </summary>
    Private Sub AutoAssignGridPositions()
        ' Items with both coordinates at least 0 keep their cells. Any other item fills the next
        ' free cell in reading order, and the cursor carries on from the last placement instead of
        ' restarting.
        If _currentBank Is Nothing Then Return
        Dim occupied As New HashSet(Of String)
        For Each item In _currentBank.Items
            If item.GridX >= 0 AndAlso item.GridY >= 0 Then
                occupied.Add(item.GridX & "," & item.GridY)
            End If
        Next
        Dim col As Integer = 0, row As Integer = 0
        ' With 3 columns and cells (0,0) and (2,0) taken, two new items land on (1,0) and then
        ' (0,1).
        For Each item In _currentBank.Items
            ' An item with only one negative coordinate is treated as unplaced, and its other
            ' coordinate is not reserved.
            If item.GridX >= 0 AndAlso item.GridY >= 0 Then Continue For
            Do
                If Not occupied.Contains(col & "," & row) Then
                    item.GridX = col
                    item.GridY = row
                    occupied.Add(col & "," & row)
                    Exit Do
                End If
                col += 1
                If col >= MaxGridCols() Then
                    col = 0
                    row += 1
                End If
            Loop
        Next
    End Sub

    Private Function MaxGridCols() As Integer
        ' Uses the canvas width, or Panel1's when there is no canvas, divided by the cell width,
        ' and is never below 1. A width of 500 with 120-wide cells gives 4 columns.
        Dim w As Integer = If(_canvas Is Nothing, Panel1.ClientSize.Width, _canvas.ClientSize.Width)
        If w < CurCellW Then Return 1
        Return Math.Max(1, w \ CurCellW)
    End Function

    Private Function GetButtonText(item As SoundItem) As String
        Dim nameText As String = item.DisplayName()
        Dim durText As String = item.DurationText()
        ' The name gets " [hotkey]" only when a hotkey is set, such as "Intro [F1]", and the
        ' duration text goes on the second line.
        If String.IsNullOrEmpty(item.Hotkey) Then
            Return nameText & Environment.NewLine & durText
        Else
            Return nameText & " [" & item.Hotkey & "]" & Environment.NewLine & durText
        End If
    End Function

End Class
