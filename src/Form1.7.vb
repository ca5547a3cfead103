' Handles the end of playback, lyrics and track-info loading, lyrics/playback sync, stopping,
' waveform seek dragging, the sort-mode toggle and playlist neighbour lookup for the main form.
' The players in _activePlayers are tied to grid buttons through _playerButtonMap and
' _soundButtonMap, and every seek or position method here acts only on the first active player.
' Generation numbers (_playRequestGen, WaveOutGeneration) let late callbacks and loads give up
' once a newer request exists. _isUserStopping keeps stops raised by StopAllPlayback from starting
' the next track. A seek drag runs in three steps: SeekDragStarted records the play state,
' SeekRequested previews and stores a fraction, and SeekDragEnded commits it.
Imports System.IO
Imports NAudio.Wave

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "播放控制"

    ''' <summary>进入拖动排序模式标记。</summary>

#End Region

#Region "唱词"

#End Region

#Region "音乐模式"

    ''' <summary>拖动排序标记</summary>

    ''' <summary>选中按钮集合</summary>

    ''' <summary>当前是否处于框选正在拖拽状态</summary>

    ' ==================== 歌词同步 ====================

    ' ==================== DataGridView索引跟踪 ====================

#End Region

#Region "播放结束"

    ''' <summary>
    ''' Runs when an output stops and picks the next thing to play. It returns at once when the
    ''' generation it was given no longer matches the player's current WaveOutGeneration, so only a
    ''' callback for the player's current output gets through.
    ''' </summary>
    Private Sub OnPlaybackStopped(pi As PlayerInfo, playbackGeneration As Integer)
        If playbackGeneration <> pi.WaveOutGeneration OrElse Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        ' Moves the call onto the UI thread and re-enters this method, so the generation and
        ' disposal checks run again there.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() OnPlaybackStopped(pi, playbackGeneration))
            Return
        End If
        ' Nothing follows a user stop, a player that has already been removed, or one flagged
        ' paused or stopped. Pause and preserve-stop therefore never move on to another track.
        If _isUserStopping OrElse Not _activePlayers.Contains(pi) OrElse pi.IsStopped OrElse pi.IsPaused Then Return

        Dim item As SoundItem = pi.Item
        Dim btn As Button = pi.Button
        ' Both branches drop the player from the map and the active list and close it. With a
        ' button, the highlight is also cleared and Refresh repaints it straight away.
        If btn IsNot Nothing Then
            _playerButtonMap.Remove(pi)
            _activePlayers.Remove(pi)
            pi.CloseAll()
            HighlightButton(btn, False)
            btn.Refresh()
        Else
            _playerButtonMap.Remove(pi)
            pi.CloseAll()
            _activePlayers.Remove(pi)
        End If

        Try
            ' A pending schedule resume (position -1 means none) goes first, but only when a
            ' different item has ended. The fields are cleared before playing, so the resume
            ' happens once.
            If _scheduleResumeItem IsNot Nothing AndAlso _scheduleResumePosSec >= 0 AndAlso item IsNot Nothing AndAlso item IsNot _scheduleResumeItem Then
                Dim resumeItem As SoundItem = _scheduleResumeItem
                Dim resumePos As Double = _scheduleResumePosSec
                _scheduleResumeItem = Nothing
                _scheduleResumePosSec = -1
                Dim resumeBtn As Button = FindButtonForItem(resumeItem)
                PlayItem(resumeItem, resumeBtn)
                ' Seeks the first active player, the one this file treats as current, to the saved
                ' position; negative positions are clamped to 0.
                If _activePlayers.Count > 0 AndAlso _activePlayers(0).Reader IsNot Nothing Then
                    SeekTo(_activePlayers(0), Math.Max(0, resumePos))
                End If
                Label5.Text = String.Format("恢复播放：{0}", resumeItem.DisplayName())
                Return
            End If

            ' Precedence: the item's own SingleLoop, then the global loop-one, then loop-all,
            ' which wraps through GetPlaylistNeighborOfBank, then continuous play.
            If item IsNot Nothing AndAlso item.SingleLoop Then
                PlayItem(item, FindButtonForItem(item))
            ElseIf _loopOne AndAlso item IsNot Nothing Then
                PlayItem(item, FindButtonForItem(item))
            ElseIf _loopAll AndAlso item IsNot Nothing AndAlso _playbackBank IsNot Nothing Then
                Dim nextItem As SoundItem = GetPlaylistNeighborOfBank(_playbackBank, item, 1)
                If nextItem IsNot Nothing Then
                    PlayItem(nextItem, FindButtonForItem(nextItem))
                End If
            ElseIf _continuousPlay AndAlso item IsNot Nothing AndAlso _playbackBank IsNot Nothing Then
                ' Continuous play sorts items that have a file by row and then by column, so
                ' (x=2,y=0) comes before (x=0,y=1). The check idx < Count-1 stops after the last
                ' item without wrapping, and an item not in the list (idx -1) plays nothing.
                Dim ordered As List(Of SoundItem) = _playbackBank.Items.Where(Function(it) it IsNot Nothing AndAlso it.FilePath IsNot Nothing).OrderBy(Function(it) it.GridY).ThenBy(Function(it) it.GridX).ToList()
                Dim idx As Integer = ordered.IndexOf(item)
                If idx >= 0 AndAlso idx < ordered.Count - 1 Then
                    PlayItem(ordered(idx + 1), FindButtonForItem(ordered(idx + 1)))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Linear reverse lookup over _soundButtonMap by reference; returns the first matching button,
    ''' or Nothing if the item has no button.
    ''' </summary>
    Private Function FindButtonForItem(item As SoundItem) As Button
        If item Is Nothing Then Return Nothing
        For Each kv As KeyValuePair(Of Button, SoundItem) In _soundButtonMap
            If kv.Value Is item Then Return kv.Key
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks the list backwards so RemoveAt does not shift entries not yet visited. An output that
    ''' reports Stopped while neither IsPaused nor IsStopped is set counts as finished and is
    ''' closed.
    ''' </summary>
    Private Sub CleanupFinishedPlayers()
        If _isUserStopping Then Return
        For i As Integer = _activePlayers.Count - 1 To 0 Step -1
            Dim pi As PlayerInfo = _activePlayers(i)
            Try
                If pi.WaveOut.PlaybackState = PlaybackState.Stopped AndAlso Not pi.IsPaused AndAlso Not pi.IsStopped Then
                    If _playerButtonMap.ContainsKey(pi) Then
                        Dim btn As Button = _playerButtonMap(pi)
                        If btn IsNot Nothing Then HighlightButton(btn, False)
                        _playerButtonMap.Remove(pi)
                    End If
                    pi.CloseAll()
                    _activePlayers.RemoveAt(i)
                End If
            Catch ex As Exception
                ' Even when the check throws, the player is closed and dropped. The bound check
                ' guards RemoveAt in case the list has already shrunk.
                Try
                    pi.CloseAll()
                Catch ex2 As Exception
                End Try
                If i < _activePlayers.Count Then
                    _activePlayers.RemoveAt(i)
                End If
            End Try
        Next
        ' The lyrics list panel is hidden once no player is left.
        If _activePlayers.Count = 0 Then
            TableLayoutPanel4.Visible = False
        End If
    End Sub

    Private Sub HighlightButton(btn As Button, playing As Boolean)
        HighlightButtonState(btn, playing, False)
    End Sub

    ''' <summary>
    ''' Playing and not paused gives PlayingOrange, playing and paused gives ContinueGold, and
    ''' anything else gives ModeInactive; text stays white in every case.
    ''' </summary>
    Private Sub HighlightButtonState(btn As Button, playing As Boolean, paused As Boolean)
        If btn Is Nothing Then Return
        If playing AndAlso Not paused Then
            btn.BackColor = ThemeColors.PlayingOrange
        ElseIf playing AndAlso paused Then
            btn.BackColor = ThemeColors.ContinueGold
        Else
            btn.BackColor = ThemeColors.ModeInactive
        End If
        btn.ForeColor = ThemeColors.TextWhite
        btn.Invalidate()
    End Sub

