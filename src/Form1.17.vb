' Manages online collections for the selected online page: it turns local folders into remote
' collections and uploads their audio, reloads the collection list, moves a collection up or down
' and saves the order, and deletes tracks. Row i of ListBox1 always stands for
' _onlineCollections(i), so code that changes the list either rebuilds ListBox1 or undoes its own
' change. Collections are created and reloaded before any track is sent. Upload, move and delete
' report progress and failures in Label5.
Option Strict On
Imports NAudio.Wave
Imports NAudio.Midi
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Linq
Imports System.Threading.Tasks
Imports System.IO.Compression



Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Async Function UploadFoldersToCurrentPageAsync(folders As List(Of String)) As Task
        ' The page is read once, so every create and upload in this run targets the same page even
        ' if the selection changes during the awaits.
        Dim activePage As String = SelectedOnlinePageName()
        If String.IsNullOrWhiteSpace(activePage) Then
            Label5.Text = "请先选择在线页面"
            Return
        End If

        Try
            For Each folder In folders
                ' Trailing separators are trimmed first, so "D:\Songs\Jazz\" gives "Jazz" rather
                ' than an empty name; a drive root such as "D:\" still gives an empty name and is
                ' skipped.
                Dim collectionName = IO.Path.GetFileName(folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
                If String.IsNullOrWhiteSpace(collectionName) Then Continue For
                Label5.Text = "正在创建合集：" & collectionName
                Label5.Refresh()

                Try
                    Await _onlineApi.AddCollectionAsync(activePage, collectionName)
                Catch
                    ' 合集可能已存在，继续上传曲目到已有合集
                End Try
            Next

            ' 查询当前页刚才新建的合集，并选中第一个
            Await ReloadOnlineCollectionsAsync()
            If folders.Count > 0 Then
                Dim firstCollection = IO.Path.GetFileName(folders(0).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
                SwitchOnlineCollection(firstCollection)
            End If

            Label5.Text = "合集已建立，开始上传音频..."

            Dim totalTracks As Integer = 0
            Dim currentTrack As Integer = 0
            For Each folder In folders
                ' This first pass counts audio files so the label can show a running "n/total".
                ' Extensions are lowercased before the lookup, as in the upload loop.
                totalTracks += IO.Directory.EnumerateFiles(folder, "*", IO.SearchOption.AllDirectories).Count(Function(f) _audioExtensions.Contains(IO.Path.GetExtension(f).ToLowerInvariant()))
            Next

            For Each folder In folders
                Dim collectionName = IO.Path.GetFileName(folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
                If String.IsNullOrWhiteSpace(collectionName) Then Continue For

                ' Each folder's collection is made current before its files upload, and
                ' AppendUploadedSoundToCurrentBank below runs while it is current.
                SwitchOnlineCollection(collectionName)

                For Each filePath In IO.Directory.EnumerateFiles(folder, "*", IO.SearchOption.AllDirectories)
                    Dim ext = IO.Path.GetExtension(filePath).ToLowerInvariant()
                    If Not _audioExtensions.Contains(ext) Then Continue For

                    ' For folder "D:\Songs\Jazz" and file "D:\Songs\Jazz\Live\a.mp3", this gives
                    ' "\Live\a.mp3", then "Live\a.mp3", then "Live/a.mp3". The server always
                    ' receives forward slashes.
                    Dim relativePath = filePath.Substring(folder.Length).TrimStart(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).Replace(IO.Path.DirectorySeparatorChar, "/")
                    Dim fileName = IO.Path.GetFileName(filePath)
                    Dim remark = IO.Path.GetFileNameWithoutExtension(filePath)
                    ' Progress is shown as 0 of 1 until the upload callback reports real byte
                    ' counts.
                    ShowOnlineUploadProgress(fileName, 0L, 1L)
                    Dim result = Await _onlineApi.UploadTrackWithRelativePathAsync(activePage, collectionName, filePath, relativePath, remark, Sub(sent, total) ShowOnlineUploadProgress(fileName, sent, total))
                    AppendUploadedSoundToCurrentBank(result, collectionName, remark, fileName)
                    currentTrack += 1
                    Label5.Text = $"正在上传 ({currentTrack}/{totalTracks})：{collectionName}\{fileName}"
                Next
            Next

            ' folders.Count includes any folders that were skipped for having an empty name.
            Label5.Text = $"上传完成：新建 {folders.Count} 个合集，共上传 {currentTrack} 个音频"
        Catch ex As Exception
            Label5.Text = "上传文件夹失败：" & ex.Message
        End Try
    End Function
    Private Async Function ReloadOnlineCollectionsAsync() As Task
        Dim page = SelectedOnlinePageName()
        If String.IsNullOrWhiteSpace(page) Then Return
        _onlineCollections = Await _onlineApi.GetCollectionsAsync(page)
        ListBox1.Items.Clear()
        For Each c In _onlineCollections
            Dim cnt As Integer = 0
            ' track_count is optional; a missing or unparsable value stays 0. With 12 tracks a row
            ' reads "Jazz(12)", and with 0 it reads just "Jazz".
            If c.ContainsKey("track_count") Then Integer.TryParse(Convert.ToString(c("track_count")), cnt)
            Dim disp = If(cnt > 0, $"({cnt})", "")
            ListBox1.Items.Add($"{Convert.ToString(c("name"))}{disp}")
        Next
        If ListBox1.Items.Count > 0 Then
            ListBox1.SelectedIndex = 0
        Else
            ' With no items nothing is selected, so the sound buttons are refreshed here directly.
            RefreshSoundButtons()
        End If
    End Function
    ''' <summary>
    ''' direction is added to the current index: -1 moves the collection up and +1 moves it down. A
    ''' target outside the list returns with nothing changed.
    ''' </summary>
    Private Async Function MoveOnlineCollectionAsync(direction As Integer) As Task
        If Not _onlineMode OrElse ComboBox2.SelectedIndex < 0 OrElse ListBox1.SelectedIndex < 0 Then Return

        Dim oldIndex = ListBox1.SelectedIndex
        Dim newIndex = oldIndex + direction
        If newIndex < 0 OrElse newIndex >= _onlineCollections.Count Then Return

        ' The local list is reordered first, then the full ordered name list is sent. For example,
        ' oldIndex 2 with direction -1 moves the item to index 1.
        Dim collection As Dictionary(Of String, Object) = _onlineCollections(oldIndex)
        _onlineCollections.RemoveAt(oldIndex)
        _onlineCollections.Insert(newIndex, collection)

        Try
            Await _onlineApi.ReorderCollectionsAsync(SelectedOnlinePageName(),
                                                     _onlineCollections.Select(Function(x) Convert.ToString(x("name"))).ToList())
            ListBox1.Items.Clear()
            For Each item In _onlineCollections
                Dim cnt As Integer = 0
                If item.ContainsKey("track_count") Then Integer.TryParse(Convert.ToString(item("track_count")), cnt)
                Dim disp = If(cnt > 0, $"({cnt})", "")
                ListBox1.Items.Add($"{Convert.ToString(item("name"))}{disp}")
            Next
            ListBox1.SelectedIndex = newIndex
            Label5.Text = "在线合集排序已保存"
        Catch ex As Exception
            ' ListBox1 is not rebuilt before a failure, so it still shows the old order. Only the
            ' local list and the selection are put back.
            Dim movedCollection = _onlineCollections(newIndex)
            _onlineCollections.RemoveAt(newIndex)
            _onlineCollections.Insert(oldIndex, movedCollection)
            ListBox1.SelectedIndex = oldIndex
            Label5.Text = "保存在线合集排序失败：" & ex.Message
        End Try
    End Function
    Private Async Function DeleteOnlineTracksAsync(items As List(Of SoundItem)) As Task
        Try
            For Each item In items
                ' Items without a RemoteKey get no server call, but their cache file is still
                ' removed. If one delete fails, the remaining items and the reload are skipped.
                If Not String.IsNullOrWhiteSpace(item.RemoteKey) Then
                    Await _onlineApi.DeleteTrackAsync(SelectedOnlinePageName(), SelectedOnlineCollectionName(), item.RemoteKey)
                End If
                DeleteOnlineCacheFile(item)
            Next
            Await LoadOnlineTracksAsync(ListBox1.SelectedIndex)
            ' The count includes items that had no RemoteKey.
            Label5.Text = $"已从服务器删除 {items.Count} 个音频"
        Catch ex As Exception
            Label5.Text = "删除在线音乐失败：" & ex.Message
        End Try
    End Function
End Class
