' Stand-in for the sound card (NAudio.WinMM's WaveOut / WaveOutEvent call winmm.dll, which Mono on
' Linux lacks). One output device; WaveOutEvent pulls its provider on its own thread at the
' format's real-time rate and discards the samples, so positions, meters and end-of-play events
' behave as with a device. WaveFormatConversionStream (ACM codecs) is Windows-only and refuses.
Imports System
Imports System.Diagnostics
Imports System.Threading

Namespace NAudio.Wave

    Public Class WaveOutCapabilities
        Public ReadOnly Property ProductName As String
        Public ReadOnly Property Channels As Integer

        Friend Sub New(productName As String, channels As Integer)
            Me.ProductName = productName
            Me.Channels = channels
        End Sub
    End Class

    Public Class WaveOut
        Public Shared ReadOnly Property DeviceCount As Integer
            Get
                Return 1
            End Get
        End Property

        Public Shared Function GetCapabilities(devNumber As Integer) As WaveOutCapabilities
            If devNumber < -1 OrElse devNumber >= DeviceCount Then Throw New ArgumentOutOfRangeException(NameOf(devNumber))
            Return New WaveOutCapabilities("Stand-in Output", 2)
        End Function
    End Class

    Public Class WaveOutEvent
        Implements IWavePlayer

        Private ReadOnly _syncContext As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly _gate As New Object()
        Private _provider As IWaveProvider
        Private _state As PlaybackState = PlaybackState.Stopped
        Private _thread As Thread

        Public Property DeviceNumber As Integer = -1
        Public Property DesiredLatency As Integer = 300
        Public Property NumberOfBuffers As Integer = 2

        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped

        Public Property Volume As Single = 1.0F Implements IWavePlayer.Volume

        Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
            Get
                Return _state
            End Get
        End Property

        Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
            Get
                Return _provider?.WaveFormat
            End Get
        End Property

        Public Sub Init(waveProvider As IWaveProvider) Implements IWavePlayer.Init
            If _state <> PlaybackState.Stopped Then Throw New InvalidOperationException("Can't re-initialize during playback")
            _provider = waveProvider
        End Sub

        Public Sub Play() Implements IWavePlayer.Play
            If _provider Is Nothing Then Throw New InvalidOperationException("Must call Init first")
            SyncLock _gate
                If _state = PlaybackState.Playing Then Return
                _state = PlaybackState.Playing
                Monitor.PulseAll(_gate)
                If _thread Is Nothing Then
                    _thread = New Thread(AddressOf PlaybackThread) With {.IsBackground = True, .Name = "WaveOutEvent"}
                    _thread.Start()
                End If
            End SyncLock
        End Sub

        Public Sub Pause() Implements IWavePlayer.Pause
            SyncLock _gate
                If _state = PlaybackState.Playing Then _state = PlaybackState.Paused
            End SyncLock
        End Sub

        Public Sub [Stop]() Implements IWavePlayer.Stop
            SyncLock _gate
                _state = PlaybackState.Stopped
                _thread = Nothing
                Monitor.PulseAll(_gate)
            End SyncLock
        End Sub

        ' Reads DesiredLatency/NumberOfBuffers worth of audio at a time and keeps at most
        ' DesiredLatency of it ahead of the wall clock, as a device's queued buffers would. It waits
        ' on the gate, so Stop, Pause and Play wake it at once and a stop is reported right away.
        Private Sub PlaybackThread()
            Dim ex As Exception = Nothing
            Try
                Dim fmt = _provider.WaveFormat
                Dim chunkMs = Math.Max(10, DesiredLatency \ Math.Max(1, NumberOfBuffers))
                Dim chunk = Math.Max(fmt.BlockAlign, fmt.ConvertLatencyToByteSize(chunkMs))
                Dim buffer(chunk - 1) As Byte
                Dim clock As New Stopwatch()
                Dim playedMs As Double = 0
                Do
                    SyncLock _gate
                        While _state = PlaybackState.Paused
                            clock.Stop()
                            Monitor.Wait(_gate)
                        End While
                        If _thread IsNot Thread.CurrentThread Then Exit Do
                        clock.Start()
                        Dim ahead = playedMs - clock.Elapsed.TotalMilliseconds
                        If ahead > DesiredLatency Then
                            Monitor.Wait(_gate, CInt(Math.Min(ahead - DesiredLatency, chunkMs)) + 1)
                            Continue Do
                        End If
                    End SyncLock
                    Dim read = _provider.Read(buffer, 0, chunk)
                    If read <= 0 Then
                        ' Let the queued audio "play out" before reporting the end.
                        SyncLock _gate
                            Dim rest = playedMs - clock.Elapsed.TotalMilliseconds
                            While rest > 0 AndAlso _thread Is Thread.CurrentThread
                                Monitor.Wait(_gate, CInt(rest) + 1)
                                rest = playedMs - clock.Elapsed.TotalMilliseconds
                            End While
                        End SyncLock
                        Exit Do
                    End If
                    playedMs += read * 1000.0 / fmt.AverageBytesPerSecond
                Loop
            Catch e As Exception
                ex = e
            End Try
            ' The end is reported on the creating thread's context before the state turns to
            ' Stopped, so the program's stop handler runs before anything polling the state.
            Dim args As New StoppedEventArgs(ex)
            If _syncContext Is Nothing Then
                RaiseEvent PlaybackStopped(Me, args)
            Else
                _syncContext.Send(Sub(state) RaiseEvent PlaybackStopped(Me, args), Nothing)
            End If
            SyncLock _gate
                If _thread Is Thread.CurrentThread Then
                    _state = PlaybackState.Stopped
                    _thread = Nothing
                End If
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

    ''' <summary>ACM conversion is Windows-only; AudioFileReader refers to it for compressed WAV.</summary>
    Public Class WaveFormatConversionStream
        Inherits WaveStream

        Public Sub New(targetFormat As WaveFormat, sourceStream As WaveStream)
            Throw New NotSupportedException("ACM codecs are not available on this system")
        End Sub

        Public Shared Function CreatePcmStream(sourceStream As WaveStream) As WaveStream
            Throw New NotSupportedException("ACM codecs are not available on this system")
        End Function

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
