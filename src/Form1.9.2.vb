' Handles the signed-in online side of the form: the owner-drawn page selector, logout, per-item
' settings saves, and a local disk cache of online sounds. Cached files live at cache root / user
' / page / collection / key, and every segment passes through CachePathSegment so that locating,
' renaming and deleting all build the same path. Downloads run one at a time on a background task:
' a new download cancels the previous one through a shared CancellationTokenSource, and data goes
' to a ".part" file that is resumed by its length and moved into place when it completes.
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports NAudio.Midi
Imports NAudio.Wave
Imports SoundpadEx
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Web.Script.Serialization
Imports System.Runtime.InteropServices


Partial Public Class Form1
    Inherits Form

    Private Sub ComboBox2_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' A negative index arrives when the control is drawn with no item, so there is nothing to
        ' paint.
        If e.Index < 0 Then Return

        ' The selected row is painted with ModeActiveBlue and other rows with the control's own
        ' background, so the drawn list matches the box colours.
        Dim backColor = If((e.State And DrawItemState.Selected) = DrawItemState.Selected,
                  ThemeColors.ModeActiveBlue, ComboBox2.BackColor)
        Using bgBrush As New SolidBrush(backColor)
            e.Graphics.FillRectangle(bgBrush, e.Bounds)
        End Using

        ' NoPrefix keeps an "&" in a page title visible instead of turning it into a mnemonic, and
        ' EndEllipsis cuts long titles with "...".
        TextRenderer.DrawText(e.Graphics,
                      ComboBox2.GetItemText(ComboBox2.Items(e.Index)),
                      ComboBox2.Font,
                      e.Bounds,
                      ComboBox2.ForeColor,
                      TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
    End Sub



    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs)

    End Sub


    Private ReadOnly Property MqttClientId As String
        Get
            ' Signed-in users get an id made from their name, limited to 16 characters, so
            ' "abcdefghijklmnopqrs" gives "galtatec_abcdefghijklmnop".
            If Not String.IsNullOrEmpty(_onlineUsername) Then
                Dim shortUser = _onlineUsername
                If shortUser.Length > 16 Then shortUser = shortUser.Substring(0, 16)
                Return "galtatec_" & shortUser
            End If
            ' The anonymous id is created once and kept in _mqttAnonymousId, so later reads return
            ' the same id rather than a new random one.
            If String.IsNullOrEmpty(_mqttAnonymousId) Then
                Dim rnd As New Random()
                _mqttAnonymousId = "galtatec" & rnd.Next(1000, MQTT_RECONNECT_INTERVAL).ToString("0000")
            End If
            Return _mqttAnonymousId
        End Get
    End Property

    Private Sub ResetMqttRetryCount()
        _mqttRetryCount = 0
    End Sub


    Private Sub PerformLogout()
        ' The request version is raised before any state is cleared, so requests issued before the
        ' logout carry an older version than the current one.
        _onlineRequestVersion += 1
        _onlineApi.Logout()
        DisconnectMqtt()
        _onlineLoggedIn = False
        _onlineMode = False
        _onlineUsername = ""
        _onlinePages.Clear()
        _onlineCollections.Clear()
        _onlineBank = Nothing
        ComboBox2.Items.Clear()
        ComboBox2.Visible = False
        TextBox1.Visible = True
        TextBox2.Visible = True
        Button12.Visible = True
        Button12.Text = "登录"
        Label5.Text = "已退出在线音乐"
        ' After the online state is cleared, the current local page is drawn again so the lists
        ' stop showing online content.
        SwitchPage(_currentPage)
    End Sub


    Private Sub PopulateComboBox2ForLoggedIn()
        ComboBox2.Items.Clear()
        ' Page titles are added in _onlinePages order, so combo index i matches _onlinePages(i).
        ' The logout entry comes last, at index _onlinePages.Count.
        For Each pg In _onlinePages
            ComboBox2.Items.Add(Convert.ToString(pg("title")))
        Next
        ComboBox2.Items.Add(COMBOBOX_LOGOUT_TEXT)
    End Sub

    Private Sub SetComboBox2SelectionSilent(index As Integer)
        ' The flag is set before SelectedIndex is assigned, so it is already raised when the
        ' change event fires.
        _suppressNextComboBox2Change = True
        If index >= 0 AndAlso index < ComboBox2.Items.Count Then
            ComboBox2.SelectedIndex = index
        End If
    End Sub

    Private Function SelectedOnlinePageName() As String
        Dim idx = ComboBox2.SelectedIndex
        ' With three pages, index 3 is the logout entry and falls outside _onlinePages, so it
        ' returns "" like no selection does.
        If idx < 0 OrElse idx >= _onlinePages.Count Then Return ""
        Return Convert.ToString(_onlinePages(idx)("title"))
    End Function

    Private Function SelectedOnlineCollectionName() As String
        ' Outside online mode, ListBox1 holds local entries, so its index must not be used against
        ' _onlineCollections.
        If Not _onlineMode OrElse ListBox1.SelectedIndex < 0 OrElse ListBox1.SelectedIndex >= _onlineCollections.Count Then
            Return ""
        End If
        Return Convert.ToString(_onlineCollections(ListBox1.SelectedIndex)("name"))
    End Function

    Private Sub SaveItemSettings(item As SoundItem)
        ' Items without a RemoteKey are local only, so the whole local bank is saved straight
        ' away.
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.RemoteKey) Then
            BankManager.SavePages(_pages)
            Return
        End If
        ' This debounces saves per item. Each call restarts a 350 ms timer, so edits at 0, 200 and
        ' 400 ms send one upload at about 750 ms, carrying the settings as they stand then.
        If _onlineSettingsSaveTimers.ContainsKey(item) Then
            _onlineSettingsSaveTimers(item).Stop()
        Else
            Dim saveTimer As New System.Windows.Forms.Timer() With {.Interval = 350}
            ' The tick stops and disposes its own timer and removes it from the map before
            ' uploading, so the next edit creates a fresh timer.
            AddHandler saveTimer.Tick, Sub(s, te)
                                           saveTimer.Stop()
                                           DirectCast(s, System.Windows.Forms.Timer).Dispose()
                                           _onlineSettingsSaveTimers.Remove(item)
                                           SaveOnlineItemSettingsAsync(item, OnlineItemSettingsPayload(item))
                                       End Sub
            _onlineSettingsSaveTimers(item) = saveTimer
        End If
        _onlineSettingsSaveTimers(item).Start()
    End Sub

    Private Shared Function OnlineValue(track As Dictionary(Of String, Object), key As String, defaultValue As Object) As Object
        ' A key that is present but holds Nothing also yields defaultValue.
        If track.ContainsKey(key) AndAlso track(key) IsNot Nothing Then Return track(key)
        Return defaultValue
    End Function

    Private Function CachePathSegment(value As String) As String
        ' Null becomes "", and the text is trimmed. Each invalid file-name character is replaced
        ' with "_", so " a:b " becomes "a_b". Text that ends up blank becomes "未命名", so no segment
        ' is ever empty.
        Dim text = (If(value, "")).Trim()
        For Each ch In IO.Path.GetInvalidFileNameChars()
            text = text.Replace(ch, "_"c)
        Next
        If String.IsNullOrWhiteSpace(text) Then text = "未命名"
        Return text
    End Function

    Private Sub RenameOnlineCacheFile(item As SoundItem, oldFile As String, newFile As String)
        Try
            ' Nothing happens unless the key actually changed and the item has both a page and a
            ' collection to build its folder from.
            If String.IsNullOrWhiteSpace(oldFile) OrElse oldFile = newFile Then Return
            If String.IsNullOrWhiteSpace(item.RemotePageName) OrElse String.IsNullOrWhiteSpace(item.RemoteCollectionName) Then Return
            Dim dir = IO.Path.Combine(_onlineCachePath, CachePathSegment(_onlineUsername), CachePathSegment(item.RemotePageName), CachePathSegment(item.RemoteCollectionName))
            Dim oldPath = IO.Path.Combine(dir, CachePathSegment(oldFile))
            Dim newPath = IO.Path.Combine(dir, CachePathSegment(newFile))
            ' The move happens only when the old file exists and the new name is free, so an
            ' existing cache file is never overwritten. Errors are ignored, and a failed rename
            ' just leaves the old file in place.
            If IO.File.Exists(oldPath) AndAlso Not IO.File.Exists(newPath) Then
                IO.File.Move(oldPath, newPath)
            End If
        Catch
        End Try
    End Sub

    Private Sub DeleteOnlineCacheFile(item As SoundItem)
        Try
            If item Is Nothing Then Return
            If String.IsNullOrWhiteSpace(item.RemoteKey) Then Return
            If String.IsNullOrWhiteSpace(item.RemotePageName) OrElse String.IsNullOrWhiteSpace(item.RemoteCollectionName) Then Return
            ' The folder is built the same way as in GetOnlineCacheFilePath, so this removes the
            ' file that the download wrote.
            Dim cacheFile = IO.Path.Combine(IO.Path.Combine(_onlineCachePath, CachePathSegment(_onlineUsername), CachePathSegment(item.RemotePageName), CachePathSegment(item.RemoteCollectionName)), CachePathSegment(item.RemoteKey))
            If File.Exists(cacheFile) Then File.Delete(cacheFile)
        Catch
        End Try
    End Sub

    Private Sub DeleteOnlineCollectionCacheDirectory(collectionName As String)
        Try
            If String.IsNullOrWhiteSpace(collectionName) Then Return
            ' The page comes from the current combo selection and not from an item, so this must
            ' be called while the collection's page is still selected.
            Dim pageName = SelectedOnlinePageName()
            If String.IsNullOrWhiteSpace(pageName) Then Return
            Dim dir = IO.Path.Combine(_onlineCachePath, CachePathSegment(_onlineUsername), CachePathSegment(pageName), CachePathSegment(collectionName))
            If Not IO.Directory.Exists(dir) Then Return
            IO.Directory.Delete(dir, True)
        Catch
        End Try
    End Sub


    Private Function GetOnlineCacheFilePath(item As SoundItem) As String
        If item Is Nothing Then Return ""
        ' A blank RemoteKey falls back to the display name, so an item always maps to some file
        ' name.
        Dim remoteKey = CachePathSegment(If(String.IsNullOrWhiteSpace(item.RemoteKey), item.DisplayName(), item.RemoteKey))
        Return IO.Path.Combine(_onlineCachePath, CachePathSegment(_onlineUsername), CachePathSegment(item.RemotePageName), CachePathSegment(item.RemoteCollectionName), remoteKey)
    End Function

    Private Sub CancelActiveCacheDownload()
        ' Interlocked.Exchange takes the source and clears the field in one step, so when two
        ' callers race, only one of them cancels and disposes it.
        Dim cts = Interlocked.Exchange(_activeCacheDownloadCts, Nothing)
        Interlocked.Exchange(_activeCacheDownloadPath, "")
        If cts IsNot Nothing Then
            Try : cts.Cancel() : Catch : End Try
        End If
    End Sub

    Private Sub DeleteCacheFileWithRetry(filePath As String)
        If String.IsNullOrEmpty(filePath) Then Return
        ' Up to ten attempts with 50 ms pauses, about half a second in all, to outlast a short
        ' lock such as a player still holding the file. If every attempt fails, the method gives
        ' up silently.
        For attempt As Integer = 0 To 9
            Try
                If File.Exists(filePath) Then File.Delete(filePath)
                Return
            Catch
                Thread.Sleep(50)
            End Try
        Next
    End Sub

    Private Function SafeGetFileLength(filePath As String) As Long
        Try
            If File.Exists(filePath) Then Return New FileInfo(filePath).Length
        Catch
        End Try
        Return 0
    End Function

    Private Function ResumePercentLabel(resumeFrom As Long) As String
        If resumeFrom <= 0 Then Return "0%"
        ' Shows whole kilobytes already on disk, so 5000 bytes gives "4KB 续传".
        Return CStr(resumeFrom \ 1024) & "KB 续传"
    End Function

    Private Sub BeginOnlineCacheDownload(item As SoundItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.RemoteUrl) Then Return
        Dim cacheFile = GetOnlineCacheFilePath(item)
        If String.IsNullOrEmpty(cacheFile) Then Return
        ' A file that is already cached starts no download. Otherwise any running download is
        ' cancelled first, so only one download writes at a time.
        If Not IsOnlineCacheFileExists(item) Then
            CancelActiveCacheDownload()
            Dim cts As New CancellationTokenSource()
            _activeCacheDownloadCts = cts
            _activeCacheDownloadPath = cacheFile
            ' The length of the leftover ".part" file becomes the resume offset that is passed to
            ' DownloadFileAsync.
            Dim resumeFrom As Long = SafeGetFileLength(cacheFile & ".part")
            SafeSetLabel5("正在缓存：" & item.DisplayName() & " " & ResumePercentLabel(resumeFrom))
            Dim ct = cts.Token
            ' The local copy lets the Finally block tell whether the shared field still holds this
            ' download's source.
            Dim downloadCts = cts
            Task.Run(
                Async Function()
                    Dim finished = False
                    Dim temp As String = Nothing
                    Try
                        Dim dir = IO.Path.GetDirectoryName(cacheFile)
                        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                            Directory.CreateDirectory(dir)
                        End If
                        temp = cacheFile & ".part"

                        Dim lastPct As Integer = -1
                        Dim progress = New Progress(Of (Long, Long))(
                            Sub(info)
                                Dim sent = Math.Min(info.Item1, Long.MaxValue - resumeFrom)
                                ' Both counts are shifted by resumeFrom. With 1000 bytes resumed,
                                ' 500 received and 2000 reported, the total is 3000 and the shown
                                ' progress is 1500/3000 = 50%.
                                Dim total = If(info.Item2 > 0, info.Item2 + resumeFrom, 0L)
                                ' 限制百分比变化阈值
                                Dim pct As Integer = If(total > 0, CInt(Math.Min(100L, (sent + resumeFrom) * 100L \ total)), 0)
                                ' The label is updated only when the whole-number percentage
                                ' changes.
                                If pct = lastPct Then Return
                                lastPct = pct
                                SafeSetLabel5(BuildCacheProgressText(item.DisplayName(), sent + resumeFrom, total))
                            End Sub)

                        Await _onlineApi.DownloadFileAsync(item.RemoteUrl, temp, progress, ct, resumeFrom)

                        ' A cancelled download throws away its partial file, so the next attempt
                        ' starts from zero.
                        If ct.IsCancellationRequested Then
                            DeleteCacheFileWithRetry(temp)
                            Return
                        End If

                        If IO.File.Exists(cacheFile) Then
                            DeleteCacheFileWithRetry(cacheFile)
                        End If

                        ' The move is retried ten times. If it still fails, the file is copied
                        ' with overwrite and the temp file is removed.
                        Dim moved = False
                        For attempt As Integer = 0 To 9
                            Try
                                File.Move(temp, cacheFile)
                                moved = True
                                Exit For
                            Catch
                                Thread.Sleep(50)
                            End Try
                        Next

                        If Not moved Then
                            File.Copy(temp, cacheFile, True)
                            DeleteCacheFileWithRetry(temp)
                        End If

                        SafeSetLabel5("缓存完成：" & item.DisplayName())
                        If Me.IsHandleCreated Then
                            Me.BeginInvoke(New Action(Sub() If Not Me.IsDisposed Then ListBox2.Invalidate()))
                        End If
                        finished = True
                    Catch
                        If ct.IsCancellationRequested Then
                            DeleteCacheFileWithRetry(temp)
                        End If
                    Finally
                        ' The shared field is cleared only if it still holds this download's
                        ' source, so a newer download started meanwhile keeps its token. The path
                        ' is cleared only after a successful finish.
                        Dim resetRequired = Interlocked.CompareExchange(_activeCacheDownloadCts, Nothing, downloadCts) Is downloadCts
                        If finished AndAlso resetRequired Then
                            Interlocked.Exchange(_activeCacheDownloadPath, "")
                        End If
                        Try : downloadCts.Dispose() : Catch : End Try
                    End Try
                End Function)
        End If
    End Sub



    Private Function BuildCacheProgressText(displayName As String, sent As Long, total As Long) As String
        ' The percentage is 0 when the total is unknown and is capped at 100, so a sent count
        ' above the total never shows more than 100%.
        Dim percent As Integer = If(total > 0, CInt(Math.Min(100L, sent * 100L \ total)), 0)

        Return "正在缓存：" & displayName & " " & percent & "%"

    End Function


End Class
