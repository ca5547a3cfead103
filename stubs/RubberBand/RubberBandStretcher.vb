' Stand-in for the RubberBand .NET wrapper, which no served package holds: RubberBandStretcher with
' the members RubberBandSampleProvider calls, handing the work to Debian's librubberband2 through
' its C API (rubberband-c.h).
Imports System
Imports System.Runtime.InteropServices

Namespace RubberBand

    Public Class RubberBandStretcher
        Implements IDisposable

        ''' <summary>
        ''' Only four of the library's option flags are defined here, with the values rubberband-c.h
        ''' gives them; the library has many more, such as its transient and window options.
        ''' </summary>
        <Flags>
        Public Enum Options
            None = 0
            ProcessRealTime = &H1
            FormantPreserved = &H1000000
            PitchHighQuality = &H2000000
            ChannelsTogether = &H10000000
        End Enum

        Private Const Native As String = "librubberband.so.2"
        <DllImport(Native)> Private Shared Function rubberband_new(sampleRate As UInteger, channels As UInteger, options As Integer, initialTimeRatio As Double, initialPitchScale As Double) As IntPtr
        End Function
        <DllImport(Native)> Private Shared Sub rubberband_delete(state As IntPtr)
        End Sub
        <DllImport(Native)> Private Shared Sub rubberband_reset(state As IntPtr)
        End Sub
        <DllImport(Native)> Private Shared Sub rubberband_set_time_ratio(state As IntPtr, ratio As Double)
        End Sub
        <DllImport(Native)> Private Shared Sub rubberband_set_pitch_scale(state As IntPtr, scale As Double)
        End Sub
        <DllImport(Native)> Private Shared Sub rubberband_process(state As IntPtr, input As IntPtr(), samples As UInteger, final As Integer)
        End Sub
        <DllImport(Native)> Private Shared Function rubberband_available(state As IntPtr) As Integer
        End Function
        <DllImport(Native)> Private Shared Function rubberband_retrieve(state As IntPtr, output As IntPtr(), samples As UInteger) As UInteger
        End Function

        Private _state As IntPtr

        Public Sub New(sampleRate As Integer, channels As Integer, options As Options, initialTimeRatio As Double, initialPitchScale As Double)
            _state = rubberband_new(CUInt(sampleRate), CUInt(channels), options, initialTimeRatio, initialPitchScale)
            If _state = IntPtr.Zero Then Throw New InvalidOperationException("rubberband_new failed")
        End Sub

        Public Sub SetTimeRatio(ratio As Double)
            rubberband_set_time_ratio(_state, ratio)
        End Sub

        Public Sub SetPitchScale(scale As Double)
            rubberband_set_pitch_scale(_state, scale)
        End Sub

        Public Sub Reset()
            rubberband_reset(_state)
        End Sub

        Public Function Available() As Integer
            Return rubberband_available(_state)
        End Function

        Public Sub Process(input As Single()(), samples As Integer, final As Boolean)
            WithPinned(input, Sub(ptrs) rubberband_process(_state, ptrs, CUInt(samples), If(final, 1, 0)))
        End Sub

        Public Function Retrieve(output As Single()(), samples As Integer) As Integer
            Dim got As UInteger = 0
            WithPinned(output, Sub(ptrs) got = rubberband_retrieve(_state, ptrs, CUInt(samples)))
            Return CInt(got)
        End Function

        ' The C API takes one float* per channel.
        Private Shared Sub WithPinned(channels As Single()(), body As Action(Of IntPtr()))
            Dim pins(channels.Length - 1) As GCHandle
            Dim ptrs(channels.Length - 1) As IntPtr
            Try
                For i = 0 To channels.Length - 1
                    pins(i) = GCHandle.Alloc(channels(i), GCHandleType.Pinned)
                    ptrs(i) = pins(i).AddrOfPinnedObject()
                Next
                body(ptrs)
            Finally
                For Each h In pins
                    If h.IsAllocated Then h.Free()
                Next
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _state <> IntPtr.Zero Then rubberband_delete(_state)
            _state = IntPtr.Zero
        End Sub
    End Class

End Namespace