#End Region

#Region "唱词加载"

    ''' <summary>
    ''' With expectedGen -1 the staleness check is skipped. Otherwise the load gives up as soon as
    ''' _playRequestGen has moved on. The grid and the centering state are reset before anything is
    ''' loaded.
    ''' </summary>
    Private Sub LoadLyricsForItem(item As SoundItem, Optional expectedGen As Integer = -1)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then Return

        dgvLyrics.Rows.Clear()
        _currentLyrics = New List(Of LyricsLine)()
        _listBox2SuppressCenter = False
        _suppressedCenterIndex = -1
        _lastCenteredIndex = -1

        If item Is Nothing Then
            Panel3.SetLyrics(New List(Of LyricsLine)())
            Panel3.ClearInfoText()
            TableLayoutPanel4.Visible = False
            Return
        End If

        Try
            Dim content As String
            Dim fileName As String
            ' Without an existing lyrics file, the panel shows track info in place of lyrics and
            ' the list stays hidden.
            If Not String.IsNullOrEmpty(item.LyricsFile) AndAlso File.Exists(item.LyricsFile) Then
                content = File.ReadAllText(item.LyricsFile, System.Text.Encoding.UTF8)
                fileName = Path.GetFileName(item.LyricsFile)
            Else
                Panel3.SetLyrics(New List(Of LyricsLine)())
                ShowTrackInfo(item, expectedGen)
                TableLayoutPanel4.Visible = False
                Return
            End If

            Dim lines As List(Of LyricsLine) = LyricsParser.ParseLines(content)
            ' The generation is checked again after reading and parsing, so an older load does not
            ' overwrite the lyrics of a newer request.
            If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then Return

            _currentLyrics = lines
            Panel3.SetLyrics(lines)
            Panel3.ClearInfoText()
            ' Grid rows are added in the same order as _currentLyrics, and DgvLyrics_MouseUp
            ' relies on row index equalling lyric index. Untimed lines (TimeMs < 0) show a
            ' placeholder time.
            TableLayoutPanel4.Visible = _lyricsListEnabled
            If _lyricsListEnabled Then
                For Each line As LyricsLine In lines
                    Dim timeText As String = If(line.TimeMs < 0, "--:--.--", FormatTime(line.TimeMs / 1000))
                    dgvLyrics.Rows.Add(New Object() {timeText, line.Text})
                Next
            End If
            Label5.Text = "唱词已加载：" & fileName
        Catch ex As Exception
            ' A stale load that fails leaves the UI alone; otherwise the lyrics are cleared and
            ' the error is shown.
            If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then Return
            Panel3.SetLyrics(New List(Of LyricsLine)())
            Panel3.ClearInfoText()
            TableLayoutPanel4.Visible = False
            Label5.Text = "唱词加载失败：" & ex.Message
        End Try
    End Sub

    Private Sub ShowTrackInfo(item As SoundItem, Optional expectedGen As Integer = -1)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then Return
        If item Is Nothing Then
            Panel3.ClearInfoText()
            Return
        End If
        Try
            ' Track info is built and then rechecked against the generation; an empty title clears
            ' the panel and does not show blank rows.
            Dim info As (String, List(Of (String, String))) = BuildTrackInfo(item)
            If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then Return
            If String.IsNullOrEmpty(info.Item1) Then
                Panel3.ClearInfoText()
            Else
                Panel3.SetInfoRows(info.Item1, info.Item2)
            End If
        Catch ex As Exception
            Panel3.ClearInfoText()
        End Try
    End Sub

    ' 计算导入音频的各项属性（含码率、采样率、声道等）
    Private Function BuildTrackInfo(item As SoundItem) As (String, List(Of (String, String)))
        ' Reads the size and format from the file itself. Any failure leaves the value at 0, which
        ' the rows show as unknown. If the file reader gives no duration, the item's stored
        ' Duration is used.
        If item Is Nothing Then Return (Nothing, Nothing)

        Dim fileSize As Long = 0
        Dim duration As Double = 0
        Dim sampleRate As Integer = 0
        Dim channels As Integer = 0
        Dim bitsPerSample As Integer = 0
        Dim ext As String = ""

        If Not String.IsNullOrWhiteSpace(item.FilePath) AndAlso File.Exists(item.FilePath) Then
            ext = Path.GetExtension(item.FilePath).TrimStart("."c).ToUpperInvariant()
            Try
                Dim fi As New FileInfo(item.FilePath)
                fileSize = fi.Length
            Catch ex As Exception
            End Try
            Try
                Using reader As New AudioFileReader(item.FilePath)
                    Dim wf As WaveFormat = reader.WaveFormat
                    sampleRate = wf.SampleRate
                    channels = wf.Channels
                    bitsPerSample = wf.BitsPerSample
                    duration = reader.TotalTime.TotalSeconds
                End Using
            Catch ex As Exception
            End Try
        End If

        If duration <= 0 AndAlso item.Duration > 0 Then
            duration = item.Duration
        End If

        Dim kbps As Integer = 0
        If fileSize > 0 AndAlso duration > 0 Then
            ' Average bitrate over the whole file, tags included. For example, 4,000,000 bytes
            ' over 200 s gives 32,000,000 bits / 200 / 1000 = 160 kbps.
            kbps = CInt(fileSize * 8.0 / duration / 1000)
        End If

        Dim title As String = item.DisplayName()
        ' Each tuple is one two-column row of the info panel.
        Dim rows As New List(Of (String, String)) From {
            ("码率: " & If(kbps > 0, kbps & " kbps", "未知"), "采样: " & If(sampleRate > 0, sampleRate & " hz", "未知")),
            ("声道: " & FormatChannelText(channels), "格式: " & If(String.IsNullOrEmpty(ext), "未知", ext))
        }
        ' Bit depth appears only when it is known. Otherwise size sits alone with an empty second
        ' cell.
        If bitsPerSample > 0 Then
            rows.Add(("位深: " & bitsPerSample & " bit", "大小: " & FormatFileSizeText(fileSize)))
        Else
            rows.Add(("大小: " & FormatFileSizeText(fileSize), ""))
        End If
        Return (title, rows)
    End Function

    ''' <summary>
    ''' Zero or negative means unknown, 1 and 2 get names, and any other count is shown as a number.
    ''' </summary>
    Private Function FormatChannelText(channels As Integer) As String
        If channels <= 0 Then
            Return "未知"
        ElseIf channels = 1 Then
            Return "单声道"
        ElseIf channels = 2 Then
            Return "立体声"
        Else
            Return channels.ToString() & " 声道"
        End If
    End Function

    ''' <summary>
    ''' Uses 1024-based units: 1,572,864 bytes gives 1.50 MB, 1,536 bytes gives 1.50 KB, and 0 or
    ''' less is unknown.
    ''' </summary>
    Private Function FormatFileSizeText(bytes As Long) As String
        If bytes <= 0 Then
            Return "未知"
        ElseIf bytes >= 1048576 Then
            Return (bytes / 1024 / 1024).ToString("F2") & " MB"
        ElseIf bytes >= 1024 Then
            Return (bytes / 1024).ToString("F2") & " KB"
        Else
            Return bytes.ToString() & " B"
        End If
    End Function

    Private Sub ReloadLyricsForCurrentAsync()
        Try
            Dim item As SoundItem = _currentItem
            If item Is Nothing Then Return
            ' Captures the current request generation so the reload gives up if playback changes
            ' before it finishes.
            Dim gen As Integer = _playRequestGen
            LoadLyricsForItem(item, gen)
        Catch ex As Exception
            Label5.Text = "唱词重载失败：" & ex.Message
        End Try
    End Sub

    Private Sub Button18_Click(sender As Object, e As EventArgs) Handles Button18.Click
        ' Opens the title-bar menu directly below the button.
        TitleBarMenu.Show(Button18, 0, Button18.Height)
    End Sub

