' Holds the objects and state for one playback channel, and CloseAll releases them. CloseAll first
' detaches the stop handler from the output device and then stops and disposes the device. After
' that it disposes the reader and the pitch shifter and clears every audio reference, so the
' record can be loaded again.
Imports NAudio.Wave
Imports System.Windows.Forms
''' <summary>
''' 儲存單一播放頻道的狀態與資源
''' </summary>
Public Class PlayerInfo
    Public Reader As WaveStream = Nothing
    Public Metering As NAudio.Wave.SampleProviders.MeteringSampleProvider = Nothing
    Public VolumeProvider As NAudio.Wave.SampleProviders.VolumeSampleProvider = Nothing   ' Mixer 輸入端的音量控制
    Public PitchShifter As RubberBandSampleProvider = Nothing     ' 變速器（播放時讀取）
    Public Equalizer As EqualizerSampleProvider = Nothing         ' 每頻道獨立 EQ
    Public Spectrum As SpectrumCaptureProvider = Nothing          ' 頻譜擷取代理
    Public WaveOut As WaveOutEvent = Nothing
    Public Item As SoundItem = Nothing
    Public Button As Button = Nothing
    Public IsPaused As Boolean = False
    Public IsStopped As Boolean = False
    Public PausedAt As Long = 0
    Public ChannelCount As Integer = 0
    Public LeftPeak As Single = 0
    Public RightPeak As Single = 0
    ' 載入時快取的 A-B 秒數
    Public StartSec As Double = 0
    Public EndSec As Double = -1
    Friend WaveOutHandler As EventHandler(Of StoppedEventArgs) = Nothing
    Friend WaveOutGeneration As Integer = 0
    Public SmoothPosAnchor As Double = 0
    Public SmoothPosSW As New System.Diagnostics.Stopwatch()
    Public SmoothPosPrevRaw As Double = -1
    Public LastMtcQuarter As Long = -1
    Public MtcFullFrameSent As Boolean = False
    Public Sub CloseAll()
        Try
            If WaveOut IsNot Nothing Then
                If WaveOutHandler IsNot Nothing Then
                    ' The handler is detached before Stop, so the PlaybackStopped event raised by
                    ' an intentional stop is not delivered to it.
                    RemoveHandler WaveOut.PlaybackStopped, WaveOutHandler
                    WaveOutHandler = Nothing
                End If
                WaveOut.Stop()
                WaveOut.Dispose()
            End If
        Catch
        End Try
        ' Each disposal sits in its own Try, so a failure in one does not prevent the others from
        ' running.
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
        ' The equalizer, metering, volume and spectrum providers hold no resources of their own
        ' here; they are only dereferenced, not disposed.
        Equalizer = Nothing
        WaveOut = Nothing
        Metering = Nothing
        VolumeProvider = Nothing
        PitchShifter = Nothing
        Spectrum = Nothing
        Reader = Nothing
    End Sub
End Class
