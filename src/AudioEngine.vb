' Holds the state of one playing sound and the sample-provider stages used in its audio chain.
' SpectrumCaptureProvider passes audio through unchanged while keeping a 512-sample mono ring
' buffer. Every 512 mono frames it windows the buffer, transforms it with SimpleFFT and raises
' SpectrumUpdated with 32 smoothed bar levels on the reading thread. RubberBandSampleProvider
' pulls interleaved source samples, splits them per channel for the RubberBand stretcher, and
' queues the stretched output back in interleaved order. PlayerInfo.CloseAll tears the chain down:
' it detaches the stop handler, stops and disposes the output, then disposes the reader and the
' pitch shifter.
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

' =======================================================================
'   AudioEngine.vb
'   NAudio playback engine: PlayerInfo, spectrum capture (FFT) and
'   real-time pitch / tempo shifting.
' =======================================================================

Public Class PlayerInfo
    Public Reader As WaveStream = Nothing
    Public Metering As MeteringSampleProvider = Nothing
    Public VolumeProvider As VolumeSampleProvider = Nothing
    Public PitchShifter As RubberBandSampleProvider = Nothing
    Public Spectrum As SpectrumCaptureProvider = Nothing
    Public WaveOut As WaveOutEvent = Nothing
    Public Item As SoundItem = Nothing
    Public Button As System.Windows.Forms.Button = Nothing
    Public IsPaused As Boolean = False
    Public IsStopped As Boolean = False
    Public PausedAt As Long = 0
    Public ChannelCount As Integer = 0
    Public LeftPeak As Single = 0
    Public RightPeak As Single = 0
    ' Start / end seconds set by the caller. EndSec = -1 means "play to
    ' the end of the file".
    Public StartSec As Double = 0
    Public EndSec As Double = -1
    ' Tracks the PlaybackStopped event handler so we can unsubscribe it before
    ' calling Stop() to prevent orphaned event callbacks.
    Friend WaveOutHandler As EventHandler(Of StoppedEventArgs) = Nothing
    Friend WaveOutGeneration As Integer = 0
    ' Smoothed-position helper state.
    Public SmoothPosAnchor As Double = 0          ' NAudio-reported seconds at last anchor
    Public SmoothPosSW As New Stopwatch()         ' wall-clock since last anchor
    Public SmoothPosPrevRaw As Double = -1        ' last raw position reading
    ' MTC slave state: last quarter-frame index we emitted, and whether we
    ' sent the full-frame reposition message.
    Public LastMtcQuarter As Long = -1
    Public MtcFullFrameSent As Boolean = False
    ''' <summary>
    ''' Every disposal has its own Try, so a throw from one stage still lets the later stages be
    ''' released. All references are set to Nothing at the end, so a second call does nothing.
    ''' Metering, VolumeProvider and Spectrum are only dropped, not disposed. Item, Button and the
    ''' pause and position fields are left as they are.
    ''' </summary>
    Public Sub CloseAll()
        Try
            If WaveOut IsNot Nothing Then
                If WaveOutHandler IsNot Nothing Then
                    RemoveHandler WaveOut.PlaybackStopped, WaveOutHandler
                    WaveOutHandler = Nothing
                End If
                WaveOut.Stop()
                WaveOut.Dispose()
            End If
        Catch
        End Try
        If Reader IsNot Nothing Then
            Try
                Reader.Dispose()
            Catch
            End Try
        End If
        If PitchShifter IsNot Nothing Then
            Try
                PitchShifter.Dispose()
            Catch
            End Try
        End If
        WaveOut = Nothing
        Metering = Nothing
        VolumeProvider = Nothing
        PitchShifter = Nothing
        Spectrum = Nothing
        Reader = Nothing
    End Sub

End Class

''' <summary>
''' Carries a copy of the bar levels. In this file that is 32 values from 0 to 100, lowest frequency
''' first.
''' </summary>
Public Class SpectrumUpdatedEventArgs
    Inherits EventArgs
    Public Levels As Single()

    Public Sub New(ByVal levels As Single())
        Me.Levels = levels
    End Sub

