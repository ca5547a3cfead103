' Lets a user put timestamps on the lines of a lyrics file against an audio file, saving the file
' again after every change. Lyrics are held in three aligned lists: the raw file lines, one
' LyricSyncRow per line, and one grid row per line. Playback sends an AudioFileReader through
' metering, a bypassed pitch shifter, volume and spectrum capture into a WaveOutEvent. Seeking
' throws away and rebuilds only the output device, and a stopwatch anchor smooths the shown
' position between coarse reader updates. Auto-sync runs on a worker thread: it converts the audio
' to 16 kHz WAV, runs whisper-cli and OpenCC, parses the SRT, then matches segments to lines in
' order. Waveform peaks are computed in the background and sent in batches, and a generation
' counter drops batches from an older load.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Drawing.Text

Public Class LyricSyncForm

    ''' <summary>
    ''' Empty means no audio is chosen; the audio checks below test this path with File.Exists
    ''' before using it.
    ''' </summary>
    Private _audioFile As String = ""
    Private _lyricsFile As String = ""
    ''' <summary>
    ''' One row per line of the lyrics file, in file order, so index i here is also grid row i;
    ''' StartMs of -1 means the line has no timestamp.
    ''' </summary>
    Private ReadOnly _rows As New List(Of LyricSyncRow)
    ''' <summary>
    ''' Raw text of each file line. SaveLyrics copies this list and overwrites entries by
    ''' SourceIndex, so its length sets how many lines get written.
    ''' </summary>
    Private ReadOnly _sourceLines As New List(Of String)

    ' Audio playback state.
    Private _reader As NAudio.Wave.AudioFileReader
    ''' <summary>
    ''' Its StreamVolume event stores per-channel peaks in _piLeftPeak and _piRightPeak, and the
    ''' position timer turns those into meter levels.
    ''' </summary>
    Private _metering As NAudio.Wave.SampleProviders.MeteringSampleProvider
    Private _pitchShifter As RubberBandSampleProvider
    Private _volumeProvider As NAudio.Wave.SampleProviders.VolumeSampleProvider
    Private _spectrum As SpectrumCaptureProvider
    Private _waveOut As NAudio.Wave.WaveOutEvent
    ''' <summary>
    ''' True while UpdatePositionControls pushes the playhead into the waveform control, so any
    ''' SeekRequested raised during that time is ignored.
    ''' </summary>
    Private _updatingPosition As Boolean
    ''' <summary>
    ''' Set when a drag starts, and tells CommitSeekPosition whether to resume playback after the
    ''' seek.
    ''' </summary>
    Private _seekWasPlaying As Boolean = False
    Private _isSeeking As Boolean = False
    ''' <summary>
    ''' Set by Button1 while it moves the selection in code, so dgvLyrics_SelectionChanged does not
    ''' seek.
    ''' </summary>
    Private _suppressSelectionSeek As Boolean
    ''' <summary>
    ''' Smoothed meter levels on a 0 to 100 scale that carry over between timer ticks; the two peak
    ''' fields after them hold the raw 0 to 1 peaks from the metering event.
    ''' </summary>
    Private _lastLeft As Single = 0
    Private _lastRight As Single = 0
    Private _piLeftPeak As Single = 0
    Private _piRightPeak As Single = 0
    ''' <summary>
    ''' Drives position display and meter updates only while audio is playing.
    ''' </summary>
    Private _positionTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Last drag position as a fraction from 0 to 1; -1 means no drag position is waiting to be
    ''' committed.
    ''' </summary>
    Private _seekPendingPosition As Double = -1

    ' --- 时间锚点 ---
    Private _smoothPosAnchor As Double = 0
    ''' <summary>
    ''' -1 makes GetSmoothPosition re-anchor on its next call; otherwise it holds the last raw
    ''' reader time seen.
    ''' </summary>
    Private _smoothPosPrevRaw As Double = -1
    ''' <summary>
    ''' Measures the time since the last anchor, which is added to the anchor to give the smoothed
    ''' position.
    ''' </summary>
    Private ReadOnly _smoothPosSW As New Stopwatch()

    ' Auto-sync worker state.
    Private ReadOnly _recognitionCts As New CancellationTokenSource()
    ''' <summary>
    ''' Assigned on the worker thread while whisper runs, so FormClosing can kill the external
    ''' process.
    ''' </summary>
    Private _recognitionProcess As Process
    Private _isClosing As Boolean

    ' 波形生成代号
    Private _waveformGen As Integer = 0

    ''' <summary>
    ''' Global shift in milliseconds built up by the offset buttons, applied to all timed rows by
    ''' btnApplyOffset, then reset.
    ''' </summary>
    Private _offsetMs As Integer = 0

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        colLine.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        colLine.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        colTime.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        colTime.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' 20 ms gives about 50 updates per second for the playhead and level meter.
        _positionTimer = New System.Windows.Forms.Timer With {.Interval = 20}
        AddHandler _positionTimer.Tick, AddressOf RefreshTimerTick

        ' 初始加载模型
        LoadModelList()

        UpdateSourceLabel()
    End Sub

    ''' <summary>
    ''' Paths that are blank or do not exist are ignored, which leaves the fields empty and the
    ''' matching buttons disabled.
    ''' </summary>
    Public Sub New(audioFile As String, lyricsFile As String)
        Me.New()
        If Not String.IsNullOrWhiteSpace(audioFile) AndAlso File.Exists(audioFile) Then
            _audioFile = audioFile
        End If
        If Not String.IsNullOrWhiteSpace(lyricsFile) AndAlso File.Exists(lyricsFile) Then
            _lyricsFile = lyricsFile
            ' LoadLyrics reads _lyricsFile, so the field has to be set first.
            LoadLyrics()
        End If
        ' The player is built only when an audio path was accepted above; the waveform waits until
        ' the Shown event.
        If File.Exists(_audioFile) Then
            EnsurePlayer()
        End If
        UpdateSourceLabel()
    End Sub
    Private Sub LyricSyncForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' 窗口显示后再计算波形，避免阻塞窗口渲染
        If File.Exists(_audioFile) Then
            LoadWaveformAsync()
        End If
    End Sub

    ' ======================= Model scan =======================

    Private Sub LoadModelList()
        ' Fills the model picker with file names only; btnAutoSync later joins the chosen name
        ' back onto tools\whisper\models.
        ComboBox1.Items.Clear()
        Dim modelsDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tools", "whisper", "models")
        If Directory.Exists(modelsDir) Then
            Dim files As New List(Of String)
            For Each ext In {".bin", ".gguf"}
                For Each f In Directory.GetFiles(modelsDir, "*" & ext)
                    files.Add(f)
                Next
            Next
            ' The two extension lists are merged and sorted case-insensitively, so .bin and .gguf
            ' files are mixed alphabetically and the first one is selected.
            files.Sort(StringComparer.OrdinalIgnoreCase)
            For Each f In files
                ComboBox1.Items.Add(Path.GetFileName(f))
            Next
            If ComboBox1.Items.Count > 0 Then
                ComboBox1.SelectedIndex = 0
            End If
        End If
    End Sub

    ' ======================= Source label =======================

    Private Sub UpdateSourceLabel()
        Dim audioText As String = If(String.IsNullOrWhiteSpace(_audioFile), "未选择", Path.GetFileName(_audioFile))
        Dim lyricsText As String = If(String.IsNullOrWhiteSpace(_lyricsFile), "未选择", Path.GetFileName(_lyricsFile))
        lblAudioSource.Text = "音频：" & audioText
        lblLyricsSource.Text = "歌词：" & lyricsText

        ' 自动识别按钮需要同时有音频和歌词行
        btnAutoSync.Enabled = File.Exists(_audioFile) AndAlso _rows.Count > 0

        ' 播放按钮只需要有音频
        btnPlay.Enabled = File.Exists(_audioFile)
    End Sub

    ' ======================= Lyrics loading =======================

    Private Sub LoadLyrics()
        ' All three collections are cleared together so grid row i, _rows(i) and _sourceLines(i)
        ' stay aligned.
        _rows.Clear()
        _sourceLines.Clear()
        dgvLyrics.Rows.Clear()

        Dim content = File.ReadAllText(_lyricsFile, Encoding.UTF8)
        ' Carriage returns are removed, then the text is split on line feeds keeping empty
        ' entries, so blank lines get rows too; "a\r\n\r\nb" gives three rows.
        Dim lines = content.Replace(vbCr, "").Split(New Char() {ControlChars.Lf}, StringSplitOptions.None)
        For i As Integer = 0 To lines.Length - 1
            Dim sourceLine = lines(i)
            _sourceLines.Add(sourceLine)
            Dim timeMs As Integer = -1
            ' Leading time tags are removed from the shown text, and timeMs takes the first one,
            ' or stays -1 when there is none.
            Dim text = StripLeadingTimeTags(sourceLine, timeMs)
            _rows.Add(New LyricSyncRow With {.SourceIndex = i, .Text = text, .StartMs = timeMs})
            ' Column values are the 1-based line number, the formatted time (the placeholder for
            ' -1) and the stripped text.
            dgvLyrics.Rows.Add(i + 1, FormatTimestamp(timeMs), text)
        Next
    End Sub

    ' ======================= Import handlers =======================

    Private Sub btnImportAudio_Click(sender As Object, e As EventArgs) Handles btnImportAudio.Click
        Using ofd As New OpenFileDialog()
            ofd.Filter = "音频文件|*.mp3;*.wav;*.flac;*.m4a;*.aac;*.wma|所有文件|*.*"
            ofd.Title = "导入音乐文件"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The old reader and device are released before the path changes, so EnsurePlayer
            ' builds a fresh chain for the new file.
            StopPlayer(True)
            _audioFile = ofd.FileName
            Try
                EnsurePlayer()
            Catch ex As Exception
                _audioFile = ""
                UpdateSourceLabel()
                MessageBox.Show(Me, "无法打开音频：" & ex.Message, "歌词对时", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            ResetSmoothPosition(0)
            UpdatePositionControls()
            ' Starts a new waveform generation, so peaks still arriving from the previous file are
            ' dropped.
            LoadWaveformAsync()
            UpdateSourceLabel()
        End Using
    End Sub

    Private Sub btnImportLyrics_Click(sender As Object, e As EventArgs) Handles btnImportLyrics.Click
        Using ofd As New OpenFileDialog()
            ofd.Filter = "歌词文件|*.lrc;*.txt|所有文件|*.*"
            ofd.Title = "导入歌词文件"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            _lyricsFile = ofd.FileName
            ' Replaces all rows with the new file's contents; edits to the previous file were
            ' already saved as they were made.
            LoadLyrics()
            UpdateSourceLabel()
        End Using
    End Sub

    ' ======================= Player (WaveOutEvent) =======================
    ' 全新实现：直接使用 WaveOutEvent + AudioFileReader，
    ' 不经过 AudioPlayer 类（避免缓冲区瀑布）。
    ' Seek: Stop -> set position -> Recreate output -> Play

    Private Sub StopPlayer(Optional releaseResources As Boolean = True)
        If _waveOut Is Nothing OrElse _reader Is Nothing Then Return
        If Not releaseResources Then
            Try
                _waveOut.Stop()
            Catch
            End Try
            ' Re-anchoring at the reader's time stops the smoothed display from running on past
            ' the stop point.
            ResetSmoothPosition(_reader.CurrentTime.TotalSeconds)
            _positionTimer.Stop()
            btnPlay.Text = "播放"
            btnPlay.BackColor = Drawing.Color.DarkGreen
            UpdatePositionControls()
            Return
        End If

        ' Full release: the device and reader are disposed and every chain reference is set to
        ' Nothing, which is the state EnsurePlayer checks to rebuild.
        _waveOut.Stop()
        _reader.CurrentTime = TimeSpan.Zero
        _positionTimer.Stop()
        btnPlay.Text = "播放"

        _waveOut.Dispose()
        _reader.Dispose()
        ' The handler is detached so the discarded metering provider no longer calls into the
        ' form.
        If _metering IsNot Nothing Then
            RemoveHandler _metering.StreamVolume, AddressOf OnMeteringStreamVolume
        End If
        If _pitchShifter IsNot Nothing Then _pitchShifter.Dispose()
        _pitchShifter = Nothing
        _volumeProvider = Nothing
        _spectrum = Nothing
        _metering = Nothing
        _waveOut = Nothing
        _reader = Nothing
        _piLeftPeak = 0
        _piRightPeak = 0
        _lastLeft = 0
        _lastRight = 0
        ' The meter and its smoothing state are zeroed so a later file starts from silence.
        LevelMeter1.LeftLevel = 0
        LevelMeter1.RightLevel = 0
        LevelMeter1.IsActive = False

        ' Reset waveform playback position
        WaveformControl1.Reset()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread started by btnAutoSync_Click: WAV conversion, whisper-cli,
    ''' OpenCC conversion, then SRT parsing. Progress goes through the IProgress objects, and a
    ''' failure at any step surfaces as an exception.
    ''' </summary>
    Private Function RunWhisperRecognition(whisperPath As String, modelPath As String, workingDirectory As String,
            progress As IProgress(Of Integer), statusReporter As IProgress(Of String),
            cancellationToken As CancellationToken) As List(Of WhisperSegment)

        ' A GUID base name keeps the WAV and SRT for this run apart from other files in the
        ' working folder.
        Dim tempBase As String = Guid.NewGuid().ToString("N")
        Dim waveFile As String = Path.Combine(workingDirectory, tempBase & ".wav")
        Dim outputBase As String = Path.Combine(workingDirectory, tempBase)
        Dim srtFile As String = outputBase & ".srt"

        ConvertToWhisperWave(waveFile, progress, cancellationToken)
        cancellationToken.ThrowIfCancellationRequested()

        statusReporter.Report("正在识别，请耐心等待...")

        ' Whisper gets the model, the input WAV, Chinese as language, SRT output and an output
        ' base; srtFile above is the file this run then looks for.
        Dim args As String = $"-m ""{modelPath}"" -f ""{waveFile}"" -l zh -osrt -pc -of ""{outputBase}"""
        Dim psi As New ProcessStartInfo With {
            .FileName = whisperPath,
            .Arguments = args,
            .WorkingDirectory = Path.GetDirectoryName(whisperPath),
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardError = True,
            .RedirectStandardOutput = True
        }

        Using whisperProcess As Process = Process.Start(psi)
            If whisperProcess Is Nothing Then Throw New InvalidOperationException("无法启动本地 Whisper。")
            ' Published so FormClosing can kill the process; cancelling the token alone does not
            ' stop a running process.
            _recognitionProcess = whisperProcess
            Dim output As New StringBuilder()
            ' Standard output is read asynchronously while standard error is read synchronously
            ' below, so neither pipe can fill up and block the child while the other is being
            ' waited on.
            AddHandler whisperProcess.OutputDataReceived, Sub(sender, e)
                                                              If e.Data IsNot Nothing Then
                                                                  output.AppendLine(e.Data)
                                                              End If
                                                          End Sub
            whisperProcess.BeginOutputReadLine()
            ' ReadToEnd returns once the child closes standard error, and the exit code is then
            ' checked after WaitForExit.
            Dim stderrText As String = whisperProcess.StandardError.ReadToEnd()
            whisperProcess.WaitForExit()
            If whisperProcess.ExitCode <> 0 Then
                ' The error message combines standard error and captured standard output, because
                ' whisper may report problems on either.
                Throw New InvalidOperationException("Whisper 执行失败：" & stderrText & output.ToString())
            End If
        End Using

        statusReporter.Report("正在转换繁简...")

        If Not File.Exists(srtFile) Then
            Throw New InvalidOperationException("Whisper 未生成字幕文件。")
        End If

        ' Rewrites the SRT in place with simplified characters, so ParseSrt reads the converted
        ' text.
        ConvertTraditionalSrtToSimplified(srtFile, Path.GetDirectoryName(srtFile))

        Return ParseSrt(File.ReadAllText(srtFile, Encoding.UTF8))
    End Function

    ''' <summary>
    ''' Returns without changes if opencc.exe or t2s.json is missing; btnAutoSync_Click checks both
    ''' before starting, so on that path the conversion always runs.
    ''' </summary>
    Private Sub ConvertTraditionalSrtToSimplified(srtPath As String, workingDirectory As String)
        Dim openccRoot As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tools", "opencc")
        Dim openccDir As String = Path.Combine(openccRoot, "zidian")
        Dim openccExe As String = Path.Combine(openccRoot, "opencc.exe")
        Dim t2sConfig As String = Path.Combine(openccDir, "t2s.json")

        If Not File.Exists(openccExe) OrElse Not File.Exists(t2sConfig) Then
            Return
        End If

        ' A unique file name in the same folder as the SRT receives the converted text before it
        ' replaces the original.
        Dim outputFile As String = Path.Combine(workingDirectory, Guid.NewGuid().ToString("N") & "_s2t.txt")
        Dim psi As New ProcessStartInfo With {
            .FileName = openccExe,
            .Arguments = $"-i ""{srtPath}"" -o ""{outputFile}"" -c ""{t2sConfig}""",
            .WorkingDirectory = openccDir,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardError = True
        }
        ' Points OpenCC at the dictionary folder through the child's environment, so the
        ' dictionaries that t2s.json refers to can be found.
        psi.EnvironmentVariables("OPENCC_DATA_PATH") = openccDir

        Using openccProcess As Process = Process.Start(psi)
            If openccProcess Is Nothing Then Throw New InvalidOperationException("无法启动 OpenCC。")
            Dim stderr As String = openccProcess.StandardError.ReadToEnd()
            openccProcess.WaitForExit()
            If openccProcess.ExitCode <> 0 OrElse Not File.Exists(outputFile) Then
                Throw New InvalidOperationException("OpenCC 繁体转简体失败：" & stderr)
            End If
        End Using

        ' Deleting first lets File.Move use the original name, since File.Move will not overwrite
        ' an existing file.
        File.Delete(srtPath)
        File.Move(outputFile, srtPath)
    End Sub

    ''' <summary>
    ''' Finds the first H:M:S,fraction in the string, with either comma or dot. A two-digit fraction
    ''' counts as centiseconds: "00:01:02,50" gives 62500, while "00:01:02,345" gives 62345. No
    ''' match returns -1.
    ''' </summary>
    Private Function ParseSrtTime(timeString As String) As Integer
        Dim m As Match = Regex.Match(timeString, "(\d+):(\d+):(\d+)[,.](\d+)")
        If Not m.Success Then Return -1
        Dim hours = Integer.Parse(m.Groups(1).Value)
        Dim minutes = Integer.Parse(m.Groups(2).Value)
        Dim seconds = Integer.Parse(m.Groups(3).Value)
        Dim fraction = Integer.Parse(m.Groups(4).Value)
        If m.Groups(4).Value.Length = 2 Then fraction *= 10
        Return hours * 3600000 + minutes * 60000 + seconds * 1000 + fraction
    End Function

    Private Function ParseSrt(content As String) As List(Of WhisperSegment)
        Dim result As New List(Of WhisperSegment)()
        ' Line endings are normalised to LF, and blocks are split at each blank line, which is the
        ' SRT separator between cues.
        Dim blocks = Regex.Split(content.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf & vbLf)
        For Each block In blocks
            Dim lines = block.Split(ControlChars.Lf)
            ' A usable block has an index line, a time line and at least one text line; anything
            ' shorter is skipped.
            If lines.Length < 3 Then Continue For
            Dim times = Regex.Split(lines(1), "-->")
            If times.Length < 2 Then Continue For
            Dim startMs = ParseSrtTime(times(0))
            Dim endMs = ParseSrtTime(times(1))
            If startMs < 0 OrElse endMs < 0 Then Continue For
            ' Text lines after the time line are joined, and a cue whose text is empty after
            ' trimming is dropped.
            Dim text = String.Join(Environment.NewLine, lines.Skip(2)).Trim()
            If text.Length = 0 Then Continue For
            result.Add(New WhisperSegment With {.StartMs = startMs, .EndMs = endMs, .Text = text})
        Next
        Return result
    End Function

    ''' <summary>
    ''' One "[mm:ss.cc]text" line per segment, shown in TextBox1 so the user can compare the raw
    ''' recognition with the matched times.
    ''' </summary>
    Private Function BuildRecognitionText(segments As List(Of WhisperSegment)) As String
        Dim lines As New List(Of String)()
        For Each segment In segments
            lines.Add("[" & FormatTimestamp(segment.StartMs) & "]" & segment.Text)
        Next
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Opens its own reader on _audioFile, so conversion does not move the playback reader's
    ''' position.
    ''' </summary>
    Private Sub ConvertToWhisperWave(wavPath As String, progress As IProgress(Of Integer), cancellationToken As CancellationToken)
        Using reader As New NAudio.Wave.AudioFileReader(_audioFile)
            ' Whisper input is 16 kHz mono float. The audio is resampled first, then stereo input
            ' has its two channels averaged at half volume each.
            Dim provider As NAudio.Wave.ISampleProvider = New WdlResamplingSampleProvider(reader, 16000)
            ' Audio with one channel, or more than two, goes to the writer without downmixing.
            Dim mono As NAudio.Wave.ISampleProvider = provider
            If provider.WaveFormat.Channels = 2 Then
                mono = New NAudio.Wave.SampleProviders.StereoToMonoSampleProvider(provider) With {
                    .LeftVolume = 0.5F,
                    .RightVolume = 0.5F
                }
            End If
            ' 16000 samples per read, which is one second at the 16 kHz mono output rate.
            Dim buffer(15999) As Single
            ' Math.Max stops the percentage calculation below from dividing by zero for an empty
            ' file.
            Dim totalLength As Long = Math.Max(1L, reader.Length)
            Dim lastReportedProgress As Integer = -1

            Using writer As New NAudio.Wave.WaveFileWriter(wavPath, mono.WaveFormat)
                Do
                    cancellationToken.ThrowIfCancellationRequested()
                    Dim read = mono.Read(buffer, 0, buffer.Length)
                    If read = 0 Then Exit Do
                    writer.WriteSamples(buffer, 0, read)
                    ' Progress is measured on the source reader's byte position, so half the file
                    ' read gives 50; only rising values are reported, which limits UI updates.
                    Dim percent As Integer = CInt(reader.Position / totalLength * 100)
                    If percent > lastReportedProgress Then
                        lastReportedProgress = percent
                        progress.Report(percent)
                    End If
                Loop
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Greedy in-order matching: each lyric row is compared with up to nine segments starting at
    ''' searchStart and takes the best one scoring at least 0.3. A row matched to segment 4 limits
    ''' the next row's search to segments 5 to 13, so times never go backwards. If there are no
    ''' segments, searchEnd is -1 and every non-empty row is marked red.
    ''' </summary>
    Private Sub ApplyRecognition(segments As List(Of WhisperSegment))
        Dim searchStart As Integer = 0
        For i = 0 To _rows.Count - 1
            Dim lyricText = NormalizeForMatch(_rows(i).Text)
            ' Blank rows, or rows that are empty after normalising, are skipped and keep their
            ' time and colour.
            If lyricText.Length = 0 Then Continue For

            Dim bestIndex As Integer = -1
            Dim bestScore As Double = 0
            Dim searchEnd As Integer = Math.Min(segments.Count - 1, searchStart + 8)
            For j = searchStart To searchEnd
                Dim score = TextSimilarity(lyricText, NormalizeForMatch(segments(j).Text))
                ' A strict greater-than keeps the earliest segment when scores tie.
                If score > bestScore Then
                    bestScore = score
                    bestIndex = j
                End If
            Next

            If bestIndex >= 0 AndAlso bestScore >= 0.3 Then
                _rows(i).StartMs = segments(bestIndex).StartMs
                RefreshGridRow(i)
                ' Scores from 0.3 up to 0.55 are tinted amber as doubtful; Color.Empty puts the
                ' grid's default back for good matches.
                dgvLyrics.Rows(i).DefaultCellStyle.BackColor = If(bestScore < 0.55, Color.FromArgb(75, 65, 25), Color.Empty)
                searchStart = bestIndex + 1
            Else
                ' A row with no match is tinted red and keeps its earlier time, and searchStart
                ' does not move.
                dgvLyrics.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(80, 35, 35)
            End If
        Next

        ' Saved once after all rows are matched, instead of once per row.
        SaveLyrics()
    End Sub

    ''' <summary>
    ''' Lowercases the text and keeps only CJK unified ideographs, ASCII letters and digits; "Hello,
    ''' 世界!" becomes "hello世界". Spaces, punctuation, kana and accented letters are removed.
    ''' </summary>
    Private Function NormalizeForMatch(value As String) As String
        Return Regex.Replace(value.ToLowerInvariant(), "[^\p{IsCJKUnifiedIdeographs}a-z0-9]", "")
    End Function

    ''' <summary>
    ''' Longest common subsequence length divided by the longer length, giving 0 to 1; "abcd"
    ''' against "abd" has LCS 3 and max length 4, so the score is 0.75.
    ''' </summary>
    Private Function TextSimilarity(leftText As String, rightText As String) As Double
        If leftText.Length = 0 OrElse rightText.Length = 0 Then Return 0

        ' Dynamic programming that keeps two rows: previous is row i-1, and column 0 stays 0 as
        ' the empty-prefix base case.
        Dim previous(rightText.Length) As Integer
        For i = 1 To leftText.Length
            ' A fresh array for each row keeps current(0) at 0 and stops values leaking in from
            ' the previous row.
            Dim current(rightText.Length) As Integer
            For j = 1 To rightText.Length
                If leftText(i - 1) = rightText(j - 1) Then
                    current(j) = previous(j - 1) + 1
                Else
                    current(j) = Math.Max(previous(j), current(j - 1))
                End If
            Next
            previous = current
        Next

        Dim longest As Integer = previous(rightText.Length)
        ' The VB "/" operator on integers returns a Double, so the ratio is not truncated.
        Return longest / Math.Max(leftText.Length, rightText.Length)
    End Function

    ''' <summary>
    ''' Removes leading bracket tags one after another while LyricsParser.TryParseTime accepts them;
    ''' the first tag it rejects, and everything after it, stays as text. Only the first tag's time
    ''' is returned, and SaveLyrics writes that single tag back.
    ''' </summary>
    Private Function StripLeadingTimeTags(line As String, ByRef timeMs As Integer) As String
        timeMs = -1
        Dim result As String = line.TrimStart()
        Dim closeIndex As Integer
        Dim parsedMs As Integer
        While result.StartsWith("[")
            closeIndex = result.IndexOf("]"c)
            ' IndexOf returns -1 when there is no closing bracket, which ends the loop and leaves
            ' the line as it is.
            If closeIndex <= 0 OrElse Not LyricsParser.TryParseTime(result.Substring(1, closeIndex - 1), parsedMs) Then
                Exit While
            End If
            If timeMs < 0 Then timeMs = parsedMs
            result = result.Substring(closeIndex + 1).TrimStart()
        End While
        Return result
    End Function

    ''' <summary>
    ''' Runs on a worker thread: it splits the duration into peakCount buckets, keeps each bucket's
    ''' largest absolute sample across all channels (capped at 1), and sends batches of 20 through
    ''' progress. A final call with Nothing and True signals completion; the callback has to move to
    ''' the UI thread itself.
    ''' </summary>
    Private Sub ComputeWaveformPeaksIncremental(filePath As String, peakCount As Integer, progress As Action(Of Integer, Single(), Boolean))
        ' A count of zero or less falls back to 800 peaks.
        If peakCount <= 0 Then peakCount = 800
        Using reader As New NAudio.Wave.AudioFileReader(filePath)
            Dim sampleProvider As NAudio.Wave.ISampleProvider = reader.ToSampleProvider()
            Dim channels As Integer = Math.Max(1, sampleProvider.WaveFormat.Channels)
            ' Frames per bucket: 180 s at 44100 Hz with 800 peaks gives 9922.5, which CLng rounds
            ' to 9922. Math.Max keeps it at least 1 for very short files.
            Dim samplesPerPeak As Long = Math.Max(1L, CLng(reader.TotalTime.TotalSeconds * sampleProvider.WaveFormat.SampleRate / peakCount))
            Dim buffer(8191) As Single
            Dim chunk As New List(Of Single)()
            Dim total As Integer = 0
            Dim sampleInPeak As Long = 0
            Dim peakMax As Single = 0
            Dim read As Integer = sampleProvider.Read(buffer, 0, buffer.Length)

            ' Reading stops once peakCount peaks exist, so rounding may leave a few trailing
            ' frames unread.
            While read > 0 AndAlso total < peakCount
                Dim i As Integer = 0
                While i < read AndAlso total < peakCount
                    Dim frameMax As Single = 0
                    ' i points at the first channel of an interleaved frame; the i + c check skips
                    ' channels cut off at the end of a read.
                    For c = 0 To channels - 1
                        If i + c < read Then frameMax = Math.Max(frameMax, Math.Abs(buffer(i + c)))
                    Next
                    peakMax = Math.Max(peakMax, frameMax)
                    sampleInPeak += 1
                    i += channels
                    If sampleInPeak >= samplesPerPeak Then
                        chunk.Add(Math.Min(1.0F, peakMax))
                        total += 1
                        sampleInPeak = 0
                        peakMax = 0
                        ' startIndex is the position of the first peak in the batch; with total at
                        ' 40 and 20 buffered peaks it is 20.
                        If chunk.Count >= 20 Then
                            progress(total - chunk.Count, chunk.ToArray(), False)
                            chunk.Clear()
                        End If
                    End If
                End While
                read = sampleProvider.Read(buffer, 0, buffer.Length)
            End While

            ' A partly filled last bucket still becomes a peak if there is room for it.
            If total < peakCount AndAlso sampleInPeak > 0 Then
                chunk.Add(Math.Min(1.0F, peakMax))
                total += 1
            End If
            If chunk.Count > 0 Then progress(total - chunk.Count, chunk.ToArray(), False)
            progress(0, Nothing, True)
        End Using
    End Sub

    ''' <summary>
    ''' Builds the playback chain once; it does nothing while _reader exists. Order: reader,
    ''' metering every 256 samples, pitch shifter bypassed at scale 1, volume 1.0, spectrum capture,
    ''' then a WaveOutEvent at 50 ms latency. Opening the file can throw, which btnImportAudio_Click
    ''' catches.
    ''' </summary>
    Private Sub EnsurePlayer()
        If _reader Is Nothing Then
            _reader = New NAudio.Wave.AudioFileReader(_audioFile)
            Dim source As NAudio.Wave.ISampleProvider = _reader.ToSampleProvider()
            _metering = New NAudio.Wave.SampleProviders.MeteringSampleProvider(source, 256)
            AddHandler _metering.StreamVolume, AddressOf OnMeteringStreamVolume
            _pitchShifter = New RubberBandSampleProvider(_metering) With {
                .PitchScale = 1.0,
                .TempoScale = 1.0,
                .IsBypassed = True
            }
            _volumeProvider = New NAudio.Wave.SampleProviders.VolumeSampleProvider(_pitchShifter) With {.Volume = 1.0F}
            _spectrum = New SpectrumCaptureProvider(_volumeProvider)
            _waveOut = New NAudio.Wave.WaveOutEvent() With {.DesiredLatency = 50}
            ' NAudio's Init overload with False keeps float samples instead of converting them to
            ' 16-bit.
            _waveOut.Init(_spectrum, False)
            ResetSmoothPosition(_reader.CurrentTime.TotalSeconds)
            WaveformControl1.SetTotalDuration(_reader.TotalTime.TotalSeconds)
            ' Math.Max stops a zero-length file from dividing by zero when setting the playhead
            ' fraction.
            WaveformControl1.SetPosition(_reader.CurrentTime.TotalSeconds / Math.Max(0.001, _reader.TotalTime.TotalSeconds))
            UpdatePositionControls()
        End If
    End Sub

    ''' <summary>从 MeteringSampleProvider 读取音量并驱动 LevelMeter。</summary>
    Private Sub UpdateLevelMeter()
        If _waveOut Is Nothing OrElse _metering Is Nothing Then Return
        Try
            If _waveOut.PlaybackState = NAudio.Wave.PlaybackState.Playing Then
                ' sqrt 压缩动态范围
                Dim lRaw As Single = CSng(Math.Sqrt(Math.Min(1.0F, _piLeftPeak)) * 100.0)
                Dim rRaw As Single = CSng(Math.Sqrt(Math.Min(1.0F, _piRightPeak)) * 100.0)

                ' 快起慢落：起音即时，衰减用一阶低通平滑
                If lRaw > _lastLeft Then
                    _lastLeft = lRaw
                Else
                    ' On falling levels the meter moves 65% toward the new value; last 80 and raw
                    ' 40 give 80*0.35 + 40*0.65 = 54.
                    _lastLeft = _lastLeft * 0.35F + lRaw * 0.65F
                End If
                If rRaw > _lastRight Then
                    _lastRight = rRaw
                Else
                    _lastRight = _lastRight * 0.35F + rRaw * 0.65F
                End If
                LevelMeter1.LeftLevel = _lastLeft
                LevelMeter1.RightLevel = _lastRight
                LevelMeter1.IsActive = True
            Else
                ' 暂停/停止：平滑衰减
                _lastLeft *= 0.25F
                _lastRight *= 0.25F
                If _lastLeft < 0.5F Then _lastLeft = 0
                If _lastRight < 0.5F Then _lastRight = 0
                LevelMeter1.LeftLevel = _lastLeft
                LevelMeter1.RightLevel = _lastRight
                If _lastLeft = 0 AndAlso _lastRight = 0 Then LevelMeter1.IsActive = False
            End If
        Catch ex As Exception
            ' 忽略计算异常
        End Try
    End Sub

    ''' <summary>记录 MeteringSampleProvider 每帧产生的峰值。</summary>
    Private Sub OnMeteringStreamVolume(sender As Object, ea As NAudio.Wave.SampleProviders.StreamVolumeEventArgs)
        If ea Is Nothing OrElse ea.MaxSampleValues Is Nothing Then Return
        ' Channel 0 feeds the left meter and channel 1 the right; a mono source never updates
        ' _piRightPeak.
        If ea.MaxSampleValues.Length >= 1 Then _piLeftPeak = ea.MaxSampleValues(0)
        If ea.MaxSampleValues.Length >= 2 Then _piRightPeak = ea.MaxSampleValues(1)
    End Sub

    ''' <summary>
    ''' Toggles between pausing and resuming; EnsurePlayer builds the chain first if an earlier full
    ''' stop released it.
    ''' </summary>
    Private Sub btnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        Try
            EnsurePlayer()
            If _waveOut.PlaybackState = NAudio.Wave.PlaybackState.Playing Then
                _waveOut.Pause()
                _positionTimer.Stop()
                ResetSmoothPosition(_reader.CurrentTime.TotalSeconds)
                btnPlay.Text = "播放"
                btnPlay.BackColor = Color.DarkGreen
            Else
                ' The reader time is clamped into the file's length before playback resumes, and
                ' the smoothing anchor is set to match.
                _reader.CurrentTime = TimeSpan.FromSeconds(Math.Max(0, Math.Min(_reader.TotalTime.TotalSeconds, _reader.CurrentTime.TotalSeconds)))
                ResetSmoothPosition(_reader.CurrentTime.TotalSeconds)
                _waveOut.Play()
                _positionTimer.Start()
                btnPlay.Text = "暂停"
                btnPlay.BackColor = Color.FromArgb(140, 140, 0)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "无法播放音频：" & ex.Message, "歌词对时", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Space toggles playback from anywhere in the form; returning True keeps the key from reaching
    ''' the focused control.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = Keys.Space Then
            btnPlay.PerformClick()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' While playing, updates the playhead and meter; once playback has stopped for any reason,
    ''' stops itself and resets the button text.
    ''' </summary>
    Private Sub RefreshTimerTick(sender As Object, e As EventArgs)
        If _reader Is Nothing OrElse _waveOut Is Nothing Then Return
        ' 播放中来回拖动不要打扰播放
        If _isSeeking Then
            UpdateLevelMeter()
            Return
        End If
        ' Covers playback that reached the end of the file, as well as pauses.
        If _waveOut.PlaybackState <> NAudio.Wave.PlaybackState.Playing Then
            _positionTimer.Stop()
            btnPlay.Text = "播放"
            UpdateLevelMeter()
            Return
        End If
        UpdatePositionControls()
        UpdateLevelMeter()
    End Sub

    ''' <summary>返回平滑的播放秒数。</summary>
    Private Function GetSmoothPosition() As Double
        If _reader Is Nothing Then Return 0

        Dim raw As Double = Math.Max(0, _reader.CurrentTime.TotalSeconds)

        If _smoothPosPrevRaw < 0 Then
            _smoothPosAnchor = raw
            _smoothPosSW.Restart()
            _smoothPosPrevRaw = raw
            Return raw
        End If

        ' Only a forward move in the raw time re-anchors; a backward jump does not, so callers use
        ' ResetSmoothPosition after seeking.
        If raw > _smoothPosPrevRaw + 0.0001 Then
            _smoothPosAnchor = raw
            _smoothPosSW.Restart()
            _smoothPosPrevRaw = raw
            Return raw
        End If

        Dim smooth As Double = _smoothPosAnchor + _smoothPosSW.Elapsed.TotalSeconds
        If smooth > raw + 0.25 Then smooth = raw + 0.25
        Return smooth
    End Function

    ''' <summary>锚定平滑时间。</summary>
    Private Sub ResetSmoothPosition(position As Double)
        _smoothPosAnchor = Math.Max(0, position)
        _smoothPosSW.Restart()
        _smoothPosPrevRaw = _smoothPosAnchor
    End Sub

    Private Sub UpdatePositionControls()
        If _reader Is Nothing Then Return
        Dim total As Double = _reader.TotalTime.TotalSeconds
        Dim position As Double = GetSmoothPosition()
        ' The guard covers only the waveform update, so SeekRequested raised by SetPosition is
        ' ignored but real user drags are not.
        _updatingPosition = True
        If total > 0 Then
            WaveformControl1.SetPosition(position / total)
            WaveformControl1.Invalidate()
        End If
        _updatingPosition = False
        UpdatePositionLabel(position)
    End Sub

    ''' <summary>
    ''' The default of -1 means the label uses the reader's raw time instead of a passed-in smoothed
    ''' value.
    ''' </summary>
    Private Sub UpdatePositionLabel(Optional position As Double = -1)
        If _reader Is Nothing Then
            lblPosition.Text = "00:00.00 / --:--.--"
        Else
            If position < 0 Then position = _reader.CurrentTime.TotalSeconds
            lblPosition.Text = FormatTimestamp(CInt(position * 1000)) & " / " & FormatTimestamp(CInt(_reader.TotalTime.TotalMilliseconds))
        End If
    End Sub

    Private Sub WaveformControl1_SeekDragStarted(sender As Object, e As EventArgs) Handles WaveformControl1.SeekDragStarted
        _isSeeking = True
        _seekPendingPosition = -1
        ' Records whether audio was playing, so the committed seek can restore that state once the
        ' drag ends.
        _seekWasPlaying = _waveOut IsNot Nothing AndAlso _waveOut.PlaybackState = NAudio.Wave.PlaybackState.Playing
    End Sub

    Private Sub WaveformControl1_SeekDragEnded(sender As Object, e As EventArgs) Handles WaveformControl1.SeekDragEnded
        ' 先提交拖拽结束前保存的位置
        If _seekPendingPosition >= 0 Then
            CommitSeekPosition(_seekPendingPosition)
        End If
        _seekPendingPosition = -1
        _seekWasPlaying = False
        _isSeeking = False
    End Sub

    ''' <summary>
    ''' Turns a 0 to 1 fraction into seconds clamped to the file length, so 0.25 of a 200 s file
    ''' seeks to 50 s; zero-length files are ignored.
    ''' </summary>
    Private Sub CommitSeekPosition(positionFraction As Double)
        If _reader Is Nothing Then Return
        Dim total As Double = _reader.TotalTime.TotalSeconds
        If total <= 0 Then Return

        Dim newPosition As Double = Math.Max(0, Math.Min(total, positionFraction * total))
        Dim shouldPlay As Boolean = _seekWasPlaying

        SeekToPosition(newPosition, shouldPlay)
        ResetSmoothPosition(newPosition)  ' ← 对齐平滑锚点
        UpdatePositionControls()
    End Sub

    ''' <summary>
    ''' Stops and disposes the output device, moves the reader, clears the pitch shifter's buffered
    ''' audio, then builds a new device at 150 ms latency on the same _spectrum chain. Only the
    ''' device is replaced, so the reader and providers keep their state.
    ''' </summary>
    Private Sub SeekToPosition(newPosition As Double, shouldPlay As Boolean)
        If _spectrum Is Nothing OrElse _reader Is Nothing Then Return
        Try
            ' Errors from stopping or disposing the old device are ignored, so the seek still goes
            ' ahead.
            _waveOut.Stop()
        Catch
        End Try
        Try
            _waveOut.Dispose()
        Catch
        End Try
        _reader.CurrentTime = TimeSpan.FromSeconds(newPosition)
        If _pitchShifter IsNot Nothing Then _pitchShifter.Reset()
        _waveOut = New NAudio.Wave.WaveOutEvent() With {.DesiredLatency = 150}
        _waveOut.Init(_spectrum, False)
        If shouldPlay Then _waveOut.Play()
    End Sub

    Private Sub WaveformControl1_SeekRequested(sender As Object, position As Double) Handles WaveformControl1.SeekRequested
        ' 跟踪鼠标位置，拖拽结束时提交
        If _updatingPosition OrElse _reader Is Nothing Then Return
        Dim fraction As Double = Math.Max(0.0, Math.Min(1.0, position))
        _seekPendingPosition = fraction

        Dim total As Double = _reader.TotalTime.TotalSeconds
        Dim pos As Double = _seekPendingPosition * total

        WaveformControl1.SetPosition(_seekPendingPosition)  ' ← 让黄线跟手
        UpdatePositionLabel(pos)
    End Sub
    ''' <summary>
    ''' Rebuilds the output device at the reader's current time without moving it.
    ''' </summary>
    Private Sub RecreatePlayerOutput(shouldPlay As Boolean)
        If _reader Is Nothing OrElse _spectrum Is Nothing Then Return
        SeekToPosition(_reader.CurrentTime.TotalSeconds, shouldPlay)
    End Sub

    ''' <summary>
    ''' Selecting a row that has a timestamp seeks playback there and keeps the playing or paused
    ''' state; rows without a time do not seek.
    ''' </summary>
    Private Sub dgvLyrics_SelectionChanged(sender As Object, e As EventArgs) Handles dgvLyrics.SelectionChanged
        If dgvLyrics.CurrentRow Is Nothing Then Return
        Dim rowIndex As Integer = dgvLyrics.CurrentRow.Index
        If rowIndex >= _rows.Count OrElse _suppressSelectionSeek Then Return
        Dim row = _rows(rowIndex)
        If row.StartMs < 0 OrElse _reader Is Nothing Then Return
        Dim shouldRestartPlayback = _waveOut IsNot Nothing AndAlso _waveOut.PlaybackState = NAudio.Wave.PlaybackState.Playing
        SeekToPosition(row.StartMs / 1000.0, shouldRestartPlayback)
        ResetSmoothPosition(row.StartMs / 1000.0)
        UpdatePositionControls()
    End Sub

    ''' <summary>
    ''' Scrolls so the row sits near the middle: with 10 visible rows, index 30 gives top row 30 - 4
    ''' = 26. Near the end, index 98 of 100 clamps the top to 90.
    ''' </summary>
    Private Sub CenterLyricsGridOnIndex(index As Integer)
        If index < 0 OrElse index >= dgvLyrics.Rows.Count Then Return

        Dim visibleRows As Integer = Math.Max(1, dgvLyrics.DisplayedRowCount(False))
        Dim targetTopVisibleIndex As Integer = Math.Max(0, Math.Min(dgvLyrics.Rows.Count - visibleRows, index - ((visibleRows - 1) \ 2)))
        dgvLyrics.FirstDisplayedScrollingRowIndex = targetTopVisibleIndex
    End Sub
    ''' <summary>
    ''' Stamps the selected row with the reader's raw current time, not the smoothed display value.
    ''' </summary>
    Private Sub btnSetCurrentTime_Click(sender As Object, e As EventArgs) Handles btnSetCurrentTime.Click
        If dgvLyrics.CurrentRow Is Nothing Then Return
        ' Needs either a live reader or an audio file that EnsurePlayer can open.
        If _reader Is Nothing AndAlso Not File.Exists(_audioFile) Then Return
        EnsurePlayer()
        Dim idx As Integer = dgvLyrics.CurrentRow.Index
        _rows(idx).StartMs = CInt(_reader.CurrentTime.TotalMilliseconds)
        RefreshGridRow(idx)
        SaveLyrics()
    End Sub
    ''' <summary>
    ''' Stamps the next row with the current time and moves the selection to it, so pressing it
    ''' repeatedly during playback times the lines in order; it does nothing on the last row.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If dgvLyrics.CurrentRow Is Nothing OrElse dgvLyrics.CurrentRow.Index >= _rows.Count - 1 Then Return
        If _reader Is Nothing AndAlso Not File.Exists(_audioFile) Then Return
        EnsurePlayer()
        Dim idx As Integer = dgvLyrics.CurrentRow.Index + 1
        _rows(idx).StartMs = CInt(_reader.CurrentTime.TotalMilliseconds)
        RefreshGridRow(idx)
        ' Stops the selection change from running dgvLyrics_SelectionChanged's seek, which would
        ' rebuild the output device during playback.
        _suppressSelectionSeek = True
        Try
            dgvLyrics.CurrentCell = dgvLyrics.Rows(idx).Cells("colTime")
        Finally
            _suppressSelectionSeek = False
        End Try
        CenterLyricsGridOnIndex(idx)
        SaveLyrics()
    End Sub
    Private Sub btnMinus100_Click(sender As Object, e As EventArgs)
        AdjustSelectedTime(-100)
    End Sub

    Private Sub btnMinus10_Click(sender As Object, e As EventArgs)
        AdjustSelectedTime(-10)
    End Sub

    Private Sub btnPlus10_Click(sender As Object, e As EventArgs)
        AdjustSelectedTime(10)
    End Sub

    Private Sub btnPlus100_Click(sender As Object, e As EventArgs)
        AdjustSelectedTime(100)
    End Sub

    ''' <summary>
    ''' Shifts the selected row by deltaMs and clamps at 0, so 50 ms minus 100 gives 0; the change
    ''' is then shown and saved.
    ''' </summary>
    Private Sub AdjustSelectedTime(deltaMs As Integer)
        If dgvLyrics.CurrentRow Is Nothing Then Return
        Dim idx As Integer = dgvLyrics.CurrentRow.Index
        Dim row = _rows(idx)
        row.StartMs = Math.Max(0, row.StartMs + deltaMs)
        RefreshGridRow(idx)
        SaveLyrics()
    End Sub

    ''' <summary>
    ''' Adds the built-up offset to every timed row, clamped at 0, and leaves untimed rows as they
    ''' are; the offset and its text box are then reset.
    ''' </summary>
    Private Sub btnApplyOffset_Click(sender As Object, e As EventArgs) Handles btnApplyOffset.Click
        Dim offsetMs = _offsetMs
        If offsetMs = 0 Then Return
        For i = 0 To _rows.Count - 1
            If _rows(i).StartMs < 0 Then Continue For
            _rows(i).StartMs = Math.Max(0, _rows(i).StartMs + offsetMs)
            RefreshGridRow(i)
        Next
        _offsetMs = 0
        txtOffsetTime.Text = "00:00.00"
        SaveLyrics()
    End Sub
    ''' <summary>
    ''' The offset moves in 100 ms steps; three presses of the down button show -300 as "-00:00.30".
    ''' </summary>
    Private Sub btnOffsetUp_Click(sender As Object, e As EventArgs) Handles btnOffsetUp.Click
        _offsetMs += 100
        txtOffsetTime.Text = FormatOffsetTime(_offsetMs)
    End Sub
    Private Sub btnOffsetDown_Click(sender As Object, e As EventArgs) Handles btnOffsetDown.Click
        _offsetMs -= 100
        txtOffsetTime.Text = FormatOffsetTime(_offsetMs)
    End Sub
    ''' <summary>
    ''' Moves the selected row's time 100 ms later; Button3 below moves it 100 ms earlier, clamped
    ''' at 0.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If dgvLyrics.CurrentRow Is Nothing Then Return
        Dim idx = dgvLyrics.CurrentRow.Index
        If idx >= _rows.Count Then Return
        _rows(idx).StartMs = Math.Max(0, _rows(idx).StartMs + 100)
        RefreshGridRow(idx)
        SaveLyrics()
    End Sub
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If dgvLyrics.CurrentRow Is Nothing Then Return
        Dim idx = dgvLyrics.CurrentRow.Index
        If idx >= _rows.Count Then Return
        _rows(idx).StartMs = Math.Max(0, _rows(idx).StartMs - 100)
        RefreshGridRow(idx)
        SaveLyrics()
    End Sub
    ''' <summary>
    ''' Formats the absolute value as mm:ss.cc and puts the sign in front, so -61230 gives
    ''' "-01:01.23".
    ''' </summary>
    Private Function FormatOffsetTime(ms As Integer) As String
        Dim sign = If(ms < 0, "-", "")
        Dim absMs = Math.Abs(ms)
        Dim minutes = absMs \ 60000
        Dim seconds = (absMs Mod 60000) \ 1000
        Dim centiseconds = (absMs Mod 1000) \ 10
        Return $"{sign}{minutes:D2}:{seconds:D2}.{centiseconds:D2}"
    End Function
    ''' <summary>
    ''' Updates only the time cell; setting it raises dgvLyrics_CellValueChanged, which saves again.
    ''' </summary>
    Private Sub RefreshGridRow(index As Integer)
        If index < 0 OrElse index >= dgvLyrics.Rows.Count Then Return
        dgvLyrics.Rows(index).Cells("colTime").Value = FormatTimestamp(_rows(index).StartMs)
    End Sub

    ''' <summary>
    ''' Autosave after every edit: an empty untimed row writes an empty line, an untimed row writes
    ''' its text, and a timed row writes "[mm:ss.cc]text". Lines are joined with CRLF.
    ''' </summary>
    Private Sub SaveLyrics()
        If String.IsNullOrWhiteSpace(_lyricsFile) OrElse _rows.Count = 0 Then Return
        Dim lines As New List(Of String)(_sourceLines)
        For Each row In _rows
            ' Text comes from StripLeadingTimeTags, so leading whitespace and any extra time tags
            ' from the original line are not written back.
            lines(row.SourceIndex) = If(row.Text.Length = 0 AndAlso row.StartMs < 0, "",
                                        If(row.StartMs < 0, row.Text, "[" & FormatTimestamp(row.StartMs) & "]" & row.Text))
        Next
        Try
            File.WriteAllText(_lyricsFile, String.Join(vbCrLf, lines), Encoding.UTF8)
        Catch ex As Exception
            MessageBox.Show(Me, "保存失败：" & ex.Message, "自动保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub dgvLyrics_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvLyrics.CellValueChanged
        If e.RowIndex < 0 OrElse e.RowIndex >= _rows.Count Then Return
        Dim row = _rows(e.RowIndex)
        Select Case dgvLyrics.Columns(e.ColumnIndex).Name
            Case "colTime"
                Dim ms As Integer = 0
                ' Time that fails to parse leaves StartMs as it was, and the check below puts the
                ' previous formatted value back in the cell.
                If TryParseTimestamp(Convert.ToString(dgvLyrics.Rows(e.RowIndex).Cells(e.ColumnIndex).Value), ms) Then
                    row.StartMs = ms
                End If
                ' Setting the value raises this event again, so it is written back only when the
                ' normalised text differs.
                Dim shown As String = FormatTimestamp(row.StartMs)
                If Convert.ToString(dgvLyrics.Rows(e.RowIndex).Cells(e.ColumnIndex).Value) <> shown Then dgvLyrics.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = shown
            Case "colLyricText"
                row.Text = Convert.ToString(dgvLyrics.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)
        End Select
        SaveLyrics()
    End Sub

    ''' <summary>
    ''' Trims whitespace and brackets first, so "[01:02.03]" and "01:02.03" are both accepted.
    ''' </summary>
    Private Function TryParseTimestamp(value As String, ByRef ms As Integer) As Boolean
        ms = -1
        Return LyricsParser.TryParseTime(value.Trim().Trim("["c, "]"c), ms)
    End Function

    ''' <summary>
    ''' Minutes are not wrapped at 60 and centiseconds are truncated: 3725430 ms shows as
    ''' "62:05.43". Negative values show the placeholder.
    ''' </summary>
    Private Function FormatTimestamp(ms As Integer) As String
        If ms < 0 Then Return "--:--.--"
        Dim ts As TimeSpan = TimeSpan.FromMilliseconds(ms)
        Return $"{CInt(Math.Floor(ts.TotalMinutes)):00}:{ts.Seconds:00}.{ts.Milliseconds \ 10:00}"
    End Function

    ''' <summary>
    ''' Cancels recognition, kills whisper if it is running, stops the timer and disposes the
    ''' playback chain.
    ''' </summary>
    Private Sub LyricSyncForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        _isClosing = True
        ' The token is checked by the conversion loop and before the worker starts; a running
        ' whisper process is ended only by the Kill below.
        _recognitionCts.Cancel()

        If _recognitionProcess IsNot Nothing Then
            Try
                If Not _recognitionProcess.HasExited Then
                    _recognitionProcess.Kill()
                End If
            Catch
            End Try
            _recognitionProcess.Dispose()
            _recognitionProcess = Nothing
        End If

        If _positionTimer IsNot Nothing Then _positionTimer.Stop()
        If _metering IsNot Nothing Then RemoveHandler _metering.StreamVolume, AddressOf OnMeteringStreamVolume
        If _pitchShifter IsNot Nothing Then _pitchShifter.Dispose()
        _pitchShifter = Nothing
        _volumeProvider = Nothing
        _spectrum = Nothing
        _metering = Nothing
        If _waveOut IsNot Nothing Then _waveOut.Dispose()
        If _reader IsNot Nothing Then _reader.Dispose()
        ' Cleared so that grid events raised while the form is disposed do not seek the closed
        ' reader.
        _reader = Nothing
    End Sub

    ''' <summary>
    ''' Checks that the audio, a model, whisper-cli and OpenCC are present, then runs recognition on
    ''' the thread pool and applies the results on the UI thread after the await. After closing has
    ''' cancelled the token, the button does nothing.
    ''' </summary>
    Private Async Sub btnAutoSync_Click(sender As Object, e As EventArgs) Handles btnAutoSync.Click
        If _isClosing OrElse _recognitionCts.IsCancellationRequested OrElse String.IsNullOrWhiteSpace(_audioFile) OrElse Not File.Exists(_audioFile) Then Return
        Dim whisperRoot As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tools", "whisper")
        Dim whisperExe As String = Path.Combine(whisperRoot, "whisper-cli.exe")
        If ComboBox1.SelectedItem Is Nothing Then
            MessageBox.Show(Me, "未找到任何模型。请将 *.bin 或 *.gguf 模型放入 tools\whisper\models。", "自动识别时间码", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim modelPath As String = Path.Combine(whisperRoot, "models", ComboBox1.SelectedItem.ToString())
        If Not File.Exists(whisperExe) OrElse Not File.Exists(modelPath) Then
            MessageBox.Show(Me, "whisper-cli.exe 或所选模型缺失，请确认 tools\whisper 目录。", "自动识别时间码", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim openccRoot As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tools", "opencc")
        Dim openccDir As String = Path.Combine(openccRoot, "zidian")
        Dim openccExe As String = Path.Combine(openccRoot, "opencc.exe")
        Dim t2sConfig As String = Path.Combine(openccDir, "t2s.json")
        If Not File.Exists(openccExe) OrElse Not File.Exists(t2sConfig) Then
            MessageBox.Show(Me, "未找到 OpenCC。请将 opencc.exe 放入 tools\\opencc，并将 t2s.json 及其词典文件放入 tools\\opencc\\zidian。", "自动识别时间码", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        btnAutoSync.Enabled = False
        lblAutoSyncStatus.Text = "正在转换音频..."

        ' Each run gets its own temp folder, which the Finally block deletes along with the WAV
        ' and SRT inside it.
        Dim tempDir As String = Path.Combine(Path.GetTempPath(), "GaltaTec_Whisper_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tempDir)
        ' Progress objects made on the UI thread run their callbacks there, so the worker can
        ' report to the label.
        Dim waveProgress As New Progress(Of Integer)(AddressOf OnWaveConversionProgress)
        Dim statusProgress As New Progress(Of String)(AddressOf OnAutoSyncStatus)
        Try
            Dim segments As List(Of WhisperSegment) = Await Task.Run(
                Function() RunWhisperRecognition(whisperExe, modelPath, tempDir, waveProgress, statusProgress, _recognitionCts.Token),
                _recognitionCts.Token)

            ' The form may have closed during the await, in which case the results are dropped.
            If _isClosing OrElse Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            lblAutoSyncStatus.Text = "正在匹配歌词..."
            TextBox1.Text = BuildRecognitionText(segments)
            ApplyRecognition(segments)
            lblAutoSyncStatus.Text = "识别完成：已自动填入 " & segments.Count.ToString() & " 个语音片段，请试听校正。"
        Catch ex As OperationCanceledException
            ' Form closing or user cancelled.
        Catch ex As Exception
            If _isClosing OrElse Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            lblAutoSyncStatus.Text = "自动识别失败。"
            MessageBox.Show(Me, ex.Message, "自动识别时间码", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on every exit path, including cancellation and the early returns above.
            btnAutoSync.Enabled = True
            Try
                If Directory.Exists(tempDir) Then Directory.Delete(tempDir, True)
            Catch
            End Try
        End Try
    End Sub

    Private Sub OnWaveConversionProgress(percent As Integer)
        ' Clamps to 0 to 100 before display.
        Dim normalizedPercent As Integer = Math.Min(100, Math.Max(0, percent))
        lblAutoSyncStatus.Text = "正在转换音频：" & normalizedPercent.ToString() & "%"
    End Sub

    Private Sub OnAutoSyncStatus(status As String)
        lblAutoSyncStatus.Text = status
    End Sub

    ''' <summary>
    ''' Reads the duration (0 if the file cannot be opened), resets the waveform, and picks 4 peaks
    ''' per pixel of width clamped to 120 to 2000: width 300 gives 1200, width 20 gives 120. Batches
    ''' are applied on the UI thread only while their generation and file are still current.
    ''' </summary>
    Private Async Sub LoadWaveformAsync()
        Dim gen As Integer
        If Not String.IsNullOrWhiteSpace(_audioFile) AndAlso File.Exists(_audioFile) Then
            Dim audioFile As String = _audioFile
            Dim fileDuration As Double
            Try
                Using reader As New NAudio.Wave.AudioFileReader(audioFile)
                    fileDuration = reader.TotalTime.TotalSeconds
                End Using
            Catch
                fileDuration = 0
            End Try

            WaveformControl1.Reset()
            WaveformControl1.SetTotalDuration(fileDuration)
            WaveformControl1.SetLoading(True)
            Dim peakCount As Integer = Math.Min(2000, Math.Max(120, WaveformControl1.Width * 4))
            ' Incremented atomically, and this load's number is captured in gen for the batch
            ' callbacks to compare.
            gen = System.Threading.Interlocked.Increment(_waveformGen)

            WaveformControl1.BeginIncrementalPeaks(peakCount, audioFile)

            ' 后台线程逐步算峰值，通过 callback 分批推到 UI
            Await Task.Run(Sub()
                               ComputeWaveformPeaksIncremental(audioFile, peakCount,
                                   Sub(startIndex As Integer, values As Single(), isFinished As Boolean)
                                       ' BeginInvoke queues the batch on the UI thread without
                                       ' making the worker wait; nothing is posted once the form
                                       ' is disposed.
                                       If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                                           Me.BeginInvoke(New Action(Sub()
                                                                         ' 代龄不匹或者音频已经切换（或这个是上一首歌的残留封包），立即停止注入，防止波形漂移
                                                                         If gen <> _waveformGen OrElse _audioFile <> audioFile Then Return

                                                                         If values IsNot Nothing AndAlso values.Length > 0 Then
                                                                             WaveformControl1.AppendPeaks(startIndex, values)
                                                                         End If
                                                                         If isFinished Then
                                                                             WaveformControl1.FinishIncrementalPeaks()
                                                                         End If
                                                                     End Sub))
                                       End If
                                   End Sub)
                           End Sub)
        End If
    End Sub

End Class
