Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports NAudio.Wave
Imports RubberBand

''' <summary>Sample provider that pitches audio while preserving the duration of the signal.</summary>
''' <remarks>Uses the RubberBand library.</remarks>
Public Class RubberBandSampleProvider
    Implements ISampleProvider, IDisposable

    Private ReadOnly _source As ISampleProvider
    Private ReadOnly _syncRoot As New Object()
    Private ReadOnly _format As WaveFormat

    Private ReadOnly _channels As Integer

    Private ReadOnly _input As Single()()
    Private ReadOnly _output As Single()()
    Private ReadOnly _inputInterleaved As Single()
    Private ReadOnly _outputQueue As New Queue(Of Single)(8192)

    Private ReadOnly _stretcher As RubberBandStretcher
    Private _sourceEnded As Boolean
    Private _flushed As Boolean

    Private _pitchScale As Double = 1.0
    Private _tempoScale As Double = 1.0
    Private _isBypassed As Boolean

    ''' <summary>Creates a new pitch shifting sample provider.</summary>
    ''' <param name="source">The source audio provider.</param>
    Public Sub New(source As ISampleProvider)
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If

        Me._source = source
        Me._format = source.WaveFormat
        Me._channels = Me._format.Channels

        ' RubberBand takes one array per channel. Input holds 4096 frames, matching the 4096
        ' frames in _inputInterleaved.
        Me._input = New Single(Me._channels - 1)() {}
        Me._output = New Single(Me._channels - 1)() {}
        For i As Integer = 0 To Me._channels - 1
            Me._input(i) = New Single(4095) {}
            ' One Retrieve is capped at 8192 frames.
            Me._output(i) = New Single(8191) {}
        Next

        Me._inputInterleaved = New Single(4096 * Me._channels - 1) {}

        ' ProcessRealTime lets the pitch and time ratios change during playback. ChannelsTogether
        ' processes the channels jointly.
        Dim options = RubberBandStretcher.Options.ProcessRealTime Or RubberBandStretcher.Options.FormantPreserved Or RubberBandStretcher.Options.PitchHighQuality Or RubberBandStretcher.Options.ChannelsTogether
        Me._stretcher = New RubberBandStretcher(CInt(Me._format.SampleRate), Me._channels, options, 1.0, 1.0)
    End Sub

