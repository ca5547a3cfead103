' Wraps a PHP endpoint (api.php) that manages pages, collections, tracks and lyrics. Every call
' goes through one shared HttpClient and selects the server operation with the "action" query
' value. LoginAsync must succeed before other calls can authenticate, because it stores the token
' that every later request sends as a Bearer header. List reads go through GetDataAsync, which
' unwraps a "data" array. Writes go through SendJsonAsync or SendMultipartAsync, which return the
' parsed JSON object or throw with the server's "error" text. Downloads stream the response to
' disk and can resume from an existing partial file with a Range header.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading

Public Class OnlineMusicApi
    Private ReadOnly _baseUrl As String
    Private ReadOnly _json As New Web.Script.Serialization.JavaScriptSerializer()
    ''' <summary>
    ''' Shared by every instance, so the timeout and connection pool are common to all of them.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient()

    Public Sub New(baseUrl As String)
        ' Trimming the trailing slash lets later concatenation with "/api.php" produce a single
        ' slash, so a base of "host/app/" becomes "host/app".
        _baseUrl = baseUrl.TrimEnd("/"c)
        ' HttpClient rejects a Timeout change once it has started sending requests. Comparing
        ' first means later instances see the value already at ten minutes and never assign it
        ' again.
        If Client.Timeout <> TimeSpan.FromMinutes(10) Then Client.Timeout = TimeSpan.FromMinutes(10)
    End Sub

    ''' <summary>
    ''' Stays empty until LoginAsync stores a token. Requests made before that still attach a Bearer
    ''' header built from this empty value.
    ''' </summary>
    Private _token As String = ""
    Public ReadOnly Property IsLoggedIn As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(_token)
        End Get
    End Property

    ''' <summary>
    ''' Only clears the local token; no request is sent to the server.
    ''' </summary>
    Public Sub Logout()
        _token = ""
    End Sub

    ''' <summary>
    ''' Returns Nothing for blank text, text that fails to parse, or JSON that is not an object.
    ''' SendJsonAsync relies on Nothing here to tell an unreadable body from a parsed one.
    ''' </summary>
    Private Function TryParseJsonDict(text As String) As Dictionary(Of String, Object)
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Try
            Return _json.Deserialize(Of Dictionary(Of String, Object))(text)
        Catch
            Return Nothing
        End Try
    End Function

    Public Async Function GetPagesAsync() As Task(Of List(Of Dictionary(Of String, Object)))
        ' The query text becomes the action value directly, giving "api.php?action=pages".
        Dim page = Await GetDataAsync("pages")
        Return page
    End Function

    Public Async Function GetCollectionsAsync(page As String) As Task(Of List(Of Dictionary(Of String, Object)))
        ' Extra parameters ride after the action name, so the page value is escaped; a page named
        ' "My Page" is sent as "My%20Page".
        Dim collection = Await GetDataAsync("collections&page=" & Uri.EscapeDataString(page))
        Return collection
    End Function

    Public Async Function GetTracksAsync(page As String, collection As String) As Task(Of List(Of Dictionary(Of String, Object)))
        Dim tracks = Await GetDataAsync("tracks&page=" & Uri.EscapeDataString(page) & "&collection=" & Uri.EscapeDataString(collection))
        Return tracks
    End Function

    ''' <summary>
    ''' Uses the URL exactly as given rather than joining it to the base URL. It still attaches the
    ''' token, and it throws with the numeric status code on any non-success response.
    ''' </summary>
    Public Async Function GetTextAsync(url As String) As Task(Of String)
        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _token)
            Using response = Await Client.SendAsync(request)
                Dim text = Await response.Content.ReadAsStringAsync()
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("在线唱词加载失败：" & CInt(response.StatusCode))
                End If
                Return text
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the server's JSON object unchanged; the caller reads whatever fields the server puts
    ''' in it.
    ''' </summary>
    Public Async Function AddCollectionAsync(page As String, name As String) As Task(Of Dictionary(Of String, Object))
        Dim dict = Await SendJsonAsync("add_collection", New Dictionary(Of String, Object) From {
            {"page", page},
            {"name", name}
        })
        Return dict
    End Function

    Public Async Function RenameCollectionAsync(page As String, collection As String, name As String) As Task
        Await SendJsonAsync("rename_collection", New Dictionary(Of String, Object) From {
            {"page", page},
            {"collection", collection},
            {"name", name}
        })
    End Function

    Public Async Function DeleteCollectionAsync(page As String, collection As String) As Task
        Await SendJsonAsync("delete_collection", New Dictionary(Of String, Object) From {
            {"page", page},
            {"collection", collection}
        })
    End Function

    ''' <summary>
    ''' Sends only the file's own name, so "C:\music\a.mp3" is stored under "a.mp3".
    ''' </summary>
    Public Async Function UploadTrackAsync(page As String, collection As String, filePath As String, title As String,
                                           progress As Action(Of Long, Long)) As Task(Of Dictionary(Of String, Object))
        Dim result = Await UploadTrackInternalAsync(page, collection, filePath, Path.GetFileName(filePath), title, progress)
        Return result
    End Function

    ''' <summary>
    ''' Sends the caller's relative path instead of the bare file name, letting the server keep a
    ''' subfolder structure.
    ''' </summary>
    Public Async Function UploadTrackWithRelativePathAsync(page As String, collection As String, filePath As String, relativePath As String, title As String,
                                                            progress As Action(Of Long, Long)) As Task(Of Dictionary(Of String, Object))
        Dim result = Await UploadTrackInternalAsync(page, collection, filePath, relativePath, title, progress)
        Return result
    End Function

    ''' <summary>
    ''' The file stream and the multipart body stay open until SendMultipartAsync finishes, because
    ''' the Return sits inside every Using block.
    ''' </summary>
    Private Async Function UploadTrackInternalAsync(page As String, collection As String, filePath As String, relativeName As String, title As String,
                                                     progress As Action(Of Long, Long)) As Task(Of Dictionary(Of String, Object))
        Using content As New MultipartFormDataContent()
            content.Add(New StringContent(page), "page")
            content.Add(New StringContent(collection), "collection")
            content.Add(New StringContent(title), "title")
            ' API 会从 file_name_base64 解码得到保存时的相对文件名。
            content.Add(New StringContent(Convert.ToBase64String(Encoding.UTF8.GetBytes(relativeName)), Encoding.ASCII), "file_name_base64")
            Using fs = File.OpenRead(filePath)
                Using fileContent As New StreamContent(fs)
                    fileContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream")
                    ' 仅使用扩展名作为保存名，避免把完整路径写入文件名。
                    Dim ext = Path.GetExtension(filePath).ToLowerInvariant()
                    ' A file with no extension is sent as "upload.bin", while "Song.MP3" becomes
                    ' "upload.mp3".
                    If String.IsNullOrEmpty(ext) Then ext = ".bin"
                    content.Add(fileContent, "audio", "upload" & ext)
                    ' The progress callback is handed through as given, including when it is
                    ' Nothing.
                    Dim dict = Await SendMultipartAsync("upload_track", New ProgressMultipartContent(content, progress))
                    Return dict
                End Using
            End Using
        End Using
    End Function

    Public Async Function DeleteTrackAsync(page As String, collection As String, fileName As String) As Task
        Await SendJsonAsync("delete_track", New Dictionary(Of String, Object) From {
            {"page", page},
            {"collection", collection},
            {"file", fileName}
        })
    End Function

    Public Async Function RenameTrackAsync(page As String, collection As String, oldFile As String, newFile As String) As Task(Of Dictionary(Of String, Object))
        Dim dict = Await SendJsonAsync("rename_track", New Dictionary(Of String, Object) From {
            {"page", page},
            {"collection", collection},
            {"old", oldFile},
            {"new", newFile}
        })
        Return dict
    End Function

    ''' <summary>
    ''' Both checks run before anything touches the network, so bad arguments fail fast.
    ''' </summary>
    Public Async Function UploadLyricsAsync(page As String, collection As String, audioFile As String, lyricsFilePath As String,
                                            Optional overwrite As Boolean = False, Optional progress As Action(Of Long, Long) = Nothing) As Task(Of Dictionary(Of String, Object))
        If String.IsNullOrEmpty(audioFile) Then
            Throw New ArgumentException("audioFile is required", "audioFile")
        End If
        ' An empty path raises FileNotFoundException too, not ArgumentException.
        If String.IsNullOrEmpty(lyricsFilePath) OrElse Not File.Exists(lyricsFilePath) Then
            Throw New FileNotFoundException("唱词文件不存在", lyricsFilePath)
        End If

        Using content As New MultipartFormDataContent()
            content.Add(New StringContent(page), "page")
            content.Add(New StringContent(collection), "collection")
            ' 文件路径保持相对路径格式并统一使用 "/"
            content.Add(New StringContent(audioFile.Replace("\", "/")), "audio_file")
            ' The flag travels as the text "1" or "0" because multipart fields are strings.
            content.Add(New StringContent(If(overwrite, "1", "0")), "overwrite")
            ' 仅发送原始文件名（保留扩展名），不转为其他扩展或另一种格式
            Dim fileName = Path.GetFileName(lyricsFilePath)
            content.Add(New StringContent(fileName, Encoding.UTF8), "lyrics_file_name")
            Using fs = File.OpenRead(lyricsFilePath)
                Using fileContent As New StreamContent(fs)
                    fileContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream")
                    ' multipart part name should be "lyrics" and provide a filename to help server detect
                    content.Add(fileContent, "lyrics", "lyrics-upload" & Path.GetExtension(lyricsFilePath).ToLowerInvariant())
                    Dim requestContent As HttpContent
                    ' Wraps the content for progress only when a callback was supplied; otherwise
                    ' the plain multipart body is sent.
                    If progress IsNot Nothing Then
                        requestContent = New ProgressMultipartContent(content, progress)
                    Else
                        requestContent = content
                    End If
                    Dim dict = Await SendMultipartAsync("upload_lyrics", requestContent)
                    Return dict
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Normalizes slashes the same way as UploadLyricsAsync, so both requests name the audio file
    ''' identically.
    ''' </summary>
    Public Async Function DeleteLyricsAsync(page As String, collection As String, audioFile As String) As Task(Of Dictionary(Of String, Object))
        Dim dict = Await SendJsonAsync("delete_lyrics", New Dictionary(Of String, Object) From {
            {"page", page},
            {"collection", collection},
            {"audio_file", audioFile.Replace("\", "/")}
        })
        Return dict
    End Function

    ''' <summary>
    ''' The list is serialized as a JSON array; its order is the new collection order.
    ''' </summary>
    Public Async Function ReorderCollectionsAsync(page As String, names As List(Of String)) As Task
        Await SendJsonAsync("reorder_collections", New Dictionary(Of String, Object) From {
            {"page", page},
            {"names", names}
        })
    End Function

    ''' <summary>
    ''' Each dictionary in the list becomes one JSON object inside the "items" array.
    ''' </summary>
    Public Async Function ReorderTracksAsync(page As String, collection As String, items As List(Of Dictionary(Of String, Object))) As Task
        Await SendJsonAsync("reorder_tracks", New Dictionary(Of String, Object) From {
            {"page", page},
            {"collection", collection},
            {"items", items}
        })
    End Function

    ''' <summary>
    ''' Maps the SoundItem's properties onto snake_case keys, identifying the track by its
    ''' RemoteKey.
    ''' </summary>
    Public Async Function SaveTrackSettingsAsync(item As SoundItem) As Task
        Await SendJsonAsync("save_track_settings", New Dictionary(Of String, Object) From {
            {"page", item.RemotePageName},
            {"collection", item.RemoteCollectionName},
            {"file", item.RemoteKey},
            {"hotkey", item.Hotkey},
            {"has_played", item.HasPlayed},
            {"start_frac", item.StartFrac},
            {"end_frac", item.EndFrac},
            {"single_loop", item.SingleLoop},
            {"pitch_semitones", item.PitchSemitones},
            {"speed_ratio", item.SpeedRatio},
            {"midi_channel", item.MidiChannel},
            {"midi_note", item.MidiNote},
            {"midi_velocity", item.MidiVelocity},
            {"midi_receive_enabled", item.MidiReceiveEnabled},
            {"midi_send_enabled", item.MidiSendEnabled},
            {"mtc_enabled", item.MtcEnabled}
        })
    End Function

    ''' <summary>
    ''' Failures are checked in a fixed order. A parsed "error" key wins even on a 2xx status, then
    ''' a non-success status, then an unparseable body. For example, a 403 with {"error":"x"} throws
    ''' "x", a 500 with an HTML page throws the status and body, and a 200 with an empty body throws
    ''' invalid data.
    ''' </summary>
    Private Async Function SendJsonAsync(action As String, values As Dictionary(Of String, Object)) As Task(Of Dictionary(Of String, Object))
        Dim json = _json.Serialize(values)
        Using request As New HttpRequestMessage(HttpMethod.Post, _baseUrl & "/api.php?action=" & action)
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _token)
            request.Content = New StringContent(json, Encoding.UTF8, "application/json")
            Using response = Await Client.SendAsync(request)
                Dim text = Await response.Content.ReadAsStringAsync()
                Dim parsed = TryParseJsonDict(text)
                If parsed IsNot Nothing AndAlso parsed.ContainsKey("error") Then
                    Throw New InvalidOperationException(Convert.ToString(parsed("error")))
                End If
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("服务器操作失败：" & CInt(response.StatusCode) & " " & text)
                End If
                If parsed Is Nothing Then
                    Throw New InvalidOperationException("服务器返回了无效数据：" & text)
                End If
                Return parsed
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shares SendJsonAsync's error ordering but takes a ready-built body. Disposing the request
    ''' also disposes that body, so it cannot be reused after this call.
    ''' </summary>
    Private Async Function SendMultipartAsync(action As String, content As HttpContent) As Task(Of Dictionary(Of String, Object))
        Using request As New HttpRequestMessage(HttpMethod.Post, _baseUrl & "/api.php?action=" & action)
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _token)
            request.Content = content
            Using response = Await Client.SendAsync(request)
                Dim text = Await response.Content.ReadAsStringAsync()
                Dim parsed As Dictionary(Of String, Object) = Nothing
                ' Parse failures are swallowed here so that the status check below can report them
                ' instead.
                If Not String.IsNullOrEmpty(text) Then
                    Try
                        parsed = _json.Deserialize(Of Dictionary(Of String, Object))(text)
                    Catch
                    End Try
                End If
                If parsed IsNot Nothing AndAlso parsed.ContainsKey("error") Then
                    Throw New InvalidOperationException(Convert.ToString(parsed("error")))
                End If
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("服务器操作失败：" & CInt(response.StatusCode) & " " & text)
                End If
                If parsed Is Nothing Then
                    Throw New InvalidOperationException("服务器返回了无效数据：" & text)
                End If
                Return parsed
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The query must begin with the action name and may carry extra escaped parameters after it.
    ''' </summary>
    Private Async Function GetDataAsync(query As String) As Task(Of List(Of Dictionary(Of String, Object)))
        Using request As New HttpRequestMessage(HttpMethod.Get, _baseUrl & "/api.php?action=" & query)
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _token)
            Using response = Await Client.SendAsync(request)
                Dim text = Await response.Content.ReadAsStringAsync()
                ' Unlike the send methods, the status is checked before parsing, so an error body
                ' on a failed status is reported verbatim rather than as its "error" text.
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("服务器请求失败：" & CInt(response.StatusCode) & " " & text)
                End If
                Dim dict As Dictionary(Of String, Object)
                Try
                    dict = _json.Deserialize(Of Dictionary(Of String, Object))(text)
                Catch ex As Exception
                    Throw New InvalidOperationException("服务器返回了无效数据：" & text, ex)
                End Try
                ' A "data" value that is not a sequence yields an empty list instead of an error.
                Dim items = TryCast(dict("data"), IEnumerable)
                Dim list = New List(Of Dictionary(Of String, Object))()
                If items Is Nothing Then Return list
                For Each item In items
                    ' Entries that are not JSON objects are skipped, and each kept object is
                    ' copied into a fresh dictionary.
                    Dim d = TryCast(item, IDictionary(Of String, Object))
                    If d IsNot Nothing Then list.Add(New Dictionary(Of String, Object)(d))
                Next
                Return list
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Full download with no progress reporting and no way to cancel.
    ''' </summary>
    Public Async Function DownloadAsync(url As String, targetPath As String) As Task
        Await DownloadAsync(url, targetPath, Nothing, CancellationToken.None)
    End Function

    Public Async Function DownloadAsync(url As String, targetPath As String, progress As Action(Of Long, Long), token As CancellationToken) As Task
        Await DownloadInternalAsync(url, targetPath, 0, progress, token)
    End Function

    Public Async Function DownloadWithResumeAsync(url As String, targetPath As String, resumeFrom As Long, progress As Action(Of Long, Long), token As CancellationToken) As Task
        ' A negative resume offset is clamped to zero, which makes it a fresh download.
        Await DownloadInternalAsync(url, targetPath, Math.Max(0L, resumeFrom), progress, token)
    End Function

    Private Async Function DownloadInternalAsync(url As String, targetPath As String, resumeFrom As Long, progress As Action(Of Long, Long), token As CancellationToken) As Task
        ' Creates the target folder first, so the FileStream below can open its path.
        Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _token)
            If resumeFrom > 0 Then
                ' Asks for bytes from the offset to the end, for example "bytes=1000-".
                request.Headers.Range = New RangeHeaderValue(resumeFrom, Nothing)
            End If
            ' ResponseHeadersRead lets the body be streamed to disk as it arrives instead of being
            ' buffered in memory first.
            Using response = Await Client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, token)
                ' A 200 reply to a range request means the server sent the whole file. The partial
                ' file is deleted and the offset reset so the body is written from the start. A
                ' failed delete is ignored because FileMode.Create truncates the file anyway.
                If resumeFrom > 0 AndAlso response.StatusCode = HttpStatusCode.OK Then
                    Try
                        If File.Exists(targetPath) Then File.Delete(targetPath)
                    Catch
                    End Try
                    resumeFrom = 0
                ElseIf resumeFrom > 0 AndAlso response.StatusCode <> HttpStatusCode.PartialContent Then
                    response.EnsureSuccessStatusCode()
                ElseIf resumeFrom <= 0 Then
                    response.EnsureSuccessStatusCode()
                End If
                ' For a 206 reply, Content-Length counts only the remaining bytes. A resume at
                ' 1,000,000 with Content-Length 500,000 therefore reports a total of 1,500,000. A
                ' missing length counts as 0, so the total is then just the offset.
                Dim rawLen = response.Content.Headers.ContentLength
                Dim dataLen = If(rawLen.HasValue, rawLen.Value, 0L)
                Dim totalBytes = If(resumeFrom > 0, resumeFrom + dataLen, dataLen)
                Using responseStream = Await response.Content.ReadAsStreamAsync()
                    ' Resuming opens the existing file and seeks to the offset, overwriting from
                    ' there; FileMode.Open throws if the partial file is gone.
                    Dim mode = If(resumeFrom > 0, FileMode.Open, FileMode.Create)
                    Using fs As New FileStream(targetPath, mode, FileAccess.Write, FileShare.None)
                        If resumeFrom > 0 Then
                            fs.Seek(resumeFrom, SeekOrigin.Begin)
                        End If
                        Dim buffer(8191) As Byte
                        Dim totalRead As Long = resumeFrom
                        ' Starting one below the offset makes the final check after the loop
                        ' differ even when no bytes arrive, so the caller always receives at least
                        ' one report.
                        Dim lastReported As Long = resumeFrom - 1
                        ' A cancellation seen here ends the loop quietly, and the data so far is
                        ' flushed. A cancellation during ReadAsync throws instead.
                        While Not token.IsCancellationRequested
                            Dim bytes = Await responseStream.ReadAsync(buffer, 0, buffer.Length, token)
                            If bytes <= 0 Then Exit While
                            Await fs.WriteAsync(buffer, 0, bytes)
                            totalRead += bytes
                            If progress IsNot Nothing Then
                                ' Reports are throttled to one per 64 KiB; with 8192-byte reads
                                ' that is one report every eight reads.
                                If totalRead - lastReported >= 65536 OrElse bytes <= 0 Then
                                    lastReported = totalRead
                                    ' Exceptions from the callback are swallowed so that a faulty
                                    ' progress handler cannot abort the download.
                                    Try
                                        progress(totalRead, totalBytes)
                                    Catch
                                    End Try
                                End If
                            End If
                        End While
                        ' Sends one last report when the final bytes arrived after the most recent
                        ' throttled one.
                        If progress IsNot Nothing AndAlso totalRead <> lastReported Then
                            Try
                                progress(totalRead, totalBytes)
                            Catch
                            End Try
                        End If
                        Await fs.FlushAsync()
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The login request sends no Authorization header. A failed login returns False and leaves any
    ''' earlier token in place.
    ''' </summary>
    Public Async Function LoginAsync(username As String, password As String) As Task(Of Boolean)
        Dim json = _json.Serialize(New Dictionary(Of String, Object) From {
            {"username", username},
            {"password", password}
        })
        Using content As New StringContent(json, Encoding.UTF8, "application/json")
            Using response = Await Client.PostAsync(_baseUrl & "/api.php?action=login", content)
                Dim text = Await response.Content.ReadAsStringAsync()
                If Not response.IsSuccessStatusCode Then
                    Return False
                End If
                ' A success status with a body that is not valid JSON lets the deserializer's
                ' exception escape instead of returning False.
                Dim dict = _json.Deserialize(Of Dictionary(Of String, Object))(text)
                If Not dict.ContainsKey("token") Then
                    Return False
                End If
                ' Every later request authenticates with this token until Logout clears it or
                ' another login replaces it.
                _token = CStr(dict("token"))
                Return True
            End Using
        End Using
    End Function
End Class
