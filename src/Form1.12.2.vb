' Handles the menu actions for adding, renaming, deleting and reordering sound banks on the
' current page, and the dropping of audio files onto the grid panel. Each handler first awaits an
' online-mode handler, and a True result means that path has already dealt with the action.
' Otherwise it edits the local _pages lists directly, then refreshes the bank list and buttons and
' saves every page through BankManager.SavePages. The handlers share _pages, _currentPage and
' _currentBank, and report their results in Label5.
Imports System.IO
Imports NAudio.CoreAudioApi
Imports NAudio.Midi
Imports NAudio.Wave
Imports System.Net.Sockets

Partial Public Class Form1
    Inherits Form

    Private Async Sub miAddBank_Click(sender As Object, e As EventArgs) Handles miAddBank.Click
        If Await HandleOnlineAddBankAsync() Then Return

        EnsurePagesValid()
        Dim banks = GetPageBanks(_currentPage)
        ' The suggested name starts one past the current bank count, so a page with 3 banks
        ' suggests "本地合集4". The inner loop bumps the number until the name is unused, giving up
        ' after 100 tries.
        Dim defaultIndex As Integer = banks.Count + 1
        Dim defaultName As String = Nothing
        Dim attempts As Integer = 0
        ' The user gets up to four prompts. Each duplicate name increments attempts, and the
        ' fourth duplicate cancels the creation.
        Do
            Dim candidateIndex As Integer = defaultIndex
            Dim candidateName As String = "本地合集" & candidateIndex
            While IsBankNameExistsInPage(banks, candidateName) AndAlso (candidateIndex - defaultIndex) < 100
                candidateIndex += 1
                candidateName = "本地合集" & candidateIndex
            End While
            defaultName = PromptForInput("添加本地合集", "请输入合集名称：", candidateName)
            If defaultName Is Nothing Then Exit Sub
            defaultName = defaultName.Trim()
            If defaultName = "" Then
                Label5.Text = "合集名不能为空"
                Exit Sub
            End If
            If Not IsBankNameExistsInPage(banks, defaultName) Then Exit Do
            Label5.Text = "合集已存在，无法创建：" & defaultName
            attempts += 1
            If attempts >= 4 Then
                Label5.Text = "合集已存在多次，已取消创建：" & defaultName
                Exit Sub
            End If
            defaultName = Nothing
        Loop
        ' defaultName is only non-null when the loop left through Exit Do with a unique, non-empty
        ' name.
        If defaultName Is Nothing Then Exit Sub
        Dim bank As New SoundBank(defaultName)
        banks.Add(bank)
        RefreshBankList()
        SwitchToBank(bank)
        UpdateBankButtons()
        BankManager.SavePages(_pages)
        ' The page letter is "A" offset by the zero-based page index, so _currentPage 2 shows as
        ' "C".
        Label5.Text = "已添加合集到第 " & CStr(Chr(AscW("A"c) + _currentPage)) & " 页：" & defaultName
    End Sub

    Private Async Sub miRenameBank_Click(sender As Object, e As EventArgs) Handles miRenameBank.Click
        Dim bank = GetSelectedBank()
        If bank Is Nothing Then
            MessageBox.Show("请先选择要重命名的合集。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim newName = PromptForInput("重命名合集", "请输入新名称：", bank.Name)
        If newName Is Nothing Then Exit Sub  ' 用户取消
        If String.IsNullOrWhiteSpace(newName) Then
            Label5.Text = "合集名不能为空"
            Exit Sub
        End If
        newName = newName.Trim()
        ' The comparison ignores case and surrounding spaces, so renaming "Drums" to " drums "
        ' counts as no change and exits without saving.
        If String.Equals(newName, bank.Name.Trim(), StringComparison.OrdinalIgnoreCase) Then Exit Sub
        ' The bank being renamed is excluded from the duplicate check, so it does not collide with
        ' its own old name.
        If IsBankNameExistsInPageExcept(GetPageBanks(_currentPage), newName, bank) Then
            Label5.Text = "合集已存在，无法重命名：" & newName
            Exit Sub
        End If
        If Await HandleOnlineRenameBankAsync(bank, newName) Then Return

        bank.Name = newName
        RefreshBankList()
        UpdateBankButtons()
        BankManager.SavePages(_pages)
    End Sub

    Private Async Sub miDeleteBank_Click(sender As Object, e As EventArgs) Handles miDeleteBank.Click
        Dim bank = GetSelectedBank()
        If bank Is Nothing Then
            MessageBox.Show("请先选择要删除的合集。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The minimum of one bank is counted across all pages and only applies locally; in online
        ' mode the last bank can be deleted.
        If Not _onlineMode AndAlso GetTotalBankCount() <= 1 Then
            MessageBox.Show("至少保留一个合集。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If MessageBox.Show("确定要删除合集 [" & bank.Name & "] 及其所有音频吗？", "确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        If Await HandleOnlineDeleteBankAsync(bank) Then Return

        ' 本地模式：从当前页移除并切换到相邻合集
        Dim pageIdx = GetCurrentPageIndex()
        If pageIdx >= 0 Then
            Dim banks = _pages(pageIdx)
            Dim index = banks.IndexOf(bank)
            If index >= 0 Then
                banks.RemoveAt(index)
                Dim nextBank As SoundBank = Nothing
                ' The successor is the bank that moved into the removed slot, or the new last bank
                ' if the deleted one was last. For example, deleting index 2 of 3 leaves a count
                ' of 2, so the code picks banks(1).
                If index < banks.Count Then nextBank = banks(index) Else If banks.Count > 0 Then nextBank = banks(banks.Count - 1)
                If nextBank Is Nothing Then
                    ' If the page is now empty, earlier pages are searched backward for their last
                    ' bank, then later pages forward for their first bank. _currentPage moves with
                    ' the choice, so RefreshBankList shows that bank's page.
                    For previousPage = pageIdx - 1 To 0 Step -1
                        If _pages(previousPage).Count > 0 Then
                            nextBank = _pages(previousPage)(_pages(previousPage).Count - 1)
                            _currentPage = previousPage
                            Exit For
                        End If
                    Next
                End If
                If nextBank Is Nothing Then
                    For nextPage = pageIdx + 1 To _pages.Count - 1
                        If _pages(nextPage).Count > 0 Then
                            nextBank = _pages(nextPage)(0)
                            _currentPage = nextPage
                            Exit For
                        End If
                    Next
                End If
                If nextBank IsNot Nothing Then
                    RefreshBankList()
                    SwitchToBank(nextBank)
                Else
                    ' When no bank remains on any page, the selection and sound buttons are
                    ' cleared instead of switching.
                    _currentBank = Nothing
                    ListBox1.SelectedIndex = -1
                    RefreshSoundButtons()
                    UpdateBankButtons()
                End If
                BankManager.SavePages(_pages)
            End If
        End If
    End Sub

    Private Async Sub miBankUp_Click(sender As Object, e As EventArgs) Handles miBankUp.Click
        If Await HandleOnlineBankUpAsync() Then Return

        Dim bank = GetSelectedBank()
        If bank Is Nothing Then Exit Sub
        Dim pageIdx = GetCurrentPageIndex()
        If pageIdx < 0 Then Exit Sub
        Dim banks = _pages(pageIdx)
        Dim index = banks.IndexOf(bank)
        ' An index of 0 is already at the top, and -1 means the bank is not on this page; both
        ' leave the order unchanged.
        If index <= 0 Then Exit Sub
        Dim tmp = banks(index)
        banks(index) = banks(index - 1)
        banks(index - 1) = tmp
        RefreshBankList()
        ' Reselecting the moved bank keeps the selection on it after the list is rebuilt in its
        ' new order.
        SwitchToBank(bank)
        UpdateBankButtons()
        BankManager.SavePages(_pages)
    End Sub

    Private Async Sub miBankDown_Click(sender As Object, e As EventArgs) Handles miBankDown.Click
        If Await HandleOnlineBankDownAsync() Then Return

        Dim bank = GetSelectedBank()
        If bank Is Nothing Then Exit Sub
        Dim pageIdx = GetCurrentPageIndex()
        If pageIdx < 0 Then Exit Sub
        Dim banks = _pages(pageIdx)
        Dim index = banks.IndexOf(bank)
        ' The last index cannot move down, and -1 means the bank was not found.
        If index < 0 OrElse index >= banks.Count - 1 Then Exit Sub
        Dim tmp = banks(index)
        banks(index) = banks(index + 1)
        banks(index + 1) = tmp
        RefreshBankList()
        SwitchToBank(bank)
        UpdateBankButtons()
        BankManager.SavePages(_pages)
    End Sub

    '  拖放添加声音
    Private Async Sub Panel1_DragDrop(sender As Object, e As DragEventArgs)
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing OrElse files.Length = 0 Then Exit Sub
        ' DragEventArgs X and Y are screen coordinates, and HandleAudioFileDropAsync converts
        ' them.
        Await HandleAudioFileDropAsync(files, New Point(e.X, e.Y))
    End Sub

    Private Async Function HandleAudioFileDropAsync(files As String(), screenPoint As Point) As Task
        If Await HandleOnlineAudioFileDropAsync(files) Then
            Return
        End If

        If _currentBank Is Nothing Then
            Label5.Text = "请先创建一个合集"
            Return
        End If

        ' Files are kept by their lower-cased extension, so ".WAV" and ".wav" are treated the
        ' same.
        Dim audioFiles = files.Where(Function(f) _audioExtensions.Contains(Path.GetExtension(f).ToLowerInvariant())).ToList()
        If audioFiles.Count = 0 Then
            Return
        End If

        ' The point becomes panel-relative, and the scroll offset is added so it maps to content
        ' rows rather than visible rows.
        Dim clientPoint = Panel1.PointToClient(screenPoint)
        If _vScroll IsNot Nothing Then
            clientPoint.Y += _vScroll.Value
        End If
        Dim gridPoint = PointToGrid(clientPoint)
        Dim targetCol = gridPoint.X
        Dim targetRow = gridPoint.Y

        ' If the drop cell is taken, placement starts at the nearest free cell instead.
        If IsGridOccupied(targetCol, targetRow) Then
            Dim nearest = FindNearestFreeGrid(targetCol, targetRow)
            targetCol = nearest.X
            targetRow = nearest.Y
        End If

        Dim addedCount As Integer = 0
        ' Files fill cells from left to right and wrap to column 0 of the next row at MaxGridCols.
        ' With 8 columns, a file placed at column 7 of row 2 moves the next target to column 0 of
        ' row 3. A file that fails to add leaves the target cell unchanged.
        For Each filePath In audioFiles
            If AddSoundFile(filePath, targetCol, targetRow) Then
                addedCount += 1
                targetCol += 1
                If targetCol >= MaxGridCols() Then
                    targetCol = 0
                    targetRow += 1
                End If

                If IsGridOccupied(targetCol, targetRow) Then
                    Dim nearest = FindNearestFreeGrid(targetCol, targetRow)
                    targetCol = nearest.X
                    targetRow = nearest.Y
                End If
            End If
        Next

        ' The list, buttons and saved pages are only touched when at least one file was added.
        If addedCount > 0 Then
            RefreshBankList()
            RefreshSoundButtons()
            BankManager.SavePages(_pages)
            Label5.Text = "已添加 " & addedCount & " 个音频文件到当前合集"
        End If
    End Function

End Class
