' Main-form handlers for the sound context menu and a login button: removing lyrics from a sound
' item, removing selected items from the current bank, and adding audio files to the bank. Each
' menu handler takes the right-clicked item from cmsSound.Tag or the current multi-selection. In
' online mode the work is handed to async helpers. Otherwise the handler changes _currentBank or
' the item directly, refreshes buttons and the lyrics view, and persists everything with
' BankManager.SavePages(_pages). The add flow reads _panelRightClickPoint to choose the first grid
' cell and always resets it to (-1,-1) afterwards.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports NAudio.CoreAudioApi
Imports NAudio.Midi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports rubberband
Imports rubberband.Interop

Imports GaltaTec.Skin

Partial Public Class Form1
    Inherits Form

    Private Async Sub miSoundRemoveLyrics_Click(sender As Object, e As EventArgs) Handles miSoundRemoveLyrics.Click
        ' ===== 删除当前歌曲的唱词设置并刷新编辑区显示 =====
        Dim item As SoundItem = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Exit Sub

        If _onlineMode Then
            ' 在线模式：删除远程唱词并清空 UI
            If String.IsNullOrEmpty(item.LyricsFile) AndAlso String.IsNullOrEmpty(item.LyricsRemoteKey) Then
                Label5.Text = "该歌曲没有设置唱词"
                Exit Sub
            End If
            Await DeleteOnlineLyricsAsync(item)
            ' Invalidating the button makes it redraw with the item's updated state.
            Dim btn0 As Button = FindButtonForItem(item)
            If btn0 IsNot Nothing Then btn0.Invalidate()
            Dim pl0 = FindPlayerForItem(item)
            ' The lyrics grid, list and panel are cleared only when the item is loaded in a
            ' player, and track info is then reloaded under the current _playRequestGen.
            If pl0 IsNot Nothing Then
                dgvLyrics.Rows.Clear()
                _currentLyrics = New List(Of LyricsLine)()
                Panel3.SetLyrics(New List(Of LyricsLine)())
                Await ShowTrackInfoAsync(item, _playRequestGen)
            End If
            ' The online branch stops here without calling SavePages, unlike the offline path
            ' below.
            TableLayoutPanel4.Visible = False
            Exit Sub
        End If

        If String.IsNullOrEmpty(item.LyricsFile) Then
            Label5.Text = "该歌曲没有设置唱词"
            Exit Sub
        End If
        ' The empty string marks "no lyrics", which is what the IsNullOrEmpty check above relies
        ' on.
        item.LyricsFile = ""
        Dim btn As Button = FindButtonForItem(item) : If btn IsNot Nothing Then btn.Invalidate()
        Dim player = FindPlayerForItem(item)
        If player IsNot Nothing Then
            dgvLyrics.Rows.Clear()
            _currentLyrics = New List(Of LyricsLine)()
            Panel3.SetLyrics(New List(Of LyricsLine)())
            Await ShowTrackInfoAsync(item, _playRequestGen)
        End If
        ' The change is saved only after the UI is updated, so a save failure leaves the display
        ' already cleared.
        BankManager.SavePages(_pages)
        Label5.Text = "已删除唱词"
        TableLayoutPanel4.Visible = False
    End Sub

    Private Async Sub miSoundDelete_Click(sender As Object, e As EventArgs) Handles miSoundDelete.Click
        ' ===== 右键菜单"删除"（仅从合集中移除，不删除磁盘文件）=====
        ' 多选时弹出一个"是/否确认"框，逐一移除选中的 Sound 按钮对应的 SoundItem。
        If _currentBank Is Nothing Then Exit Sub

        ' 多选优先；若当前没有选中任何项，则尝试使用右键菜单的 Tag（兼容旧用法的单项删除）
        Dim items As List(Of SoundItem) = GetSelectedItems()
        If items.Count = 0 Then
            ' The Tag item is used only if it still belongs to the current bank, so a stale menu
            ' target cannot be removed.
            Dim extra As SoundItem = TryCast(cmsSound.Tag, SoundItem)
            If extra IsNot Nothing AndAlso _currentBank.Items.Contains(extra) Then items.Add(extra)
        End If
        If items.Count = 0 Then Exit Sub

        Dim msg As String
        If _onlineMode Then
            If items.Count = 1 Then
                Dim display As String = items(0).DisplayName()
                msg = "将从服务器删除在线音乐：[" & display & "]" & Environment.NewLine & "同时删除对应的缓存和数据库中的排序记录。" & Environment.NewLine & "此操作不可撤销，是否继续？"
            Else
                msg = "将从服务器删除选中的 " & items.Count & " 个在线音乐。" & Environment.NewLine & "同时删除对应的缓存和数据库中的排序记录。" & Environment.NewLine & "此操作不可撤销，是否继续？"
            End If
        Else
            If items.Count = 1 Then
                msg = "确定要从当前合集中移除 [" & items(0).DisplayName() & "] 吗？" & Environment.NewLine & "不会删除磁盘上的源文件。"
            Else
                msg = "确定要从当前合集中移除选中的 " & items.Count & " 个音频吗？" & Environment.NewLine & "不会删除磁盘上的源文件。"
            End If
        End If
        ' Any answer other than Yes cancels the delete before playback or data is touched.
        If MessageBox.Show(msg, "删除", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' 如果正在播放所选音频之一，先停止所有播放以免继续引用已删除条目
        If items.Any(Function(it) _playingItem Is it) Then
            StopAllPlayback(False)
        End If

        ' When the online helper returns True it has done the deletion, so the local removal below
        ' is skipped.
        If Await HandleOnlineSoundDeleteAsync(items) Then Exit Sub

        For Each it As SoundItem In items
            _currentBank.Items.Remove(it)
        Next
        ' Selection is cleared because it may still point to items that were just removed.
        _selectedSoundItems.Clear()
        RefreshSoundButtons()
        BankManager.SavePages(_pages)
        Label5.Text = "已从当前合集中移除 " & items.Count & " 个音频"
    End Sub

    Private Async Sub miAddSounds_Click(sender As Object, e As EventArgs) Handles miAddSounds.Click
        Await AddSoundsToBankAsync()
    End Sub


    Private Async Function AddSoundsToBankAsync() As Task
        If Await HandleOnlineAddSoundsAsync() Then
            ' After an online add, the right-click point is reset so a later add does not reuse a
            ' stale position.
            _panelRightClickPoint = New Point(-1, -1)
            Return
        End If

        If _currentBank Is Nothing Then
            MessageBox.Show("请先创建一个合集。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using ofd As New OpenFileDialog()
            ofd.Filter = AUDIO_FILTER
            ofd.Title = "选择音频文件（可多选）"
            ofd.Multiselect = True
            If ofd.ShowDialog() <> DialogResult.OK Then Return
            ' 计算起始落位网格（仅当右键点击有意义时）
            Dim startGx As Integer = -1, startGy As Integer = -1
            ' A point of (-1,-1) means no right-click position, so -1 is passed through and
            ' AddSoundFile picks the placement.
            If _panelRightClickPoint.X >= 0 AndAlso _panelRightClickPoint.Y >= 0 Then
                Dim g = PointToGrid(_panelRightClickPoint)
                startGx = g.X : startGy = g.Y
                If IsGridOccupied(startGx, startGy) Then
                    Dim freeSlot = FindNearestFreeGrid(startGx, startGy)
                    startGx = freeSlot.X : startGy = freeSlot.Y
                End If
            End If
            Dim addedCount As Integer = 0
            For Each path In ofd.FileNames
                ' Only files that AddSoundFile accepts are counted, and only they move the
                ' placement cursor forward.
                If AddSoundFile(path, startGx, startGy) Then
                    addedCount += 1
                    ' 批量添加：连续落在右键位置右侧/后续位置
                    If startGx >= 0 Then
                        ' The cursor fills cells left to right and wraps rows. For example, with
                        ' MaxGridCols() = 8, (7,2) becomes (8,2), then (0,3). An occupied cell is
                        ' then replaced by the nearest free one.
                        startGx += 1
                        If startGx >= MaxGridCols() Then
                            startGx = 0
                            startGy += 1
                        End If
                        ' 若下一格被占用则跳到下一个有效空位
                        If startGx >= 0 AndAlso startGy >= 0 AndAlso IsGridOccupied(startGx, startGy) Then
                            Dim nextGrid = FindNearestFreeGrid(startGx, startGy)
                            startGx = nextGrid.X
                            startGy = nextGrid.Y
                        End If
                    End If
                End If
            Next
            ' The point is reset so a later add from the menu without a right-click does not reuse
            ' this position.
            _panelRightClickPoint = New Point(-1, -1)
            RefreshBankList()
            RefreshSoundButtons()
            BankManager.SavePages(_pages)
            Label5.Text = "已添加 " & addedCount & " 个音频"
        End Using
    End Function

    Private Async Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        ' The login work is handed to PerformLoginAsync; the button only awaits it.
        Await PerformLoginAsync()
    End Sub
End Class
