' Stand-in for the MIDI ports (NAudio.Midi's MidiIn and MidiOut call winmm.dll, which Mono on
' Linux lacks). One input and one output port carry raw MIDI bytes as UDP datagrams on 127.0.0.1,
' one message a datagram: the input listens on appSettings "MidiInUdpPort" (default 21928), the
' output sends to appSettings "MidiOutUdpPort" (default 21929) in the program's config file.
Imports System
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace NAudio.Midi

    Public Enum MidiCommandCode As Byte
        NoteOff = &H80
        NoteOn = &H90
        KeyAfterTouch = &HA0
        ControlChange = &HB0
        PatchChange = &HC0
        ChannelAfterTouch = &HD0
        PitchWheelChange = &HE0
        Sysex = &HF0
        Eox = &HF7
        TimingClock = &HF8
        StartSequence = &HFA
        ContinueSequence = &HFB
        StopSequence = &HFC
        AutoSensing = &HFE
        MetaEvent = &HFF
    End Enum

    Public Class MidiEvent
        Public Property CommandCode As MidiCommandCode
        ''' <summary>1 to 16.</summary>
        Public Property Channel As Integer

        ''' <summary>Parses a short message packed as status | data1 &lt;&lt; 8 | data2 &lt;&lt; 16.</summary>
        Public Shared Function FromRawMessage(rawMessage As Integer) As MidiEvent
            Dim status = rawMessage And &HFF
            Dim data1 = (rawMessage >> 8) And &HFF
            Dim data2 = (rawMessage >> 16) And &HFF
            Dim code As MidiCommandCode
            Dim channel = 1
            If status >= &HF0 Then
                code = CType(status, MidiCommandCode)
            Else
                code = CType(status And &HF0, MidiCommandCode)
                channel = (status And &HF) + 1
            End If
            Select Case code
                Case MidiCommandCode.NoteOn, MidiCommandCode.NoteOff, MidiCommandCode.KeyAfterTouch
                    Return New NoteEvent With {.CommandCode = code, .Channel = channel, .NoteNumber = data1, .Velocity = data2}
                Case Else
                    ' Control, patch and pitch-wheel messages come back as a plain MidiEvent here,
                    ' where NAudio builds ControlChangeEvent, PatchChangeEvent and
                    ' PitchWheelChangeEvent.
                    Return New MidiEvent With {.CommandCode = code, .Channel = channel}
            End Select
        End Function
    End Class

    Public Class NoteEvent
        Inherits MidiEvent
        Public Property NoteNumber As Integer
        Public Property Velocity As Integer
    End Class

    Public Class MidiInMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property RawMessage As Integer
        Public ReadOnly Property MidiEvent As MidiEvent
        Public ReadOnly Property Timestamp As Integer

        Public Sub New(message As Integer, timestamp As Integer)
            RawMessage = message
            Me.Timestamp = timestamp
            MidiEvent = MidiEvent.FromRawMessage(message)
        End Sub
    End Class

    Public Class MidiInCapabilities
        Public Property ProductName As String
    End Class

    Public Class MidiOutCapabilities
        Public Property ProductName As String
    End Class

    Friend Module UdpPorts
        Public Function Port(key As String, fallback As Integer) As Integer
            Dim value As Integer
            If Integer.TryParse(ConfigurationManager.AppSettings(key), value) Then Return value
            Return fallback
        End Function
        Public ReadOnly Property InPort As Integer
            Get
                Return Port("MidiInUdpPort", 21928)
            End Get
        End Property
        Public ReadOnly Property OutPort As Integer
            Get
                Return Port("MidiOutUdpPort", 21929)
            End Get
        End Property
        Public Sub CheckDevice(deviceNo As Integer)
            ' Any number but 0 throws ArgumentOutOfRangeException here, whereas NAudio raises
            ' MmException when winmm fails to open a device.
            If deviceNo <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(deviceNo), "No such MIDI device")
        End Sub
    End Module

    Public Class MidiIn
        Implements IDisposable

        Private ReadOnly _client As UdpClient
        Private ReadOnly _started As New Diagnostics.Stopwatch()
        Private _thread As Thread

        Public Event MessageReceived As EventHandler(Of MidiInMessageEventArgs)

        Public Shared ReadOnly Property NumberOfDevices As Integer
            Get
                ' Fixed at one here; NAudio reports the count that winmm gives.
                Return 1
            End Get
        End Property

        Public Shared Function DeviceInfo(midiInDeviceNumber As Integer) As MidiInCapabilities
            CheckDevice(midiInDeviceNumber)
            Return New MidiInCapabilities With {.ProductName = "UDP MIDI In " & InPort}
        End Function

        Public Sub New(deviceNo As Integer)
            CheckDevice(deviceNo)
            _client = New UdpClient(New IPEndPoint(IPAddress.Loopback, InPort))
        End Sub

        Public Sub Start()
            If _thread IsNot Nothing Then Return
            _started.Start()
            _thread = New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "MidiIn"}
            _thread.Start()
        End Sub

        Public Sub [Stop]()
            _started.Stop()
        End Sub

        Private Sub ReceiveLoop()
            Dim remote As IPEndPoint = Nothing
            Try
                Do
                    Dim data = _client.Receive(remote)
                    ' Datagrams starting with F0 are dropped, and only the first three bytes of
                    ' others are used; this class has no SysexMessageReceived event, unlike
                    ' NAudio's MidiIn.
                    If data.Length = 0 OrElse data(0) = &HF0 OrElse Not _started.IsRunning Then Continue Do
                    Dim raw = 0
                    For i = 0 To Math.Min(3, data.Length) - 1
                        raw = raw Or (CInt(data(i)) << (8 * i))
                    Next
                    RaiseEvent MessageReceived(Me, New MidiInMessageEventArgs(raw, CInt(_started.ElapsedMilliseconds)))
                Loop
            Catch ex As ObjectDisposedException
            Catch ex As SocketException
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _started.Stop()
            _client.Close()
        End Sub
    End Class

    Public Class MidiOut
        Implements IDisposable

        Private ReadOnly _client As New UdpClient(AddressFamily.InterNetwork)
        Private ReadOnly _target As IPEndPoint

        Public Shared ReadOnly Property NumberOfDevices As Integer
            Get
                Return 1
            End Get
        End Property

        Public Shared Function DeviceInfo(midiOutDeviceNumber As Integer) As MidiOutCapabilities
            CheckDevice(midiOutDeviceNumber)
            Return New MidiOutCapabilities With {.ProductName = "UDP MIDI Out " & OutPort}
        End Function

        Public Sub New(deviceNo As Integer)
            CheckDevice(deviceNo)
            _target = New IPEndPoint(IPAddress.Loopback, OutPort)
        End Sub

        ''' <summary>Sends a short message packed as status | data1 &lt;&lt; 8 | data2 &lt;&lt; 16.</summary>
        Public Sub Send(message As Integer)
            Dim status = message And &HFF
            Dim length As Integer
            Select Case status
                Case &H80 To &HBF, &HE0 To &HEF, &HF2 : length = 3
                Case &HC0 To &HDF, &HF1, &HF3 : length = 2
                Case Else : length = 1
            End Select
            Dim data(length - 1) As Byte
            For i = 0 To length - 1
                data(i) = CByte((message >> (8 * i)) And &HFF)
            Next
            SendBuffer(data)
        End Sub

        Public Sub SendBuffer(byteBuffer As Byte())
            _client.Send(byteBuffer, byteBuffer.Length, _target)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _client.Close()
        End Sub
    End Class

End Namespace
