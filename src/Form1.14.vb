' Gathers audio details for a sound item and shows them in Panel3, and handles the sort-mode
' toggle, rename and lyrics menu actions. ShowTrackInfoAsync checks the play-request number
' against _playRequestGen before and after awaiting BuildTrackInfoAsync. That method probes a
' local file with AudioFileReader, or a remote URL with MediaFoundationReader on a worker thread,
' then derives a bitrate. The menu handlers take the target item from cmsSound.Tag, change its
' state, invalidate its button, and persist the change through BankManager.SavePages or the online
' helpers.
Imports NAudio.Wave

Partial Public Class Form1
    Inherits Form

#Region "歌曲信息显示"

    ' 异步在面板中显示文件信息
    ' expectedGen：ShowTrackInfoAsync 开始执行时的 _playRequestGen 快照，即"本条播放请求"的代号。
    ' 若期间用户又切歌，gen 会再次增大，届时 BuildTrackInfoAsync 的结果将被静默丢弃，
    ' 从而避免旧歌曲信息覆盖新歌。
    Private Async Function ShowTrackInfoAsync(item As SoundItem, Optional expectedGen As Integer = -1) As Task
        ' Bail out before touching Panel3 when the form is gone or has no window handle yet.
        If IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If
        ' The default of -1 turns this check off, so callers without a request number always
        ' refresh.
        If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then
            ' 已有更新的播放请求在飞，不刷新信息
            Return
        End If
        If item Is Nothing Then
            Panel3.ClearInfoText()
            Return
        End If

        Try
            Dim info As (Subtitle As String, Rows As List(Of (String, String))) =
                Await BuildTrackInfoAsync(item)

            ' 二次检查：await 回到 UI 线程后再次核对代号，防止跨越等待期后同时到达的两个结果竞争写入
            If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then
                Return
            End If

            If String.IsNullOrEmpty(info.Subtitle) Then
                Panel3.ClearInfoText()
            Else
                Panel3.SetInfoRows(info.Subtitle, info.Rows)
            End If
        Catch ex As Exception
            ' Any failure while building or showing the info clears the panel instead of leaving
            ' the previous song's rows.
            Panel3.ClearInfoText()
        End Try
    End Function

    ''' <summary>
    ''' Every field starts at zero or empty, and each probe swallows its own exception, so anything
    ''' that cannot be read shows as 未知 rather than failing the whole build.
    ''' </summary>
    Private Async Function BuildTrackInfoAsync(item As SoundItem) As Task(Of (Subtitle As String, Rows As List(Of (String, String))))
        If item Is Nothing Then
            Return (Nothing, Nothing)
        End If

        Dim fileSize As Long = 0
        Dim durationSec As Double = 0
        Dim sampleRate As Integer = 0
        Dim channels As Integer = 0
        Dim bitsPerSample As Integer = 0
        Dim formatText As String = ""

        ' A local file that exists wins over the remote URL, even when both are set.
        If Not String.IsNullOrWhiteSpace(item.FilePath) AndAlso IO.File.Exists(item.FilePath) Then
            formatText = IO.Path.GetExtension(item.FilePath).TrimStart("."c).ToUpperInvariant()
            Try
                Dim localInfo As New IO.FileInfo(item.FilePath)
                fileSize = localInfo.Length
            Catch
            End Try

            Try
                ' The reader is opened only to read the wave format and total time, then disposed
                ' at once.
                Using reader As New AudioFileReader(item.FilePath)
                    Dim localFormat = reader.WaveFormat
                    sampleRate = localFormat.SampleRate
                    channels = localFormat.Channels
                    bitsPerSample = localFormat.BitsPerSample
                    durationSec = reader.TotalTime.TotalSeconds
                End Using
            Catch
            End Try
        ElseIf Not String.IsNullOrWhiteSpace(item.RemoteUrl) Then
            ' If the URL has no extension, the extension is taken from RemoteKey instead.
            formatText = IO.Path.GetExtension(item.RemoteUrl).TrimStart("."c).ToUpperInvariant()
            If String.IsNullOrEmpty(formatText) Then
                formatText = IO.Path.GetExtension(item.RemoteKey).TrimStart("."c).ToUpperInvariant()
            End If
            ' Remote size and duration come from the stored item values, not from the stream.
            fileSize = item.FileSize
            durationSec = item.Duration

            Try
                ' The reader constructor opens the network source and can block, so it runs on the
                ' thread pool. The stream is disposed after control returns here.
                Using remoteStream As WaveStream = Await Task.Run(Of WaveStream)(Function() New MediaFoundationReader(item.RemoteUrl))
                    Dim remoteFormat = remoteStream.WaveFormat
                    sampleRate = remoteFormat.SampleRate
                    channels = remoteFormat.Channels
                    bitsPerSample = remoteFormat.BitsPerSample
                    ' A stored duration is kept; the stream's TotalTime is used only when none was
                    ' stored.
                    If durationSec <= 0 Then
                        durationSec = remoteStream.TotalTime.TotalSeconds
                    End If
                End Using
            Catch
            End Try
        End If
        ' The local branch never reads item.Duration, so it serves here as a fallback when the
        ' file reported no length.
        If durationSec <= 0 AndAlso item.Duration > 0 Then durationSec = item.Duration

        Dim bitRateKbps As Integer = 0
        If fileSize > 0 AndAlso durationSec > 0 Then
            ' Bits divided by seconds, in thousands. For example, 4,000,000 bytes over 200 s gives
            ' 32,000,000 / 200 / 1000 = 160 kbps.
            bitRateKbps = CInt((fileSize * 8.0 / durationSec / 1000.0))
        End If

        Dim subtitle = "当前播放: " & item.DisplayName()

        Dim rows As New List(Of (String, String))()
        rows.Add(("码率: " & If(bitRateKbps > 0, bitRateKbps & " kbps", "未知"),
                  "采样: " & If(sampleRate > 0, sampleRate & " hz", "未知")))
        rows.Add(("声道: " & FormatChannelText(channels),
                  "格式: " & If(String.IsNullOrEmpty(formatText), "未知", formatText)))
        ' Each row is a pair of cells. When bit depth is unknown, size moves into the first cell
        ' and the second cell stays empty.
        If bitsPerSample > 0 Then
            rows.Add(("位深: " & bitsPerSample & " bit", "大小: " & FormatFileSizeText(fileSize)))
        Else
            rows.Add(("大小: " & FormatFileSizeText(fileSize), ""))
        End If
        If durationSec > 0 Then
            ' The fraction of a second is dropped, so 245.6 s shows as 00:04:05. The hh part shows
            ' only the hours component, so whole days are not displayed.
            rows.Add(("时长: " & TimeSpan.FromSeconds(durationSec).ToString("hh\:mm\:ss"), ""))
        End If

        Return (subtitle, rows)
    End Function

    ' 重新加载当前歌曲的唱词
    Private Async Sub ReloadLyricsForCurrentAsync()
        Try
            ' Snapshot the current item so a song switch during the await cannot change which item
            ' is loaded. The current _playRequestGen is passed along with it.
            Dim item As SoundItem = _currentItem
            If item IsNot Nothing Then
                Await LoadLyricsForItemAsync(item, _playRequestGen)
            End If
        Catch ex As Exception
            ' Errors are caught here and shown in Label5 so they do not escape the Async Sub.
            Label5.Text = "唱词重载失败：" & ex.Message
        End Try
    End Sub

