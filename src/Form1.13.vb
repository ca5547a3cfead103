' Handles files dropped onto sound buttons, starts playback of a sound item, and loads that item's
' waveform and lyrics. Dropped audio is passed to the audio-drop handlers, and dropped lyrics are
' bound to the button's item. PlayItem builds a sample chain ending in a WaveOutEvent, registers
' the player, then awaits LoadLyricsForItemAsync and starts BeginWaveformScanAsync. The shared
' counter _playRequestGen goes up once per play request, and code after each await compares
' against it so results from a superseded request are dropped instead of overwriting newer ones.
' _waveformGen plays the same role for waveform scans.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Dsp
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Partial Public Class Form1
    Inherits Form

    ' ==========================================
    ' 按钮拖放 - 音频文件 Drag & Drop
    ' ==========================================
    Private Async Sub SoundButton_DragDrop(sender As Object, e As DragEventArgs)
        Dim btn = TryCast(sender, Button)
        ' Drops are handled only for buttons registered in _soundButtonMap; anything else is
        ' ignored.
        If btn Is Nothing OrElse Not _soundButtonMap.ContainsKey(btn) Then Exit Sub

        ' 获取拖入的文件路径
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing OrElse files.Length = 0 Then Exit Sub

        Dim firstFile = files(0)
        ' The branch is chosen by the first file's extension alone; audio handlers receive the
        ' whole array, but lyrics use only files(0).
        Dim ext = IO.Path.GetExtension(firstFile).ToLowerInvariant()

        If _audioExtensions.Contains(ext) Then
            ' If the online handler reports it consumed the drop, the local handler is skipped;
            ' otherwise the local handler gets the drop's screen coordinates.
            If Await HandleOnlineSoundButtonDropAsync(files) Then Exit Sub
            Await HandleAudioFileDropAsync(files, New Point(e.X, e.Y))
            Exit Sub
        End If

        ' === 唱词文件：只绑定到该按钮指向的 SoundItem，不触发任何播放 ===
        If ext <> ".lrc" AndAlso ext <> ".txt" Then Exit Sub

        Dim lyricsPath = files(0)
        If Not IO.File.Exists(lyricsPath) Then
            Label5.Text = "唱词文件不存在：" & lyricsPath
            Exit Sub
        End If

        Dim curItem = _soundButtonMap(btn)

        If _onlineMode Then
            ' In online mode the lyrics are uploaded, and they are reloaded only if a player is
            ' currently playing this item, so an idle item's display is left alone.
            If Await UploadOnlineLyricsAsync(curItem, lyricsPath, True) AndAlso FindPlayerForItem(curItem) IsNot Nothing Then
                Await LoadLyricsForItemAsync(curItem)
            End If
            If btn IsNot Nothing Then btn.Invalidate()
        Else
            curItem.LyricsFile = lyricsPath
            ' Clearing the error flag and setting the cached-exists flag lets the button repaint
            ' as having valid lyrics without checking the file again; SavePages then persists
            ' every page, not just this item.
            curItem.HasLyricsFileError = False
            curItem.CachedLyricsExists = True
            BankManager.SavePages(_pages)
            Dim targetBtn = FindButtonForItem(curItem)
            If targetBtn IsNot Nothing Then targetBtn.Invalidate()
            Label5.Text = "已设置唱词：" & IO.Path.GetFileName(lyricsPath) & " → " & curItem.DisplayName()
        End If
    End Sub


    ' ==========================================
    ' 播放指定媒体
    ' 强制立即停止所有播放
    ' ==========================================
    Private Async Sub PlayItem(item As SoundItem, btn As Button)
        If item Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(item.FilePath) AndAlso String.IsNullOrWhiteSpace(item.RemoteUrl) Then
            Label5.Text = "未选择文件"
            Exit Sub
        End If

        ' The generation is taken before stopping playback, so any earlier PlayItem still awaiting
        ' a reader sees a mismatch later and abandons its own result.
        Dim playGen = Interlocked.Increment(_playRequestGen)
        StopAllPlayback(False)
        HighlightButton(btn, True)
        ' 标记该 item 已被用户操作过播放
        item.HasPlayed = True
        Label5.Text = "正在加载：" & item.DisplayName()
        Dim reader As WaveStream = Nothing
        Try
            If Not String.IsNullOrWhiteSpace(item.RemoteUrl) Then
                Dim cachedFile As String = Nothing
                Try
                    ' Cache lookup failures are swallowed, so a failed check falls back to
                    ' streaming instead of aborting playback.
                    If IsOnlineCacheFileExists(item) Then cachedFile = GetOnlineCacheFilePath(item)
                Catch
                End Try
                If Not String.IsNullOrEmpty(cachedFile) Then
                    reader = New AudioFileReader(cachedFile)
                    ' Pointing FilePath at the cached copy lets later steps, such as the waveform
                    ' scan, treat the item as a local file.
                    item.FilePath = cachedFile
                Else
                    ' The online reader is created on a worker thread so the UI thread stays
                    ' responsive while it connects.
                    reader = Await Task.Run(Function() CreateOnlineReader(item, CachedAudioPath:=Nothing))
                End If
            ElseIf Not IO.File.Exists(item.FilePath) Then
                Label5.Text = "无法播放，音频文件不存在"
                HighlightButton(btn, False)
                Exit Sub
            Else
                reader = New AudioFileReader(item.FilePath)
            End If
        Catch ex As Exception
            Label5.Text = "无法播放：" & ex.Message
            HighlightButton(btn, False)
            Exit Sub
        End Try

        ' Another play request started during the await, so this reader is released and nothing is
        ' shown.
        If playGen <> _playRequestGen Then
            Try
                reader.Dispose()
            Catch
            End Try
            Exit Sub
        End If

        Dim pi As PlayerInfo = Nothing
        Try
            pi = New PlayerInfo()
            pi.Reader = reader
            pi.Item = item
            pi.Button = btn

            ' === Pitch Shift + Volume 链 ===
            Dim sp = reader.ToSampleProvider()
            ' The chain runs reader, metering, pitch/tempo, volume, spectrum capture. The level
            ' meter therefore sees the unshifted signal, and the spectrum sees the final output
            ' after volume.
            pi.Metering = New MeteringSampleProvider(sp, 256)
            ' 半音 → 倍数；两参数都默认时旁路
            pi.PitchShifter = New RubberBandSampleProvider(pi.Metering) With {
                .PitchScale = Math.Pow(2, item.PitchSemitones / 12.0),
                .TempoScale = item.SpeedRatio,
                .IsBypassed = (item.PitchSemitones = 0 AndAlso item.SpeedRatio = 1.0)
            }
            ' The slider's 0–100 range maps to a clamped 0–1 gain, so 75 gives 0.75. For pitch,
            ' +12 semitones gives 2^(12/12) = 2.0 and -7 gives about 0.667.
            pi.VolumeProvider = New VolumeSampleProvider(pi.PitchShifter) With {
                .Volume = Math.Max(0.0F, Math.Min(1.0F, VolumeSlider1.Value / 100.0F))
            }
            pi.Spectrum = New SpectrumCaptureProvider(pi.VolumeProvider)
            AddHandler pi.Spectrum.SpectrumUpdated, AddressOf OnSpectrumUpdated
            AddHandler pi.Metering.StreamVolume, AddressOf OnStreamVolume

            ' --- 防护：必须先在全局设置中选择输出设备 ---
            If _currentOutputDeviceId < 0 Then
                Label5.Text = "声卡未启用，请先在全局设置中选择输出设备"
                pi.CloseAll()
                HighlightButton(btn, False)
                Exit Sub
            End If
            pi.WaveOut = New WaveOutEvent() With {
                .DeviceNumber = _currentOutputDeviceId,
                .DesiredLatency = _spectrumDelayMs
            }
            pi.WaveOut.Init(pi.Spectrum)
            AttachWaveOutHandler(pi)

            pi.WaveOut.Play()

            ' The player is registered only after Init and Play succeed, so a failure never leaves
            ' a half-built entry in _activePlayers.
            _activePlayers.Add(pi)
            _playerButtonMap(pi) = btn

            RefreshTimeLabels()

            ' --- 异步加载唱词 ---
            Await LoadLyricsForItemAsync(item, playGen)

        Catch ex As Exception
            Label5.Text = "无法播放：" & ex.Message
            If pi IsNot Nothing Then pi.CloseAll()
            HighlightButton(btn, False)
            Exit Sub
        End Try

        ' The lyrics await may span a newer request; in that case the UI updates below belong to
        ' that newer request.
        If playGen <> _playRequestGen OrElse pi Is Nothing OrElse pi.Reader Is Nothing Then Exit Sub

        ' --- 成功启动，更新UI ---
        HighlightButton(btn, True)
        item.HasPlayed = True
        ' 持久化 HasPlayed 状态到存储
        SaveItemSettings(item)
        Label5.Text = "当前播放：" & item.DisplayName()

        _currentItem = item

        ' --- 波形图：重置并后台启动扫描 ---
        WaveformControl1.Reset()
        If _waveformEnabled Then
            BeginWaveformScanAsync(pi, item)
        End If

        ' --- 计算绝对秒数并应用播放范围 ---
        Dim totalSecs = pi.Reader.TotalTime.TotalSeconds
        ' For a 200 s track with StartFrac 0.25, StartSec is 50. An EndFrac of 0.999 or more
        ' becomes -1, meaning play to the end, so near-full ranges don't clip the tail; an EndFrac
        ' of 0.5 gives 100.
        pi.StartSec = item.StartFrac * totalSecs
        If item.EndFrac >= 0.999 Then
            pi.EndSec = -1
        Else
            pi.EndSec = item.EndFrac * totalSecs
        End If
        SyncRangeSliderFromItem(item)

        ' --- 跳转到起始位置 ---
        If pi.StartSec > 0.5 Then SeekTo(pi, pi.StartSec)
    End Sub

    ' ==========================================
    ' 后台扫描波形图
    ' 仅在全局设置中开启"显示波形图"时启动
    ' ==========================================
    Private Async Sub BeginWaveformScanAsync(pi As PlayerInfo, item As SoundItem)
        If Not _waveformEnabled OrElse pi Is Nothing OrElse pi.Reader Is Nothing OrElse item Is Nothing Then Exit Sub
        WaveformControl1.SetTotalDuration(pi.Reader.TotalTime.TotalSeconds)
        WaveformControl1.SetLoading(True)
        ' scanGen is handed to the background scan so a later scan request can make this one's
        ' results stale.
        Dim scanGen = Interlocked.Increment(_waveformGen)

        Dim audioFile As String = item.FilePath
        ' A cached local copy is fetched only when the item has no local path but has a remote
        ' URL.
        If String.IsNullOrWhiteSpace(audioFile) AndAlso Not String.IsNullOrWhiteSpace(item.RemoteUrl) Then
            Try
                audioFile = Await EnsureOnlineCacheFileAsync(item)
            Catch
                ' The form may have closed during the await, so its controls are not touched then.
                If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
                WaveformControl1.SetLoading(False)
                WaveformControl1.Reset()
                Exit Sub
            End Try
        End If

        If String.IsNullOrWhiteSpace(audioFile) OrElse Not IO.File.Exists(audioFile) Then
            WaveformControl1.SetLoading(False)
            Exit Sub
        End If

        StartWaveformBackgroundScan(audioFile, scanGen)
    End Sub

    ' ==========================================
    ' 异步加载唱词
    ' 若 expectedGen >= 0，则加载完成时校验当前播放代号，不一致则丢弃结果（防止快速切歌时旧内容覆盖新内容）
    ' ==========================================
    Private Async Function LoadLyricsForItemAsync(item As SoundItem, Optional expectedGen As Integer = -1) As Task
        ' With no expected generation (-1) the load always proceeds; otherwise a stale request
        ' exits before clearing anything.
        If IsDisposed OrElse Not IsHandleCreated OrElse (expectedGen >= 0 AndAlso expectedGen <> _playRequestGen) Then Exit Function

        ' 清空上一首歌已显示的唱词列表
        dgvLyrics.Rows.Clear()
        _currentLyrics = New List(Of LyricsLine)()
        ' 重置提示行滚动状态
        _listBox2SuppressCenter = False
        _suppressedCenterIndex = -1
        _lastCenteredIndex = -1
        If item Is Nothing Then
            Panel3.SetLyrics(New List(Of LyricsLine))
            Panel3.ClearInfoText()
            TableLayoutPanel4.Visible = False
            Exit Function
        End If

        Try
            Dim lyricsText As String
            Dim srcName As String
            ' Remote lyrics take precedence over a local LyricsFile; srcName falls back to a fixed
            ' label when the remote key is null.
            If Not String.IsNullOrWhiteSpace(item.LyricsRemoteUrl) Then
                lyricsText = Await LoadOnlineLyricsTextAsync(item)

                If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then Exit Function
                srcName = If(item.LyricsRemoteKey, "在线唱词")
            ElseIf Not String.IsNullOrEmpty(item.LyricsFile) AndAlso IO.File.Exists(item.LyricsFile) Then
                lyricsText = IO.File.ReadAllText(item.LyricsFile, Encoding.UTF8)
                srcName = IO.Path.GetFileName(item.LyricsFile)
            Else
                Panel3.SetLyrics(New List(Of LyricsLine))
                ' 无唱词时主页面显示完整歌曲信息
                Await ShowTrackInfoAsync(item, expectedGen)
                TableLayoutPanel4.Visible = False
                Exit Function
            End If

            Dim lines = LyricsParser.ParseLines(lyricsText)
            ' Parsing can be slow, so the generation is checked again before any results are
            ' shown.
            If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then Exit Function
            _currentLyrics = lines
            Panel3.SetLyrics(lines)
            Panel3.ClearInfoText()
            TableLayoutPanel4.Visible = _lyricsListEnabled
            If _lyricsListEnabled Then
                For Each line In lines
                    ' Lines with negative TimeMs are untimed and show a placeholder; 83450 ms is
                    ' passed to FormatTime as 83.45 seconds.
                    Dim timeText = If(line.TimeMs < 0, "--:--.--", FormatTime(line.TimeMs / 1000.0))
                    dgvLyrics.Rows.Add(timeText, line.Text)
                Next
            End If
            Label5.Text = "唱词已加载：" & srcName
        Catch ex As Exception
            ' Failures from a superseded request are dropped silently so they don't clear the
            ' newer song's lyrics.
            If expectedGen >= 0 AndAlso expectedGen <> _playRequestGen Then Exit Function
            Panel3.SetLyrics(New List(Of LyricsLine))
            Panel3.ClearInfoText()
            TableLayoutPanel4.Visible = False
            Label5.Text = "唱词加载失败：" & ex.Message
        End Try
    End Function

End Class
