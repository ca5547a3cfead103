' A pass-through provider that returns the source's samples unchanged while downmixing each frame
' to mono into a 512-sample ring buffer. After every 512 new mono samples it takes a Hann-windowed
' FFT through SimpleFFT. It groups the bins into 32 log-spaced bars, maps each bar to a 0–100
' level and smooths the levels. It then raises SpectrumUpdated with a copy of them. The ring
' buffer and write position are shared under _bufLock, and the event is raised on whichever thread
' called Read.
Imports NAudio.Wave

''' <summary>
''' FFT 頻譜擷取代理。
''' 每 512 取樣執行一次 FFT，算出 32 根 spectrum bar 的對數分頻能量，
''' 以 SpectrumUpdatedEventArgs 通知前端，頻率為由低至高。
''' </summary>
Public Class SpectrumCaptureProvider
    Implements ISampleProvider

    Private _source As ISampleProvider
    Private _buffer As Single()
    Private _writePos As Integer = 0
    Private _filled As Integer = 0   ' 已寫入過的樣本數（最多 FFT_SIZE）
    Private _sinceLastFft As Integer = 0
    Private _bufLock As New Object()

    Private Const FFT_SIZE As Integer = 512
    Private Const BAR_COUNT As Integer = 32

    Private _smoothedDb As Single()
    Private Const SMOOTH_ATTACK As Single = 0.85F   ' 上升很快
    Private Const SMOOTH_DECAY As Single = 0.85F    ' 下降也快

    Public Event SpectrumUpdated As EventHandler(Of SpectrumUpdatedEventArgs)

    Public Sub New(source As ISampleProvider)
        _source = source
        _buffer = New Single(FFT_SIZE - 1) {}
        _smoothedDb = New Single(BAR_COUNT - 1) {}
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _source.WaveFormat
        End Get
    End Property

#Region "Read – 被動攔截數據，不修改"
    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer _
        Implements ISampleProvider.Read
        Dim samplesRead As Integer = _source.Read(buffer, offset, count)
        If samplesRead <= 0 Then Return samplesRead

        Dim channels As Integer = _source.WaveFormat.Channels

        ' 將取到的樣本寫入 FFT ring buffer（取平均值做 mono）
        SyncLock _bufLock
            ' Stepping by the channel count visits one frame per iteration, so 1024 stereo samples
            ' yield 512 mono values.
            For i As Integer = 0 To samplesRead - 1 Step channels
                Dim mono As Single = 0
                If channels = 1 Then
                    mono = buffer(offset + i)
                Else
                    Dim sum As Single = 0
                    For c As Integer = 0 To channels - 1
                        sum += buffer(offset + i + c)
                    Next
                    ' The mono value is the plain average of the channels, so left 0.4 and right
                    ' 0.2 give 0.3.
                    mono = sum / channels
                End If

                _buffer(_writePos) = mono
                _writePos = (_writePos + 1) Mod FFT_SIZE
                If _filled < FFT_SIZE Then _filled += 1
                _sinceLastFft += 1
            Next
        End SyncLock

        ' At most one FFT runs per Read, and the counter resets to 0 rather than carrying over. A
        ' Read of 700 frames therefore triggers one FFT, and the remaining 188 frames do not count
        ' toward the next one.
        If _sinceLastFft >= FFT_SIZE Then
            _sinceLastFft = 0
            ComputeAndPublish()
        End If

        Return samplesRead
    End Function
#End Region

#Region "ComputeAndPublish – 執行 FFT 並發佈頻譜"
    Private Sub ComputeAndPublish()
        ' 複製 ring buffer（依時間順序，最舊的在前）
        Dim snapshot As Single() = New Single(FFT_SIZE - 1) {}
        SyncLock _bufLock
            ' _writePos is the next slot to be overwritten, which once the ring has wrapped holds
            ' the oldest sample.
            Dim startIdx As Integer = _writePos  '最舊的樣本位置
            For i As Integer = 0 To FFT_SIZE - 1
                snapshot(i) = _buffer((startIdx + i) Mod FFT_SIZE)
            Next
        End SyncLock

        ' 套用 Hann window
        For i As Integer = 0 To FFT_SIZE - 1
            ' Dividing by FFT_SIZE - 1 makes the window exactly 0 at i = 0 and at i = 511.
            Dim win As Double = 0.5 * (1 - Math.Cos(2 * Math.PI * i / (FFT_SIZE - 1)))
            snapshot(i) = CSng(snapshot(i) * win)
        Next

        ' 執行 FFT
        Dim re As Double() = New Double(FFT_SIZE \ 2 - 1) {}
        Dim im As Double() = New Double(FFT_SIZE \ 2 - 1) {}
        SimpleFFT.Compute(snapshot, re, im)

        ' 計算每個 bar 的對數頻率 bucket 範圍與能量
        Dim rawBars As Single() = New Single(BAR_COUNT - 1) {}
        Dim halfSize As Integer = re.Length

        For bar As Integer = 0 To BAR_COUNT - 1
            Dim t0 As Double = bar / CDbl(BAR_COUNT)
            Dim t1 As Double = (bar + 1) / CDbl(BAR_COUNT)
            ' 對數映射（以 bin index 為底，平滑分配）
            Dim fLow As Double = Math.Pow(10, t0 * Math.Log10(halfSize))
            Dim fHigh As Double = Math.Pow(10, t1 * Math.Log10(halfSize))
            Dim iLow As Integer = CInt(Math.Floor(fLow))
            Dim iHigh As Integer = CInt(Math.Ceiling(fHigh))
            ' Bin 0, the DC term, is always skipped.
            If iLow < 1 Then iLow = 1
            If iHigh > halfSize Then iHigh = halfSize
            ' Every bar reads at least one bin.
            If iHigh <= iLow Then iHigh = iLow + 1

            Dim maxMag As Double = 0
            For k As Integer = iLow To iHigh - 1
                Dim mag As Double = Math.Sqrt(re(k) * re(k) + im(k) * im(k))
                If mag > maxMag Then maxMag = mag
            Next

            ' 換算為 dB 再正規化到 0~100
            ' 假設最大幅度典型 1.0，用 halfSize 當係數對應
            Dim magNorm As Double = maxMag / (FFT_SIZE \ 2)

            ' This floor keeps Log10 away from zero; the resulting -180 dB is later clamped to
            ' level 0.
            If magNorm < 0.000000001 Then magNorm = 0.000000001

            Dim db As Double = 20 * Math.Log10(magNorm)
            ' -80 dB → 0%  ~  0 dB → 100%（多數控制室音樂的 rms 不太會超過 0 dBFS）
            Dim level As Single = CSng(((db + 80) / 80) * 100)
            If level < 0 Then level = 0
            If level > 100 Then level = 100

            rawBars(bar) = level
        Next

        ' 簡單 attack/decay 平滑
        For j As Integer = 0 To BAR_COUNT - 1
            ' Attack and decay are both 0.85, so either branch computes 0.15 × old + 0.85 × raw.
            ' For example, an old value of 50 and a raw value of 90 give 84.
            If rawBars(j) > _smoothedDb(j) Then
                _smoothedDb(j) = _smoothedDb(j) * (1 - SMOOTH_ATTACK) + rawBars(j) * SMOOTH_ATTACK
            Else
                _smoothedDb(j) = _smoothedDb(j) * (1 - SMOOTH_DECAY) + rawBars(j) * SMOOTH_DECAY
            End If
        Next

        ' 複製一份給前端（避免被背景執行緒改動）
        Dim output As Single() = New Single(BAR_COUNT - 1) {}
        Array.Copy(_smoothedDb, output, BAR_COUNT)
        RaiseEvent SpectrumUpdated(Me, New SpectrumUpdatedEventArgs(output))
    End Sub
#End Region

End Class

Public Class SpectrumUpdatedEventArgs
    Inherits EventArgs
    Public Levels As Single()
    Public Sub New(levels As Single())
        Me.Levels = levels
    End Sub
End Class

''' <summary>
''' 最簡單的 Cooley-Tukey radix-2 FFT（整數長度，2 的冪次方）。
''' </summary>
Public Module SimpleFFT
    ''' <summary>
    ''' An in-place iterative radix-2 transform that returns only the first n/2 complex bins. An
    ''' empty input or a length that is not a power of two returns without touching re or im.
    ''' </summary>
    Public Sub Compute(samples() As Single, ByRef re() As Double, ByRef im() As Double)
        Dim n As Integer = samples.Length
        If n = 0 OrElse (n And (n - 1)) <> 0 Then Return

        Dim half As Integer = n \ 2
        ' re and im are replaced only when their length is not exactly n/2.
        If re Is Nothing OrElse re.Length <> half Then re = New Double(half - 1) {}
        If im Is Nothing OrElse im.Length <> half Then im = New Double(half - 1) {}

        ' interleaved real/imag
        Dim z() As Double = New Double(n * 2 - 1) {}
        For i As Integer = 0 To n - 1
            z(2 * i) = samples(i)
            z(2 * i + 1) = 0
        Next

        ' bit reversal
        Dim j As Integer = 0
        ' This loop applies the bit-reversal permutation, with j tracking the bit-reversed index
        ' of i. For n = 8 it swaps 1 with 4 and 3 with 6.
        For i As Integer = 0 To n - 2
            If i < j Then
                Dim tr As Double = z(2 * i)
                Dim ti As Double = z(2 * i + 1)
                z(2 * i) = z(2 * j)
                z(2 * i + 1) = z(2 * j + 1)
                z(2 * j) = tr
                z(2 * j + 1) = ti
            End If
            Dim m As Integer = n \ 2
            While m >= 1 AndAlso j >= m
                j -= m
                m \= 2
            End While
            j += m
        Next

        ' DFT
        Dim ln2 As Integer = 1
        ' Each pass merges blocks of size ln2 into blocks of size 2 × ln2. The twiddle starts at 1
        ' and is rotated by -π/ln2 through a complex multiply after each butterfly.
        Do While ln2 < n
            Dim len2 As Integer = ln2 * 2
            Dim ang As Double = -Math.PI / ln2
            Dim cos0 As Double = Math.Cos(ang)
            Dim sin0 As Double = Math.Sin(ang)

            For k As Integer = 0 To n - 1 Step len2
                Dim wr As Double = 1
                Dim wi As Double = 0
                For l2 As Integer = 0 To ln2 - 1
                    Dim iE As Integer = 2 * (k + l2)
                    Dim iO As Integer = 2 * (k + l2 + ln2)
                    Dim yr As Double = wr * z(iO) - wi * z(iO + 1)
                    Dim yi As Double = wr * z(iO + 1) + wi * z(iO)
                    ' This is the butterfly step: the odd slot becomes even − w·odd and the even
                    ' slot becomes even + w·odd.
                    z(iO) = z(iE) - yr
                    z(iO + 1) = z(iE + 1) - yi
                    z(iE) = z(iE) + yr
                    z(iE + 1) = z(iE + 1) + yi
                    Dim nwr As Double = wr * cos0 - wi * sin0
                    Dim nwi As Double = wr * sin0 + wi * cos0
                    wr = nwr
                    wi = nwi
                Next
            Next
            ln2 *= 2
        Loop

        ' For real input the upper half of the spectrum mirrors the lower half, so only the first
        ' half is copied out.
        For i As Integer = 0 To half - 1
            re(i) = z(2 * i)
            im(i) = z(2 * i + 1)
        Next
    End Sub
End Module