End Class
Public Class SpectrumCaptureProvider
    Implements NAudio.Wave.ISampleProvider

    ''' <summary>
    ''' The ring buffer is written in Read and copied in ComputeAndPublish, both under _bufLock.
    ''' _writePos always points at the oldest sample once the buffer is full.
    ''' </summary>
    Private _source As NAudio.Wave.ISampleProvider
    Private _buffer As Single()
    Private _writePos As Integer = 0
    Private _filled As Integer = 0
    ''' <summary>
    ''' Counts mono frames since the last transform, so a spectrum is published once per 512 new
    ''' frames. At 44100 Hz that is about 86 updates a second.
    ''' </summary>
    Private _sinceLastFft As Integer = 0
    Private _bufLock As New Object()

    Private Const FFT_SIZE As Integer = 512
    Private Const BAR_COUNT As Integer = 32

    ''' <summary>
    ''' Holds per-bar levels carried between transforms; the smoothing step reads and updates them.
    ''' </summary>
    Private _smoothedDb As Single()

    ''' <summary>
    ''' Both constants are 0.85, so rising and falling bars move at the same rate: each update keeps
    ''' 15% of the old level. With an old level of 0 and a raw level of 100, the bar becomes 85.
    ''' </summary>
    Private Const SMOOTH_ATTACK As Single = 0.85F
    Private Const SMOOTH_DECAY As Single = 0.85F

    Public Event SpectrumUpdated As EventHandler(Of SpectrumUpdatedEventArgs)

    Public Sub New(ByVal source As NAudio.Wave.ISampleProvider)
        _source = source
        _buffer = New Single(FFT_SIZE - 1) {}
        _smoothedDb = New Single(BAR_COUNT - 1) {}
    End Sub

    Public ReadOnly Property WaveFormat As NAudio.Wave.WaveFormat Implements NAudio.Wave.ISampleProvider.WaveFormat
        Get
            Return _source.WaveFormat
        End Get
    End Property

    ''' <summary>
    ''' The caller's buffer is returned unmodified; this stage only observes it. The loop steps one
    ''' frame at a time, so samplesRead is expected to be a whole number of frames. Example: stereo
    ''' with 1024 samples read gives 512 frames, each stored as (L+R)/2.
    ''' </summary>
    Public Function Read(ByVal buffer As Single(), ByVal offset As Integer, ByVal count As Integer) As Integer Implements NAudio.Wave.ISampleProvider.Read
        Dim samplesRead As Integer = _source.Read(buffer, offset, count)
        If samplesRead <= 0 Then Return samplesRead

        Dim channels As Integer = _source.WaveFormat.Channels

        SyncLock _bufLock
            For i As Integer = 0 To samplesRead - 1 Step channels
                Dim mono As Single = 0F
                If channels = 1 Then
                    mono = buffer(offset + i)
                Else
                    Dim sum As Single = 0F
                    For ch As Integer = 0 To channels - 1
                        sum += buffer(offset + i + ch)
                    Next
                    mono = sum / channels
                End If
                _buffer(_writePos) = mono
                _writePos = (_writePos + 1) Mod FFT_SIZE

                If _filled < FFT_SIZE Then _filled += 1
                _sinceLastFft += 1
            Next
        End SyncLock

        If _sinceLastFft >= FFT_SIZE Then
            _sinceLastFft = 0
            ComputeAndPublish()
        End If

        Return samplesRead
    End Function

    ''' <summary>
    ''' Unrolling from _writePos puts the samples in time order, oldest first, before the Hann
    ''' window is applied. The window is 0 at both ends and 1 in the middle.
    ''' </summary>
    Private Sub ComputeAndPublish()
        Dim fftBuf(FFT_SIZE - 1) As Single
        SyncLock _bufLock
            Dim startIdx As Integer = _writePos
            For i As Integer = 0 To FFT_SIZE - 1
                fftBuf(i) = _buffer((startIdx + i) Mod FFT_SIZE)
            Next
        End SyncLock

        For i As Integer = 0 To FFT_SIZE - 1
            Dim w As Double = 0.5 * (1.0 - Math.Cos((2.0 * Math.PI * i) / (FFT_SIZE - 1)))
            fftBuf(i) = CSng(fftBuf(i) * w)
        Next

        ' A real input of 512 samples gives 256 useful bins. Bin k covers k times the sample rate
        ' divided by 512.
        Dim halfSize As Integer = FFT_SIZE \ 2
        Dim re(halfSize - 1) As Double
        Dim im(halfSize - 1) As Double

        SimpleFFT.Compute(fftBuf, re, im)

        Dim rawDb(BAR_COUNT - 1) As Single
        Dim binsCount As Integer = re.Length
        For i As Integer = 0 To BAR_COUNT - 1
            Dim startFrac As Double = i / CDbl(BAR_COUNT)
            Dim endFrac As Double = (i + 1) / CDbl(BAR_COUNT)
            ' Bars are spaced logarithmically over bins 1 to 256: bar i starts at 256^(i/32) =
            ' 2^(i/4). Bar 0 spans 1 to 1.19, which becomes bin 1 only. Bar 31 spans 215.3 to 256,
            ' which becomes bins 215 to 255. At the low end several neighbouring bars round to the
            ' same single bin, and bin 0 (DC) is never used.
            Dim startExact As Double = Math.Pow(10.0, startFrac * Math.Log10(binsCount))
            Dim endExact As Double = Math.Pow(10.0, endFrac * Math.Log10(binsCount))
            Dim startIdx As Integer = CInt(Math.Floor(startExact))
            Dim endIdx As Integer = CInt(Math.Ceiling(endExact))
            If startIdx < 1 Then startIdx = 1
            If endIdx > binsCount Then endIdx = binsCount
            If endIdx <= startIdx Then endIdx = startIdx + 1

            Dim peak As Double = 0
            For bin As Integer = startIdx To endIdx - 1
                Dim mag As Double = Math.Sqrt(re(bin) * re(bin) + im(bin) * im(bin))
                If mag > peak Then peak = mag
            Next

            ' Dividing by 256 scales a full-amplitude sine to roughly 1 before the window's loss.
            ' The floor of 1e-9 bottoms out at -180 dB.
            Dim norm As Double = peak / (FFT_SIZE / 2.0)
            If norm < 0.000000001 Then norm = 0.000000001 ' prevent log10(0)

            Dim db As Double = 20.0 * Math.Log10(norm)
            ' Maps -80..0 dB onto 0..100 and clamps. For example, norm 0.1 gives -20 dB, which
            ' gives (60/80)*100 = 75.
            Dim displayDb As Single = CSng((db + 80.0) / 80.0 * 100.0)
            If displayDb < 0 Then displayDb = 0
            If displayDb > 100 Then displayDb = 100

            rawDb(i) = displayDb
        Next

        For i As Integer = 0 To BAR_COUNT - 1
            If rawDb(i) > _smoothedDb(i) Then
                _smoothedDb(i) = _smoothedDb(i) * (1.0F - SMOOTH_ATTACK) + rawDb(i) * SMOOTH_ATTACK
            Else
                _smoothedDb(i) = _smoothedDb(i) * (1.0F - SMOOTH_DECAY) + rawDb(i) * SMOOTH_DECAY
            End If
        Next

        ' A fresh copy is handed to subscribers so that handlers cannot alter _smoothedDb.
        Dim outLevels(BAR_COUNT - 1) As Single
        Array.Copy(_smoothedDb, outLevels, BAR_COUNT)
        RaiseEvent SpectrumUpdated(Me, New SpectrumUpdatedEventArgs(outLevels))
    End Sub

