''' <summary>
''' Provides a keyword search window over the sound banks of the owning form. Typing restarts a 200
''' ms timer, so DoSearch runs once after input pauses. DoSearch scans every page, bank and item
''' from OwnerForm.GetAllPages and adds a grid row for each matching display name, with the
''' bank/item pair kept in the row's Tag. Clicking a row passes that pair back to OwnerForm to
''' locate it, and double-clicking also plays it. OwnerForm must be set before any results can
''' appear.
''' </summary>
Public Class Search
    Public Property OwnerForm As Form1
    Private _searchTimer As Timer

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        For Each col As DataGridViewColumn In dgvResult.Columns
            col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        Next

        ' The tick handler stops the timer before searching, so each Start produces at most one
        ' DoSearch, 200 ms after the last restart.
        _searchTimer = New Timer With {.Interval = 200}
        AddHandler _searchTimer.Tick, Sub()
                                          _searchTimer.Stop()
                                          DoSearch()
                                      End Sub
    End Sub

    Public Sub ActivateSearchBox()
        Activate()
        txtKeyword.Focus()
        txtKeyword.SelectAll()
    End Sub

    Private Sub txtKeyword_TextChanged(sender As Object, e As EventArgs) Handles txtKeyword.TextChanged
        ' Stopping and then starting resets the countdown, so rapid keystrokes keep postponing the
        ' search until typing pauses.
        _searchTimer.Stop()
        _searchTimer.Start()
    End Sub

    Private Sub DoSearch()
        ' The grid is cleared first, so an empty keyword or a missing owner leaves no stale
        ' results.
        dgvResult.Rows.Clear()

        Dim keyword As String = txtKeyword.Text.Trim()
        If keyword.Length = 0 OrElse OwnerForm Is Nothing Then
            lblCount.Text = "输入关键字以搜索"
            Return
        End If

        Dim allPages As List(Of List(Of SoundBank)) = OwnerForm.GetAllPages()
        Dim matchCount As Integer = 0

        For pageIndex As Integer = 0 To allPages.Count - 1
            For Each soundBank As SoundBank In allPages(pageIndex)
                For Each soundItem As SoundItem In soundBank.Items
                    Dim displayName As String = soundItem.DisplayName()
                    ' The match is a case-insensitive substring test, and items with no display
                    ' name are skipped.
                    If displayName IsNot Nothing AndAlso displayName.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' The page letter comes from the index: page 0 shows A, and page 2 shows
                        ' C.
                        Dim rowIndex As Integer = dgvResult.Rows.Add(Chr(65 + pageIndex), soundBank.Name, displayName)
                        dgvResult.Rows(rowIndex).Tag = New KeyValuePair(Of SoundBank, SoundItem)(soundBank, soundItem)
                        matchCount += 1
                    End If
                Next
            Next
        Next

        lblCount.Text = $"找到 {matchCount} 条结果"
    End Sub

    Private Sub dgvResult_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvResult.CellClick
        LocateRow(e.RowIndex, False)
    End Sub

    Private Sub dgvResult_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvResult.CellDoubleClick
        LocateRow(e.RowIndex, True)
    End Sub

    Private Sub LocateRow(rowIndex As Integer, Optional play As Boolean = False)
        ' Header clicks report row index -1 and are ignored.
        If rowIndex >= 0 Then
            Dim soundPair As KeyValuePair(Of SoundBank, SoundItem) = Nothing
            ' If a row has no pair Tag, soundPair keeps its default, whose Key and Value are
            ' Nothing, so the check below skips it.
            If TypeOf dgvResult.Rows(rowIndex).Tag Is KeyValuePair(Of SoundBank, SoundItem) Then
                soundPair = DirectCast(dgvResult.Rows(rowIndex).Tag, KeyValuePair(Of SoundBank, SoundItem))
            End If

            If soundPair.Key IsNot Nothing AndAlso soundPair.Value IsNot Nothing AndAlso OwnerForm IsNot Nothing Then
                OwnerForm.LocateSoundItem(soundPair.Key, soundPair.Value)
                If play Then
                    OwnerForm.PlayLocatedSoundItem(soundPair.Value)
                End If
            End If
        End If
    End Sub

    Private Sub txtKeyword_KeyDown(sender As Object, e As KeyEventArgs) Handles txtKeyword.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' The search runs now, so the pending timer is stopped.
            e.SuppressKeyPress = True
            _searchTimer.Stop()
            DoSearch()

            If dgvResult.Rows.Count > 0 Then
                ' Column 2 holds the display name.
                dgvResult.CurrentCell = dgvResult.Rows(0).Cells(2)
            End If
        End If
    End Sub

    Private Sub Search_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' A close by the user only hides the window so it can be reused, while other close reasons
        ' proceed.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub

    Private Sub Search_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Not Visible Then
            _searchTimer.Stop()
        End If
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        _searchTimer.Stop()
        _searchTimer.Start()
        ActivateSearchBox()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Clearing the text raises TextChanged, which schedules a search that shows the
        ' empty-keyword prompt.
        txtKeyword.Text = Nothing
        ActivateSearchBox()
    End Sub
End Class