#End Region ' 歌曲信息显示


#Region "菜单处理"

    Private Async Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        ' The previous mode is remembered so the online order is saved only on the transition out
        ' of sort mode.
        Dim wasDragMode As Boolean = _isDragMode
        _isDragMode = Not _isDragMode

        ' An in-progress drag is ended before the selection state is cleared.
        If Not _isDragMode AndAlso _dragActive Then
            ExitDrag()
        End If

        ' 离开排序模式时，清理框选状态
        If Not _isDragMode Then
            _selectionBoxActive = False
            _selectedSoundItems.Clear()
            ' 在线模式下排序结束时保存一次顺序
            If wasDragMode AndAlso _onlineMode AndAlso _onlineTrackOrderDirty Then
                ' The save runs only when the order was changed, and it finishes before the
                ' buttons and label are updated.
                Await SaveOnlineTrackOrderAsync()
            End If
        End If

        UpdateModeButtons()

        For Each b In _soundButtonMap.Keys
            If b IsNot Nothing AndAlso Not b.IsDisposed Then
                ' Sort mode uses a 2-pixel green border; normal mode returns to a 1-pixel standard
                ' border.
                b.FlatAppearance.BorderSize = If(_isDragMode, 2, 1)
                b.FlatAppearance.BorderColor = If(_isDragMode, ThemeColors.DragModeGreen, ThemeColors.BorderNormal)
                b.Invalidate()
            End If
        Next

        Label5.Text = If(_isDragMode, "排序模式：可拖动按钮重新排序", "排序模式：已保存")
    End Sub

    Private Async Sub miSoundRename_Click(sender As Object, e As EventArgs) Handles miSoundRename.Click
        Dim item As SoundItem = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then
            Return
        End If

        Dim btn = FindButtonForItem(item)
        ' This holds the RemoteKeys of every other item in the bank, compared case-insensitively.
        ' The renamed item is left out, so its own key never counts as taken.
        Dim usedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each it In _currentBank.Items
            If it IsNot item Then usedNames.Add(it.RemoteKey)
        Next

        Dim oldName As String = item.Name
        Dim oldRemoteKey As String = item.RemoteKey
        Dim input As String = PromptForInput("重命名", "请输入新名称：", oldName)
        If input Is Nothing Then
            Return
        End If

        input = input.Trim()
        ' Empty or unchanged names are ignored. The comparison is case-sensitive, so a change in
        ' case alone still goes ahead.
        If String.IsNullOrEmpty(input) OrElse input = oldName Then
            Return
        End If

        ' If the online handler does not take the rename, it is applied locally: the name is set,
        ' the button is redrawn and the pages are saved.
        Dim handled As Boolean = Await HandleOnlineSoundRenameAsync(item, btn, usedNames, input, oldName)
        If Not handled Then
            item.Name = input
            If btn IsNot Nothing Then
                btn.Invalidate()
            End If
            BankManager.SavePages(_pages)
        End If
    End Sub

    Private Async Sub miSoundAddLyrics_Click(sender As Object, e As EventArgs) Handles miSoundAddLyrics.Click

        Dim item As SoundItem = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return

        Dim btn = FindButtonForItem(item)

        Using ofd As New OpenFileDialog()
            ofd.Filter = "唱词文本 (*.txt;*.lrc;*.lst)|*.txt;*.lrc;*.lst|所有文件 (*.*)|*.*"
            ofd.Title = "选择本歌曲的唱词文件（格式：[mm:ss.ff]唱词）"
            ' Cancelling returns here, and the Using block still disposes the dialog.
            If ofd.ShowDialog() <> DialogResult.OK Then Return

            If _onlineMode Then
                Dim uploaded As Boolean = Await UploadOnlineLyricsAsync(item, ofd.FileName, True)

                If uploaded AndAlso btn IsNot Nothing Then
                    btn.Invalidate()
                End If

                ' 在线模式：上传成功且正在播放时重新加载唱词
                If uploaded AndAlso FindPlayerForItem(item) IsNot Nothing Then
                    ' Passing -1 skips the play-request check, so the lyrics reload whenever the
                    ' item has a player.
                    Await LoadLyricsForItemAsync(item, -1)
                End If
                Return
            End If

            ' 本地模式：保存唱词路径，正在播放时重新加载唱词
            item.LyricsFile = ofd.FileName
            ' The lyrics are flagged as present without the file being read first.
            item.CachedLyricsExists = True
            If btn IsNot Nothing Then
                btn.Invalidate()
            End If
            BankManager.SavePages(_pages)
            If FindPlayerForItem(item) IsNot Nothing Then
                Await LoadLyricsForItemAsync(item, -1)
            End If

            Label5.Text = "已设置唱词：" & IO.Path.GetFileName(ofd.FileName)
        End Using
    End Sub

#End Region ' 菜单处理

End Class