End Class

Public Module SimpleFFT
    ''' <summary>
    ''' Computes an FFT using simple Cooley-Tukey radix-2.
    ''' Outputs real and imaginary parts for the first half of the spectrum.
    ''' </summary>
    Public Sub Compute(ByVal samples As Single(), ByRef re As Double(), ByRef im As Double())
        ' If the length is not a power of two, the method returns without resizing or writing re
        ' and im, so the caller's arrays keep their previous contents.
        Dim n As Integer = samples.Length
        ' Require power-of-two length
        If n = 0 OrElse (n And (n - 1)) <> 0 Then
            Return
        End If

        Dim halfN As Integer = n \ 2
        ' re and im are ByRef, so arrays of the wrong length are replaced rather than rejected.
        If re Is Nothing OrElse re.Length <> halfN Then ReDim re(halfN - 1)
        If im Is Nothing OrElse im.Length <> halfN Then ReDim im(halfN - 1)

        ' Create interleaved complex arrays for radix-2 FFT
        Dim cr(n * 2 - 1) As Double


        ' Fill input with the samples (windowed by the caller).
        For i As Integer = 0 To n - 1
            ' Each complex value sits at an even index (real part) followed by its imaginary part.
            ' The imaginary part starts at zero because the input is real.
            cr(2 * i) = CDbl(samples(i))
            cr(2 * i + 1) = 0.0
        Next

        ' Bit-reversal permutation
        Dim j As Integer = 0
        ' j holds the bit-reversed value of i, kept by adding one in reversed bit order. For n = 8
        ' this swaps 1 with 4 (001 and 100). Swapping only when i < j stops each pair from being
        ' swapped back. The last index reverses to itself, so the loop stops at n-2.
        For i As Integer = 0 To n - 2
            If i < j Then
                ' swap
                Dim tr = cr(2 * i)
                Dim ti = cr(2 * i + 1)
                cr(2 * i) = cr(2 * j)
                cr(2 * i + 1) = cr(2 * j + 1)
                cr(2 * j) = tr
                cr(2 * j + 1) = ti
            End If
            Dim k As Integer = n \ 2
            Do While k >= 1 AndAlso j >= k
                j -= k
                k \= 2
            Loop
            j += k
        Next

        ' Cooley-Tukey decimation-in-time radix-2 FFT
        Dim m As Integer = 1
        ' m is half the size of the current sub-transform, and it doubles each pass: 1, 2, 4 and
        ' so on up to n/2. The angle -π/m is -2π/(2m), which gives the forward transform.
        Do While m < n
            Dim step2 As Integer = m * 2
            Dim angle As Double = -Math.PI / m
            Dim wr As Double = Math.Cos(angle)
            Dim wi As Double = Math.Sin(angle)
            For k As Integer = 0 To n - 1 Step step2
                Dim curWr As Double = 1.0
                Dim curWi As Double = 0.0
                For t As Integer = 0 To m - 1
                    Dim evenIdx As Integer = 2 * (k + t)
                    Dim oddIdx As Integer = 2 * (k + t + m)
                    Dim tr2 As Double = curWr * cr(oddIdx) - curWi * cr(oddIdx + 1)
                    Dim ti2 As Double = curWr * cr(oddIdx + 1) + curWi * cr(oddIdx)

                    cr(oddIdx) = cr(evenIdx) - tr2
                    cr(oddIdx + 1) = cr(evenIdx + 1) - ti2
                    cr(evenIdx) = cr(evenIdx) + tr2
                    cr(evenIdx + 1) = cr(evenIdx + 1) + ti2

                    ' advance the twiddle factor
                    Dim wrNew As Double = curWr * wr - curWi * wi
                    Dim wiNew As Double = curWr * wi + curWi * wr
                    curWr = wrNew
                    curWi = wiNew
                Next
            Next
            m = step2
        Loop

        ' Output only first half spectrum
        For i As Integer = 0 To halfN - 1
            re(i) = cr(2 * i)
            im(i) = cr(2 * i + 1)
        Next
    End Sub