#End Region

#Region "唱词同步"

    ''' <summary>
    ''' Converts seconds to ms (12.345 s gives 12345) and lets Panel3 choose the active line. The
    ''' grid follows that line unless the left mouse button is held on it.
    ''' </summary>
    Private Sub UpdateLyricsPosition(pos As Double)
        If Panel3 Is Nothing OrElse Not Panel3.HasLyrics Then Return
        Dim ms As Integer = CInt(pos * 1000)
        Panel3.SetPosition(ms)
        If _lyricsListEnabled AndAlso Not _listBox2UserClick Then
            Dim idx As Integer = Panel3.ActiveIndex
            If idx >= 0 AndAlso idx < dgvLyrics.Rows.Count Then
                If dgvLyrics.CurrentRow Is Nothing OrElse dgvLyrics.CurrentRow.Index <> idx Then
                    dgvLyrics.CurrentCell = dgvLyrics.Rows(idx).Cells(0)
                    dgvLyrics.Rows(idx).Selected = True
                End If
                ' Centering after a user click stays off until the active line moves away from the
                ' clicked row. _lastCenteredIndex stops the grid from rescrolling on every
                ' position tick.
                If _listBox2SuppressCenter AndAlso idx <> _suppressedCenterIndex Then
                    _listBox2SuppressCenter = False
                End If
                If Not _listBox2SuppressCenter AndAlso idx <> _lastCenteredIndex Then
                    CenterListBoxOnIndex(idx)
                    _lastCenteredIndex = idx
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls so the row sits in the middle. With a 210 px client and 21 px rows, 10 rows fit, and
    ''' idx 20 gives first row 20 - 9\2 = 16, so the row is fifth of ten. Near the top the value is
    ''' clamped to 0.
    ''' </summary>
    Private Sub CenterListBoxOnIndex(idx As Integer)
        Dim rowHeight As Integer = If(dgvLyrics.RowTemplate.Height > 0, dgvLyrics.RowTemplate.Height, 21)
        Dim visibleRows As Integer = Math.Max(1, dgvLyrics.ClientSize.Height \ rowHeight)
        Dim firstRow As Integer = Math.Max(0, idx - (visibleRows - 1) \ 2)
        If dgvLyrics.FirstDisplayedScrollingRowIndex <> firstRow Then
            dgvLyrics.FirstDisplayedScrollingRowIndex = firstRow
        End If
    End Sub

    Private Sub Panel3_LineClicked(timeMs As Integer) Handles Panel3.LineClicked
        ' Passing -1 makes SeekToTimeMs recompute the active lyric through UpdateLyricsPosition.
        SeekToTimeMs(timeMs, -1)
    End Sub

    Private Sub DgvLyrics_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvLyrics.MouseDown
        If e.Button = MouseButtons.Left Then
            ' While the button is held, UpdateLyricsPosition leaves the grid selection alone.
            _listBox2UserClick = True
        End If
    End Sub

    Private Sub DgvLyrics_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvLyrics.MouseUp
        _listBox2UserClick = False
        If e.Button = MouseButtons.Left Then
            ' Hit-tests the release point, and the row index is used straight as a lyric index.
            ' Untimed lines are ignored. Centering is suppressed so the grid does not jump after
            ' the user picks a row.
            Dim rowIdx As Integer = dgvLyrics.HitTest(e.X, e.Y).RowIndex
            If rowIdx >= 0 AndAlso rowIdx < _currentLyrics.Count Then
                Dim timeMs As Integer = _currentLyrics(rowIdx).TimeMs
                If timeMs >= 0 Then
                    _listBox2SuppressCenter = True
                    _suppressedCenterIndex = rowIdx
                    SeekToTimeMs(timeMs, rowIdx)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the first player to a lyric time without changing its play or pause state. Times past
    ''' the end are clamped to the total length.
    ''' </summary>
    Private Sub SeekToTimeMs(timeMs As Integer, Optional clickedIdx As Integer = -1)
        If _activePlayers.Count = 0 Then Return
        Dim pi = _activePlayers(0)
        If pi Is Nothing OrElse pi.Reader Is Nothing Then Return
        Try
            Dim targetSec As Double = timeMs / 1000
            Dim totalSec As Double = pi.Reader.TotalTime.TotalSeconds
            If targetSec > totalSec Then targetSec = totalSec

            pi.Reader.CurrentTime = TimeSpan.FromSeconds(targetSec)
            If pi.PitchShifter IsNot Nothing Then pi.PitchShifter.Reset()
            ' PausedAt is a byte offset: 30 s at 176,400 B/s gives 5,292,000. Max(1) keeps a zero
            ' rate from giving 0 for every position.
            pi.PausedAt = CLng(targetSec * Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond))
            ResetSmoothPos(pi, targetSec)
            If totalSec > 0 Then
                WaveformControl1.SetPosition(targetSec / totalSec)
            End If
            Label2.Text = "已播 " & FormatTime(targetSec)
            Label3.Text = "剩余 " & FormatTime(Math.Max(0, totalSec - targetSec))
            Label5.Text = "跳转到唱词 " & FormatTime(targetSec)
            ' A click on a grid row activates that exact line; other callers recompute the line
            ' from the time.
            If clickedIdx < 0 Then
                UpdateLyricsPosition(targetSec)
            End If
            If clickedIdx >= 0 Then
                If clickedIdx < dgvLyrics.Rows.Count Then
                    dgvLyrics.CurrentCell = dgvLyrics.Rows(clickedIdx).Cells(0)
                    dgvLyrics.Rows(clickedIdx).Selected = True
                End If
                Panel3.ActivateLine(clickedIdx)
            End If
        Catch ex As Exception
            Label5.Text = "跳转失败：" & ex.Message
        End Try
    End Sub

#End Region

#Region "停止"

    ''' <summary>
    ''' _isUserStopping is set first so stop events raised here do not start the next track.
    ''' preserveCurrent keeps the players and saves their positions; otherwise everything is closed
    ''' and the display is reset.
    ''' </summary>
    Private Sub StopAllPlayback(Optional preserveCurrent As Boolean = False, Optional preserveWaveform As Boolean = False)
        _isUserStopping = True
        If preserveCurrent Then
            For Each pi As PlayerInfo In _activePlayers
                Try
                    If pi.Reader IsNot Nothing Then
                        Dim posSec As Double
                        ' Paused or stopped players take their position from PausedAt (bytes /
                        ' bytes-per-second). Playing ones read it from the reader and write it
                        ' back into PausedAt.
                        If pi.IsPaused OrElse pi.IsStopped Then
                            posSec = pi.PausedAt / Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond)
                        Else
                            posSec = pi.Reader.CurrentTime.TotalSeconds
                            pi.PausedAt = CLng(posSec * Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond))
                        End If
                        pi.Reader.CurrentTime = TimeSpan.FromSeconds(Math.Max(0.0, Math.Min(pi.Reader.TotalTime.TotalSeconds, posSec)))
                        ResetSmoothPos(pi, posSec)
                    End If
                    If pi.WaveOut IsNot Nothing Then
                        pi.WaveOut.Stop()
                    End If
                    ' Each player is flagged both paused and stopped, so a stop callback arriving
                    ' after the flag reset still returns early in OnPlaybackStopped.
                    pi.IsPaused = True
                    pi.IsStopped = True
                Catch ex As Exception
                End Try
            Next
            _isUserStopping = False
            For Each btn As Button In _soundButtonMap.Keys
                HighlightButton(btn, False)
            Next
            If _activePlayers.Count > 0 Then
                Dim firstPlayer As PlayerInfo = _activePlayers(0)
                If firstPlayer.Button IsNot Nothing Then
                    firstPlayer.Button.Invalidate()
                    Return
                End If
            End If
        Else
            ' Full stop: every player is closed and both maps are emptied. Labels, spectrum and
            ' lyrics are reset, and the waveform is reset unless preserveWaveform is set.
            For Each pi As PlayerInfo In _activePlayers
                Try
                    pi.CloseAll()
                Catch ex As Exception
                End Try
            Next
            _activePlayers.Clear()
            _playerButtonMap.Clear()
            _isUserStopping = False
            For Each btn As Button In _soundButtonMap.Keys
                HighlightButton(btn, False)
            Next
            Label2.Text = "已播 00:00.00"
            Label3.Text = "剩余 00:00.00"
            If Not preserveWaveform Then
                WaveformControl1.Reset()
            End If
            _previousItem = Nothing
            SpectrumControl1.Reset()
            Panel3.Reset()
            TableLayoutPanel4.Visible = False
        End If
    End Sub

