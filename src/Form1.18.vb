' Online-mode operations for the sound bank: caching remote audio to a local file, reading,
' uploading and deleting an item's lyrics on the server, uploading dropped audio files into the
' current bank, and loading a collection chosen from the online list. The audio cache download
' registers its cancellation source and target path in the shared _activeCacheDownloadCts and
' _activeCacheDownloadPath fields after clearing the previous download, so one cache download is
' tracked at a time. Uploads and deletes only change an item's remote fields after the server call
' returns without an exception. Progress and errors are reported through Label5 rather than thrown
' to the caller.
Imports NAudio
Imports NAudio.Dsp
Imports NAudio.Mixer
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports Rubberband
Imports System.Collections.Generic
Imports System.Data.SqlTypes
Imports System.Drawing.Bitmap
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the local cache path when the file already exists or the download completes, and ""
    ''' when the item has no remote URL, no cache path can be built, the download is cancelled or it
    ''' fails.
    ''' </summary>
    Private Async Function EnsureOnlineCacheFileAsync(item As SoundItem) As Task(Of String)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.RemoteUrl) Then Return ""
        Dim cachePath As String = GetOnlineCacheFilePath(item)
        If String.IsNullOrEmpty(cachePath) Then Return ""
        If IsOnlineCacheFileExists(item) Then
            Return cachePath
        End If

        ' 启动缓存下载（可取消），同时清理上一次的下载
        CancelActiveCacheDownload()
        ' The token source is stored in the shared fields before the download starts, so a later
        ' call to CancelActiveCacheDownload can stop this transfer.
        Dim cacheCts As New System.Threading.CancellationTokenSource()
        _activeCacheDownloadCts = cacheCts
        _activeCacheDownloadPath = cachePath
        ' The length of any partial file already on disk becomes the resume offset, so an
        ' interrupted download continues from where it stopped instead of starting over.
        Dim resumeFrom As Long = SafeGetFileLength(cachePath)
        SafeSetLabel5("正在缓存：" & item.DisplayName() & " " & ResumePercentLabel(resumeFrom))

        Dim ct = cacheCts.Token
        Try
            ' The progress callback is left empty on purpose, so this call never writes progress
            ' to the label.
            Await _onlineApi.DownloadWithResumeAsync(item.RemoteUrl, cachePath, resumeFrom,
                Sub(done, total)
                    ' 进度已经通过分段加载回调更新，这里不再重复设置标签
                End Sub, ct)
            ' Cancellation can be seen through the token without an exception. Both cancellation
            ' paths keep the partial file so the next call can resume from it.
            If ct.IsCancellationRequested Then
                Try : cacheCts.Dispose() : Catch : End Try
                Return ""
            End If
            SafeSetLabel5("已缓存到本地：" & item.DisplayName())
            Try : cacheCts.Dispose() : Catch : End Try
            Return cachePath
        Catch ex As OperationCanceledException
            Try : cacheCts.Dispose() : Catch : End Try
            Return ""
        Catch
            SafeSetLabel5("缓存失败：" & item.DisplayName())
            Try : DeleteCacheFileWithRetry(cachePath) : Catch : End Try
            Try : cacheCts.Dispose() : Catch : End Try
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns "" without a server call when the item has no lyrics URL.
    ''' </summary>
    Public Async Function LoadOnlineLyricsTextAsync(item As SoundItem) As Task(Of String)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.LyricsRemoteUrl) Then Return ""
        Return Await _onlineApi.GetTextAsync(item.LyricsRemoteUrl)
    End Function

    ''' <summary>
    ''' Requires the item to be linked to a server track through RemoteKey and the lyrics file to
    ''' exist locally. It returns False with a status message otherwise or when the upload throws.
    ''' </summary>
    Public Async Function UploadOnlineLyricsAsync(item As SoundItem, lyricsFilePath As String, Optional overwrite As Boolean = False) As Task(Of Boolean)
        If item Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(item.RemoteKey) Then
            Label5.Text = "上传唱词失败：歌曲未关联到服务端文件"
            Return False
        End If
        If String.IsNullOrWhiteSpace(lyricsFilePath) OrElse Not File.Exists(lyricsFilePath) Then
            Label5.Text = "唱词文件不存在：" & lyricsFilePath
            Return False
        End If
        Try
            Dim data = Await _onlineApi.UploadLyricsAsync(
                item.RemotePageName,
                item.RemoteCollectionName,
                item.RemoteKey,
                lyricsFilePath,
                overwrite,
                Sub(d, t)
                    ' The t > 0 check avoids dividing by zero. Integer division gives whole
                    ' percents, for example d = 512 and t = 2048 shows 25%.
                    If t > 0 Then
                        Label5.Text = $"正在上传唱词 {(d * 100 \ t)}%"
                    End If
                End Sub)
            ' 跟踪新的远程 lyrics_file key，便于后续 RefreshFromServer 做差量清理
            Dim newLyricsKey As String = ""
            ' The key the server reports in lyrics_file is preferred, and the local file name is
            ' the fallback when the response lacks it or it is blank.
            If data IsNot Nothing AndAlso data.ContainsKey("lyrics_file") Then
                newLyricsKey = Convert.ToString(data("lyrics_file"))
            End If
            If String.IsNullOrWhiteSpace(newLyricsKey) Then
                newLyricsKey = Path.GetFileName(lyricsFilePath)
            End If
            item.LyricsRemoteKey = newLyricsKey
            If data IsNot Nothing AndAlso data.ContainsKey("lyrics_url") Then
                item.LyricsRemoteUrl = Convert.ToString(data("lyrics_url"))
            End If
            ' Once uploaded, the lyrics are identified by the remote key and URL, so the local
            ' file reference is cleared.
            item.LyricsFile = ""
            Label5.Text = "唱词上传成功：" & newLyricsKey

            Return True
        Catch ex As InvalidOperationException
            Label5.Text = "上传唱词失败：" & ex.Message
            Return False
        Catch ex As Exception
            Label5.Text = "上传唱词失败：" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The item's lyrics fields are cleared only after the server delete succeeds. On an exception
    ''' they stay unchanged and False is returned.
    ''' </summary>
    Public Async Function DeleteOnlineLyricsAsync(item As SoundItem) As Task(Of Boolean)
        If item Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(item.RemoteKey) Then
            Label5.Text = "删除唱词失败：歌曲未关联到服务端文件"
            Return False
        End If
        Try
            Await _onlineApi.DeleteLyricsAsync(item.RemotePageName, item.RemoteCollectionName, item.RemoteKey)
        Catch ex As Exception
            Label5.Text = "删除唱词失败：" & ex.Message
            Return False
        End Try
        ' 成功后本地清空唱词字段
        item.LyricsRemoteKey = ""
        item.LyricsRemoteUrl = ""
        item.LyricsFile = ""
        Return True
    End Function

    Private Async Function UploadOnlineDroppedFilesAsync(files() As String) As Task
        Await AddOnlineDroppedSoundsAsync(files)
    End Function

    ''' <summary>
    ''' Only files whose lowercased extension is in _audioExtensions are handled, and they are
    ''' uploaded one at a time. An exception stops the remaining uploads and skips the second pass,
    ''' though items already updated in the bank keep their changes.
    ''' </summary>
    Private Async Function AddOnlineDroppedSoundsAsync(files() As String) As Task
        If _currentBank Is Nothing Then Return

        Dim uploadedEntries As New List(Of KeyValuePair(Of String, SoundItem))
        Try
            For Each ff As String In files.Where(Function(f) _audioExtensions.Contains(Path.GetExtension(f).ToLowerInvariant()))
                Dim remoteTrackKey As String = Path.GetFileName(ff)
                Dim soundName As String = Path.GetFileNameWithoutExtension(ff)
                ' Matching uses the file name with its extension, for example "song.mp3", against
                ' the item's identity name or its Name.
                Dim targetSound As SoundItem = _currentBank.Items.FirstOrDefault(Function(x) GetItemIdentityName(x) = remoteTrackKey OrElse
                        x.Name = remoteTrackKey)
                If targetSound IsNot Nothing Then
                    targetSound.Name = soundName
                    targetSound.FilePath = ff
                    targetSound.Duration = GetAudioDuration(ff)
                    targetSound.HasAudioFileError = False
                    ' An item already linked to a server track keeps its page and collection, and
                    ' only unlinked items take the currently selected ones.
                    If String.IsNullOrWhiteSpace(targetSound.RemoteKey) Then
                        targetSound.RemotePageName = SelectedOnlinePageName()
                        targetSound.RemoteCollectionName = SelectedOnlineCollectionName()
                    End If
                Else
                    targetSound = New SoundItem(soundName, ff, GetAudioDuration(ff), "")
                    targetSound.RemoteKey = remoteTrackKey
                    targetSound.RemotePageName = SelectedOnlinePageName()
                    targetSound.RemoteCollectionName = SelectedOnlineCollectionName()
                    AssignNextGrid(targetSound)
                    _currentBank.Items.Add(targetSound)
                End If

                ' The buttons are refreshed before the upload so a new or updated item is visible
                ' while it transfers.
                RefreshSoundButtons()
                Await _onlineApi.UploadTrackAsync(SelectedOnlinePageName(), SelectedOnlineCollectionName(), ff, soundName,
                    Sub(done, total)
                        If total > 0 Then
                            Label5.Text = $"正在上传音乐 {remoteTrackKey} {(done * 100 \ total)}%"
                        End If
                    End Sub)
                uploadedEntries.Add(New KeyValuePair(Of String, SoundItem)(remoteTrackKey, targetSound))
            Next

            ' The second pass finds each uploaded item again by reference, RemoteKey or Name, and
            ' links it to the remote key, which is the file name with its extension.
            For Each uploadedEntry In uploadedEntries
                Dim targetSound As SoundItem = _currentBank.Items.FirstOrDefault(Function(x) x Is uploadedEntry.Value OrElse x.RemoteKey = uploadedEntry.Key OrElse x.Name = uploadedEntry.Key)
                If targetSound IsNot Nothing Then
                    targetSound.RemoteKey = uploadedEntry.Key
                    targetSound.RemotePageName = uploadedEntry.Value.RemotePageName
                    targetSound.RemoteCollectionName = uploadedEntry.Value.RemoteCollectionName
                    targetSound.HasAudioFileError = False
                End If
            Next
            RefreshSoundButtons()
            Label5.Text = "音频已上传到服务器"
        Catch ex As Exception
            Label5.Text = "上传在线音乐失败：" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns False without loading when online mode is off or the user is not logged in, and True
    ''' after the load otherwise. An out-of-range index only leaves the collection name blank for
    ''' the status text and is still passed on to LoadOnlineTracksAsync.
    ''' </summary>
    Private Async Function HandleOnlineListSelectionAsync(localIdx As Integer) As Task(Of Boolean)
        If Not _onlineMode OrElse Not _onlineLoggedIn Then Return False

        Dim collectionName As String = ""
        If localIdx >= 0 AndAlso localIdx < _onlineCollections.Count Then
            collectionName = Convert.ToString(_onlineCollections(localIdx)("name"))
        End If

        If Not String.IsNullOrWhiteSpace(collectionName) Then
            Label5.Text = "正在加载合集按钮：" & collectionName
        Else
            Label5.Text = "正在加载在线合集"
        End If

        Await LoadOnlineTracksAsync(localIdx)

        Return True
    End Function

End Class
