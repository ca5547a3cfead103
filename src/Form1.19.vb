' Each handler in this set runs an online-mode version of a collection or track action and returns
' whether it handled it. When _onlineMode is off, each returns False so the caller can run its
' local path. When online, it calls _onlineApi, refreshes the collection list where the server
' changed it, and reports the outcome in Label5. Exceptions are caught and shown in Label5 rather
' than rethrown, and True is still returned.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False only when offline or no page is selected. Cancelling, an empty name, a
    ''' duplicate name and API failures all return True, so the caller treats the request as
    ''' consumed.
    ''' </summary>
    Private Async Function HandleOnlineAddBankAsync() As Task(Of Boolean)
        If _onlineMode Then
            Dim pageName As String = SelectedOnlinePageName()
            If String.IsNullOrWhiteSpace(pageName) Then
                Return False
            End If

            Dim bankCount As Integer = 0
            If _onlineCollections IsNot Nothing Then bankCount = _onlineCollections.Count
            ' With three loaded collections, the suggested name ends in 4.
            Dim defaultName As String = "在线合集" & (bankCount + 1)
            Dim name As String = PromptForInput("添加在线合集", "请输入合集名称：", defaultName)
            ' A Nothing result from the prompt ends the handler quietly, without changing Label5.
            If name Is Nothing Then Return True
            name = name.Trim()
            If String.IsNullOrWhiteSpace(name) Then
                Label5.Text = "合集名不能为空"
                Return True
            End If

            If _onlineCollections IsNot Nothing Then
                For Each collection In _onlineCollections
                    ' Stored names are trimmed and compared ignoring case, so an existing " Mix "
                    ' blocks a new "mix" before any server call.
                    If String.Equals(Convert.ToString(collection("name")).Trim(), name, StringComparison.OrdinalIgnoreCase) Then
                        Label5.Text = "合集已存在，无法创建：" & name
                        Return True
                    End If
                Next
            End If

            Try
                Await _onlineApi.AddCollectionAsync(pageName, name)
                ' The reload comes before the switch, so the new collection is already in
                ' _onlineCollections when it is selected.
                Await ReloadOnlineCollectionsAsync()
                SwitchOnlineCollection(name)
                Label5.Text = "在线合集已创建：" & name
            Catch ex As InvalidOperationException
                Label5.Text = "创建在线合集失败：" & ex.Message
            Catch ex As Exception
                Label5.Text = "创建在线合集失败：" & ex.Message
            End Try
            Return True
        End If
        Return False
    End Function

    Private Async Function HandleOnlineRenameBankAsync(ByVal bank As SoundBank, ByVal newName As String) As Task(Of Boolean)
        If _onlineMode Then
            Try
                ' The server is addressed by the bank's current name. The reload then picks up the
                ' renamed collection.
                Await _onlineApi.RenameCollectionAsync(SelectedOnlinePageName(), bank.Name, newName)
                Await ReloadOnlineCollectionsAsync()
            Catch ex As Exception
                Label5.Text = "重命名在线合集失败：" & ex.Message
            End Try
            Return True
        End If
        Return False
    End Function

    Private Async Function HandleOnlineDeleteBankAsync(ByVal bank As SoundBank) As Task(Of Boolean)
        If _onlineMode Then
            Try
                Await _onlineApi.DeleteCollectionAsync(SelectedOnlinePageName(), bank.Name)
                ' The local cache folder is removed only after the server delete succeeds. If the
                ' API call throws, the cached files remain.
                DeleteOnlineCollectionCacheDirectory(bank.Name)
                Await ReloadOnlineCollectionsAsync()
                Label5.Text = "在线合集及其音乐已删除"
            Catch ex As Exception
                Label5.Text = "删除在线合集失败：" & ex.Message
            End Try
            Return True
        End If
        Return False
    End Function

    Private Async Function HandleOnlineBankUpAsync() As Task(Of Boolean)
        If _onlineMode Then
            ' An offset of -1 moves the selected collection up. The Down handler passes 1.
            Await MoveOnlineCollectionAsync(-1)
            Return True
        End If
        Return False
    End Function

    Private Async Function HandleOnlineBankDownAsync() As Task(Of Boolean)
        If _onlineMode Then
            Await MoveOnlineCollectionAsync(1)
            Return True
        End If
        Return False
    End Function

    Private Async Function HandleOnlineSoundRenameAsync(ByVal item As SoundItem, ByVal btn As Button, ByVal existingRemoteKeys As HashSet(Of String), ByVal newName As String, ByVal oldName As String) As Task(Of Boolean)
        If _onlineMode Then
            Dim oldRemoteKey As String = item.RemoteKey
            ' With no remote key there is nothing to rename on the server, so this returns False
            ' and the caller falls back to its own handling.
            If String.IsNullOrWhiteSpace(oldRemoteKey) Then Return False
            Dim ext As String = Path.GetExtension(oldRemoteKey)
            ' The old key's extension is kept, so "song.mp3" renamed to "intro" becomes
            ' "intro.mp3". The duplicate check uses that full key.
            Dim newRemoteKey As String = newName & ext
            If existingRemoteKeys.Contains(newRemoteKey) Then
                Label5.Text = "服务器已有同名文件"
                Return True
            End If
            Try
                Dim result As Dictionary(Of String, Object) = Await _onlineApi.RenameTrackAsync(SelectedOnlinePageName(), SelectedOnlineCollectionName(), oldRemoteKey, newRemoteKey)
                RenameOnlineCacheFile(item, oldRemoteKey, newRemoteKey)
                ' A key returned by the server takes precedence over the locally built one.
                item.RemoteKey = If(result IsNot Nothing AndAlso result.ContainsKey("key"), Convert.ToString(result("key")), newRemoteKey)
                If result IsNot Nothing AndAlso result.ContainsKey("audio_url") Then
                    item.RemoteUrl = Convert.ToString(result("audio_url"))
                ElseIf Not String.IsNullOrWhiteSpace(item.RemoteUrl) Then
                    ' Without a server URL, everything after the last slash is replaced with the
                    ' escaped new file name. For example, ".../a/song.mp3" becomes
                    ' ".../a/new%20tune.mp3" for the key "new tune.mp3".
                    Dim lastSlash As Integer = item.RemoteUrl.LastIndexOf("/"c)
                    If lastSlash >= 0 Then
                        item.RemoteUrl = item.RemoteUrl.Substring(0, lastSlash + 1) & Uri.EscapeDataString(Path.GetFileName(item.RemoteKey))
                    End If
                End If
                ' The display name and the button repaint change only after the server rename
                ' succeeds.
                item.Name = newName
                If btn IsNot Nothing Then btn.Invalidate()
                Label5.Text = "已重命名：" & newName
            Catch ex As Exception
                Label5.Text = "重命名在线音乐失败：" & ex.Message
            End Try
            Return True
        End If
        Return False
    End Function

    Private Async Function HandleOnlineSoundDeleteAsync(ByVal items As List(Of SoundItem)) As Task(Of Boolean)
        If _onlineMode Then
            ' Deletion, including its own status reporting, is left to DeleteOnlineTracksAsync.
            Await DeleteOnlineTracksAsync(items)
            Return True
        End If
        Return False
    End Function

    Private Async Function HandleOnlineAudioFileDropAsync(ByVal files As String()) As Task(Of Boolean)
        If _onlineMode Then
            ' Dropped file paths are passed unchanged to the upload routine.
            Await UploadOnlineDroppedFilesAsync(files)
            Return True
        End If
        Return False
    End Function

End Class