#End Region

#Region "----进度条、频谱---"


    ''' <summary>进度条拖动开始：记录当前播放状态</summary>

    Private Sub WaveformControl1_SeekDragStarted(sender As Object, e As EventArgs) Handles WaveformControl1.SeekDragStarted
        ' -1 marks that no position has been chosen yet. The drag remembers whether the first
        ' player was actually producing sound, so the commit can restore that state.
        _isSeeking = True
        _seekPendingPosition = -1
        _seekWasPlaying = False
        If _activePlayers.Count > 0 Then
            Dim pi = _activePlayers(0)
            _seekWasPlaying = (pi IsNot Nothing AndAlso Not pi.IsPaused AndAlso Not pi.IsStopped AndAlso pi.WaveOut IsNot Nothing AndAlso pi.WaveOut.PlaybackState = PlaybackState.Playing)
        End If
    End Sub

    Private Sub WaveformControl1_SeekDragEnded(sender As Object, e As EventArgs) Handles WaveformControl1.SeekDragEnded
        ' The seek is committed only if SeekRequested supplied a position during the drag; then
        ' all drag state is cleared.
        If _seekPendingPosition >= 0 Then
            CommitSeekPosition(_seekPendingPosition)
        End If
        _seekPendingPosition = -1
        _seekWasPlaying = False
        _isSeeking = False
    End Sub

    ''' <summary>
    '''按照进度条比例设置播放的位置，也即拖动滑块到对应的位置后继续播放
    ''' </summary>
    ''' <param name="positionFraction">滑块比例，0.0~1.0</param>
    Private Sub CommitSeekPosition(positionFraction As Double)
        If _activePlayers.Count = 0 Then Return
        Dim pi = _activePlayers(0)
        If pi Is Nothing OrElse pi.Reader Is Nothing Then Return
        Try
            Dim totalSec As Double = pi.Reader.TotalTime.TotalSeconds
            If totalSec <= 0 Then Return

            Dim willPlay As Boolean = _seekWasPlaying
            Dim wasStopped As Boolean = pi.IsStopped
            Dim targetSec As Double = Math.Max(0, Math.Min(totalSec, positionFraction * totalSec))

            pi.Reader.CurrentTime = TimeSpan.FromSeconds(targetSec)
            If pi.PitchShifter IsNot Nothing Then pi.PitchShifter.Reset()
            pi.PausedAt = CLng(targetSec * Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond))
            ' The flags are written before and again after RecreatePlayerOutput, so the values in
            ' effect afterwards are the ones computed here.
            pi.IsStopped = wasStopped
            pi.IsPaused = Not willPlay

            RecreatePlayerOutput(pi, If(willPlay, 1, 0))

            pi.IsStopped = wasStopped
            pi.IsPaused = Not willPlay
            If willPlay Then
                pi.WaveOut.Play()
                pi.IsPaused = False
                pi.IsStopped = False
            End If

            ResetSmoothPos(pi, targetSec)
            WaveformControl1.SetPosition(targetSec / totalSec)
            Label2.Text = "已播 " & FormatTime(targetSec)
            Label3.Text = "剩余 " & FormatTime(Math.Max(0, totalSec - targetSec))
            Label5.Text = "跳转到 " & FormatTime(targetSec)
        Catch ex As Exception
            Label5.Text = "跳转失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>波形进度条定位处理：更新已播时间、剩余时间。</summary>

    Private Sub WaveformControl1_SeekRequested(sender As Object, e As Double) Handles WaveformControl1.SeekRequested
        ' Only previews: it clamps the fraction, stores it for the commit, and updates the
        ' waveform and labels. Audio does not move until the drag ends.
        Dim pos As Double = Math.Max(0, Math.Min(1, e))
        _seekPendingPosition = pos
        If _activePlayers.Count = 0 Then Return
        Dim pi = _activePlayers(0)
        If pi Is Nothing OrElse pi.Reader Is Nothing Then Return
        Dim total = pi.Reader.TotalTime.TotalSeconds
        If total <= 0 Then Return
        Dim targetSec As Double = pos * total
        WaveformControl1.SetPosition(pos)
        Label2.Text = "已播 " & FormatTime(targetSec)
        Label3.Text = "剩余 " & FormatTime(Math.Max(0, total - targetSec))
        Label5.Text = "定位到 " & FormatTime(targetSec)
    End Sub
#End Region
#Region "模式"

    ''' <summary>切换拖动排序模式</summary>

    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        ' Leaving sort mode ends any drag in progress and clears the box selection. Borders become
        ' 2 px green in sort mode and 1 px normal outside it.
        _isDragMode = Not _isDragMode
        If Not _isDragMode AndAlso _dragActive Then ExitDrag()
        If Not _isDragMode Then
            _selectionBoxActive = False
            _selectedSoundItems.Clear()
        End If
        UpdateModeButtons()
        ' 按边框颜色区分：拖动模式绿色边
        For Each btn In _soundButtonMap.Keys
            If btn IsNot Nothing AndAlso Not btn.IsDisposed Then
                btn.FlatAppearance.BorderSize = If(_isDragMode, 2, 1)
                btn.FlatAppearance.BorderColor = If(_isDragMode, ThemeColors.DragModeGreen, ThemeColors.BorderNormal)
                btn.Invalidate()
            End If
        Next
        Label5.Text = If(_isDragMode, "排序模式：可拖动按钮重新排序", "排序模式：已保存")
    End Sub

    ' ==================== 停止 ====================
    Private Sub Button13_Click(sender As Object, e As EventArgs) Handles Button13.Click
        ' Full stop: players are closed and the waveform is reset as well.
        StopAllPlayback(False, False)
        Label5.Text = "已全部停止"
        Label4.Text = "MTC"
    End Sub

    Private Sub Button13_GotFocus(sender As Object, e As EventArgs) Handles Button13.GotFocus
        ' Clears ActiveControl whenever this button gets focus, so focus does not stay on it.
        Me.ActiveControl = Nothing
    End Sub