End Module

Public Class RubberBandSampleProvider
    Implements ISampleProvider
    Implements IDisposable

    Private ReadOnly _source As ISampleProvider
    Private ReadOnly _syncRoot As New Object()
    Private ReadOnly _format As WaveFormat
    Private ReadOnly _channels As Integer

    ''' <summary>
    ''' Per-channel blocks hold up to 4096 input frames and 8192 output frames. _inputInterleaved
    ''' matches the 4096-frame input size, so one source read never exceeds a block.
    ''' </summary>
    Private ReadOnly _input As Single()()
    Private ReadOnly _output As Single()()
    Private ReadOnly _inputInterleaved As Single()
    Private ReadOnly _outputQueue As New Queue(Of Single)(8192)
    Private ReadOnly _stretcher As RubberBand.RubberBandStretcher

    Private _sourceEnded As Boolean
    Private _flushed As Boolean
    Private _pitchScale As Double = 1.0
    Private _tempoScale As Double = 1.0
    Private _isBypassed As Boolean

    Public Sub New(source As ISampleProvider)
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))

        _source = source
        _format = source.WaveFormat
        _channels = _format.Channels

        ReDim _input(_channels - 1)
        ReDim _output(_channels - 1)
        For c = 0 To _channels - 1
            _input(c) = New Single(4095) {}
            _output(c) = New Single(8191) {}
        Next
        _inputInterleaved = New Single(4096 * _channels - 1) {}

        Dim options = RubberBand.RubberBandStretcher.Options.ProcessRealTime _
                  Or RubberBand.RubberBandStretcher.Options.FormantPreserved _
                  Or RubberBand.RubberBandStretcher.Options.PitchHighQuality _
                  Or RubberBand.RubberBandStretcher.Options.ChannelsTogether

        ' The stretcher starts at a time ratio of 1.0 and a pitch scale of 1.0. Real-time mode
        ' lets both be changed while audio is being read.
        _stretcher = New RubberBand.RubberBandStretcher(_format.SampleRate, _channels, options, 1.0, 1.0)
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _format
        End Get
    End Property

    ''' <summary>
    ''' The value is a frequency ratio: 2.0 raises the pitch an octave and 0.5 lowers it an octave.
    ''' Tempo is set separately.
    ''' </summary>
    Public Property PitchScale As Double
        Get
            Return _pitchScale
        End Get
        Set(value As Double)
            SyncLock _syncRoot
                _pitchScale = value
                _stretcher.SetPitchScale(value)
            End SyncLock
        End Set
    End Property

    Public Property TempoScale As Double
        Get
            Return _tempoScale
        End Get
        Set(value As Double)
            SyncLock _syncRoot
                _tempoScale = value
                ' A tempo of 1.25 gives a time ratio of 0.8, so the output is 80% as long and
                ' plays faster.
                _stretcher.SetTimeRatio(1.0 / value)
            End SyncLock
        End Set
    End Property

    Public Property IsBypassed As Boolean
        Get
            Return _isBypassed
        End Get
        Set(value As Boolean)
            ' Changing the bypass state resets the stretcher and clears the queue. Processed audio
            ' still buffered is dropped, and reading resumes from wherever the source now is.
            If _isBypassed <> value Then
                _isBypassed = value
                Reset()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clearing both end flags lets a provider that has already finished produce audio again if its
    ''' source yields more.
    ''' </summary>
    Public Sub Reset()
        SyncLock _syncRoot
            _stretcher.Reset()
            _sourceEnded = False
            _flushed = False
            _outputQueue.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The loop alternates between draining queued output and calling FillOutput until count
    ''' samples are delivered or the stream is fully flushed. It returns fewer than count only at
    ''' the end, and 0 on later calls, which ends playback. A FillOutput call may feed input without
    ''' producing output yet, so the loop simply repeats.
    ''' </summary>
    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        If _isBypassed Then
            Return _source.Read(buffer, offset, count)
        End If

        SyncLock _syncRoot
            Dim totalRead = 0

            While totalRead < count
                While _outputQueue.Count > 0 AndAlso totalRead < count
                    buffer(offset + totalRead) = _outputQueue.Dequeue()
                    totalRead += 1
                End While

                If totalRead >= count Then Exit While
                If _sourceEnded AndAlso _flushed Then Exit While

                FillOutput()

                If _outputQueue.Count = 0 AndAlso _sourceEnded AndAlso _flushed Then Exit While
            End While

            Return totalRead
        End SyncLock
    End Function

    ''' <summary>
    ''' Each call does one step, in priority order: retrieve available output, or send the final
    ''' empty block once the source has ended, or read and feed one more source block.
    ''' </summary>
    Private Sub FillOutput()
        Dim available = _stretcher.Available()

        If available > 0 Then
            Dim toRetrieve = Math.Min(available, _output(0).Length)
            Dim retrieved As Integer = CInt(_stretcher.Retrieve(_output, toRetrieve))
            For i = 0 To retrieved - 1
                For c = 0 To _channels - 1
                    _outputQueue.Enqueue(_output(c)(i))
                Next
            Next
        Else
            If _sourceEnded AndAlso Not _flushed Then
                Dim empty = New Single(_channels - 1)() {}
                For c = 0 To _channels - 1
                    empty(c) = New Single(-1) {}
                Next
                ' Marking this block as final makes the stretcher release its remaining tail.
                ' Without it the last part of the audio would stay inside the stretcher.
                _stretcher.Process(empty, 0, True)
                _flushed = True
            ElseIf Not _sourceEnded Then
                Dim bytesRead = _source.Read(_inputInterleaved, 0, _inputInterleaved.Length)
                If bytesRead <= 0 Then
                    _sourceEnded = True
                    Return
                End If

                ' The source returns an interleaved sample count, so dividing by the channel count
                ' gives frames. For stereo, 8192 samples become 4096 frames.
                Dim samplesRead = bytesRead \ _channels
                If samplesRead <= 0 Then
                    _sourceEnded = True
                    Return
                End If
                For i = 0 To samplesRead - 1
                    For c = 0 To _channels - 1
                        _input(c)(i) = _inputInterleaved(i * _channels + c)
                    Next
                Next

                _stretcher.Process(_input, samplesRead, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the stretcher is released here; the source provider is not disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _syncRoot
            _stretcher.Dispose()
            _outputQueue.Clear()
        End SyncLock
    End Sub
End Class
