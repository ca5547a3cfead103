' Wraps a source provider and passes every returned sample through a cascade of 32 biquad filters,
' keeping a separate filter per band and channel. A gain change never retunes a filter in place;
' it builds a new one for that band, and ResetAll rebuilds every band flat. The gain array, the
' filter table and the bypass flag are shared by the control calls and the audio Read thread, and
' all of them are guarded by _lock.
Imports NAudio.Wave
Imports NAudio.Dsp

''' <summary>
''' 控制室級 32 頻段參數 EQ。
''' 20 Hz ~ 20 kHz（約 1/3 倍頻程間距），±12 dB。
''' 使用 NAudio.Dsp.BiQuadFilter（PeakingEQ / LowShelf / HighShelf）。
''' </summary>
Public Class EqualizerSampleProvider
    Implements ISampleProvider

    Public Const BandCount As Integer = 32
    Private ReadOnly _source As ISampleProvider
    Private ReadOnly _lock As New Object()
    ''' <summary>
    ''' Indexed as band, then channel, because a biquad keeps per-stream history and one filter
    ''' cannot serve interleaved channels.
    ''' </summary>
    Private _bands As BiQuadFilter()()   ' [band][channel]
    Private _gains As Single() = New Single(BandCount - 1) {}
    Private _bypassed As Boolean = False

    ''' <summary>
    ''' 32 頻段中心頻率 (Hz)：20Hz ~ 20kHz，約 1/3 倍頻程間距
    ''' </summary>
    Public Shared ReadOnly BandFreqs As Single() = New Single() _
    {20, 25, 31.5F, 40, 50, 63, 80, 100, 125, 160, 200, 250, 315, 400, 500, 630, 800,
     1000, 1250, 1600, 2000, 2500, 3150, 4000, 5000, 6300, 8000, 10000, 12500, 16000,
     18000, 20000}
    Public Const MaxGainDb As Single = 12.0F

    Public Sub New(source As ISampleProvider)
        _source = source
        ReDim _bands(BandCount - 1)
        For i As Integer = 0 To BandCount - 1
            ' Channel count and sample rate are read from the source when the filters are built,
            ' so each band gets exactly one filter per channel.
            _bands(i) = New BiQuadFilter(_source.WaveFormat.Channels - 1) {}
            For ch As Integer = 0 To _source.WaveFormat.Channels - 1
                _bands(i)(ch) = CreateFilter(i, _source.WaveFormat.SampleRate, 0)
            Next
        Next
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _source.WaveFormat
        End Get
    End Property

    Public Property IsBypassed As Boolean
        Get
            SyncLock _lock : Return _bypassed : End SyncLock
        End Get
        Set(v As Boolean)
            SyncLock _lock : _bypassed = v : End SyncLock
        End Set
    End Property

#Region "建立單一頻段濾波器"
    Private Shared Function CreateFilter(band As Integer, sampleRate As Integer, gainDb As Single) As BiQuadFilter
        Dim freq As Single = BandFreqs(band)
        ' Four bands (20, 25, 31.5 and 40 Hz) become low shelves and three (16, 18 and 20 kHz)
        ' become high shelves. The remaining 25 bands become peaking filters.
        If freq <= 40 Then
            Return BiQuadFilter.LowShelf(sampleRate, freq, 1.0F, gainDb)
        ElseIf freq >= 16000 Then
            Return BiQuadFilter.HighShelf(sampleRate, freq, 1.0F, gainDb)
        Else
            ' Q = 1.2 適度窄化，避免相鄰頻段互相污染
            Return BiQuadFilter.PeakingEQ(sampleRate, freq, 1.2F, gainDb)
        End If
    End Function
    Private Shared Function DbToLinear(db As Single) As Single
        Return CSng(10 ^ (db / 20.0))
    End Function
#End Region

#Region "設定單一頻段增益"
    Public Sub SetBandGain(band As Integer, gainDb As Single)
        If band < 0 OrElse band >= BandCount Then Return
        ' The gain is clamped to ±12 dB, so a request of 15 is stored as 12 and -20 is stored as
        ' -12.
        gainDb = Math.Max(-MaxGainDb, Math.Min(MaxGainDb, gainDb))
        SyncLock _lock
            _gains(band) = gainDb
            For ch As Integer = 0 To _bands(band).Length - 1
                If _bands(band)(ch) IsNot Nothing Then
                    ' The replacement filter starts with empty history, so the band's earlier
                    ' state is dropped at the next Read.
                    _bands(band)(ch) = CreateFilter(band, _source.WaveFormat.SampleRate, gainDb)
                End If
            Next
        End SyncLock
    End Sub

    Public Function GetBandGain(band As Integer) As Single
        ' An out-of-range band reports 0 dB, the same value as a flat band.
        If band < 0 OrElse band >= BandCount Then Return 0
        SyncLock _lock : Return _gains(band) : End SyncLock
    End Function
#End Region

#Region "重置所有頻段為 0 dB"
    Public Sub ResetAll()
        SyncLock _lock
            For i As Integer = 0 To BandCount - 1
                _gains(i) = 0
                For ch As Integer = 0 To _bands(i).Length - 1
                    _bands(i)(ch) = CreateFilter(i, _source.WaveFormat.SampleRate, 0)
                Next
            Next
        End SyncLock
    End Sub
#End Region

#Region "讀取音訊（套用 EQ）"
    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        ' The source is read before the lock is taken, so a slow source read does not stall gain
        ' changes.
        Dim samplesRead As Integer = _source.Read(buffer, offset, count)
        SyncLock _lock
            ' While bypassed, the filters are not run and keep their old history until filtering
            ' resumes.
            If _bypassed Then Return samplesRead
            Dim channels As Integer = _source.WaveFormat.Channels
            For i As Integer = offset To offset + samplesRead - 1
                Dim sample As Single = buffer(i)
                ' The channel is derived from the position relative to offset, so offset must fall
                ' on a frame boundary. For stereo, i - offset = 5 gives channel 1.
                Dim ch As Integer = (i - offset) Mod channels
                For b As Integer = 0 To BandCount - 1
                    ' The bands run in series, so the total response is the product of all 32
                    ' filters.
                    sample = _bands(b)(ch).Transform(sample)
                Next
                buffer(i) = sample
            Next
        End SyncLock
        Return samplesRead
    End Function
#End Region

End Class