#End Region

#Region "播放列表"

    ''' <summary>
    ''' Fallback order: the item of the first active player, then the keyboard-selected button's
    ''' item, then the bank's first item in list order (not grid order), then Nothing.
    ''' </summary>
    Private Function GetCurrentTrackItem() As SoundItem
        If _activePlayers.Count > 0 Then
            Dim pi As PlayerInfo = _activePlayers(0)
            If pi?.Item IsNot Nothing Then
                Return pi.Item
            End If
        End If
        If _kbSelectedBtn IsNot Nothing AndAlso _soundButtonMap.ContainsKey(_kbSelectedBtn) Then
            Return _soundButtonMap(_kbSelectedBtn)
        ElseIf _currentBank IsNot Nothing AndAlso _currentBank.Items.Count > 0 Then
            Return _currentBank.Items(0)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetPlaylistNeighbor(current As SoundItem, direction As Integer) As SoundItem
        If _currentBank Is Nothing OrElse _soundButtonMap.Count = 0 Then Return Nothing

        ' Only items that have a button are used, in row-then-column order, and movement wraps at
        ' both ends. With 3 items, index 2 going forward gives 0, and index 0 going back gives 2.
        ' A direction of 0 counts as forward, and an unknown current item gives the first item.
        Dim list As List(Of SoundItem) = _currentBank.Items.Where(Function(it) it IsNot Nothing AndAlso FindButtonForItem(it) IsNot Nothing).OrderBy(Function(it) it.GridY).ThenBy(Function(it) it.GridX).ToList()
        If list.Count = 0 Then Return Nothing
        If current Is Nothing Then Return list(0)

        Dim idx As Integer = list.IndexOf(current)
        If idx < 0 Then Return list(0)

        Dim nextIdx As Integer
        If direction >= 0 Then
            nextIdx = idx + 1
            If nextIdx >= list.Count Then nextIdx = 0
        Else
            nextIdx = idx - 1
            If nextIdx < 0 Then nextIdx = list.Count - 1
        End If
        Return list(nextIdx)
    End Function

#End Region

End Class