#Region "ISampleProvider implementation"

    ''' <summary>The WaveFormat of this sample provider.</summary>
    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return Me._format
        End Get
    End Property

    ''' <summary>Reads samples from this sample provider.</summary>
    ''' <param name="buffer">The buffer to read samples into.</param>
    ''' <param name="offset">The sample at which to begin writing into the buffer.</param>
    ''' <param name="count">The number of samples to read.</param>
    ''' <returns>The number of samples read.</returns>
    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        ' Bypass reads straight from the source without the lock. Queued output was cleared when
        ' the bypass was switched.
        If _isBypassed Then
            Return _source.Read(buffer, offset, count)
        End If

        Dim samplesWritten As Integer = 0
        SyncLock Me._syncRoot
            ' The loop returns fewer than count only once the source has ended and the flush is
            ' drained, so 0 tells the caller the stream has finished.
            While samplesWritten < count
                ' First, try to fill from any existing output data.
                While Me._outputQueue.Count > 0 AndAlso samplesWritten < count
                    buffer(offset + samplesWritten) = Me._outputQueue.Dequeue()
                    samplesWritten += 1
                End While

                If samplesWritten >= count OrElse (Me._sourceEnded AndAlso Me._flushed) Then
                    Exit While
                End If

                ' Next, process more input data (if need be).
                Me.FillOutput()

                ' This second check stops the loop from spinning when the flush produced no
                ' further output.
                If Me._outputQueue.Count = 0 AndAlso Me._sourceEnded AndAlso Me._flushed Then
                    Exit While
                End If
            End While
        End SyncLock
        Return samplesWritten
    End Function

    Private Sub FillOutput()
        ' Ready output is drained before more input is fed, which keeps the queue and the latency
        ' bounded.
        Dim available = Me._stretcher.Available()
        If available > 0 Then
            ' If available, just grab what is unprocessed.
            Dim outputRequested = Math.Min(available, Me._output(0).Length)
            Dim outputGiven As Integer = CInt(Me._stretcher.Retrieve(Me._output, outputRequested))

            For i = 0 To outputGiven - 1
                For j = 0 To Me._channels - 1
                    Me._outputQueue.Enqueue(Me._output(j)(i))
                Next
            Next
        ElseIf Me._sourceEnded Then
            ' If we already sent a flush, we don't have anything to process or consume.
            If Me._flushed Then
                Return
            End If

            ' Otherwise, REQUEST that the stretcher flush any remaining samples and let's get them!
            Dim input(Me._channels - 1)() As Single
            For j = 0 To Me._channels - 1
                input(j) = New Single(-1) {}
            Next
            Me._stretcher.Process(input, 0, True)
            Me._flushed = True
        Else
            ' If we are out of unprocessed data but the source has not ended, feed in more data!
            Dim sourceSamplesCount As Integer = Me._source.Read(Me._inputInterleaved, 0, Me._inputInterleaved.Length)
            If sourceSamplesCount <= 0 Then
                Me._sourceEnded = True
                Return
            End If

            ' A trailing partial frame is dropped. For example, 4095 stereo samples give 2047
            ' frames.
            Dim sourceFramesCount = sourceSamplesCount \ Me._channels
            If sourceFramesCount <= 0 Then
                Me._sourceEnded = True
                Return
            End If

            For i = 0 To sourceFramesCount - 1
                For j = 0 To Me._channels - 1
                    Me._input(j)(i) = Me._inputInterleaved(i * Me._channels + j)
                Next
            Next

            Me._stretcher.Process(Me._input, sourceFramesCount, False)
        End If
    End Sub
    ''' <summary>Pitch scaling (1.0 = normal, 2.0 = one octave up).</summary>
    Public Property PitchScale As Double
        Get
            Return Me._pitchScale
        End Get
        Set(value As Double)
            SyncLock Me._syncRoot
                Me._pitchScale = value
                ' The lock keeps the ratio from changing in the middle of a Process or Retrieve.
                Me._stretcher.SetPitchScale(value)
            End SyncLock
        End Set
    End Property

    ''' <summary>Tempo scaling (1.0 = normal, 2.0 = double speed).</summary>
    Public Property TempoScale As Double
        Get
            Return Me._tempoScale
        End Get
        Set(value As Double)
            SyncLock Me._syncRoot
                Me._tempoScale = value
                ' The time ratio is the inverse of tempo, so value must be non-zero. Tempo 2.0
                ' gives ratio 0.5, which halves the duration.
                Me._stretcher.SetTimeRatio(1 / value)
            End SyncLock
        End Set
    End Property

    ''' <summary>When true, the variant will pass through audio without adjustments.</summary>
    Public Property IsBypassed As Boolean
        Get
            Return Me._isBypassed
        End Get
        Set(value As Boolean)
            If Me._isBypassed <> value Then
                Me._isBypassed = value
                ' Switching either way clears queued audio and the end flags, so stale output is
                ' never played.
                Me.Reset()
            End If
        End Set
    End Property

    ''' <summary>Resets the underlying stretcher and sample queue.</summary>
    Public Sub Reset()
        SyncLock Me._syncRoot
            Me._stretcher.Reset()
            Me._sourceEnded = False
            Me._flushed = False
            Me._outputQueue.Clear()
        End SyncLock
    End Sub

#End Region

#Region "IDisposable"

    ''' <summary>Releases underlying stretcher resources.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock Me._syncRoot
            Me._stretcher.Dispose()
            Me._outputQueue.Clear()
        End SyncLock
    End Sub

#End Region
End Class
