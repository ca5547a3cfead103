Imports System.Net
Imports System.Net.Sockets

<Collection("app")>
Public Class MidiTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    ''' <summary>Sends raw MIDI bytes to the program's MIDI input port (tests' App.config).</summary>
    Private Shared Sub SendToProgram(ParamArray data As Byte())
        Using u As New UdpClient()
            u.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, CInt(System.Configuration.ConfigurationManager.AppSettings("MidiInUdpPort"))))
        End Using
    End Sub

    ''' <summary>Sets the item's MIDI fields through its MIDI settings dialog.</summary>
    Private Sub Bind(item As GaltaTec.SoundItem, channel As Integer, note As Integer, Optional mtc As Boolean = False)
        ' Relies on the dialog's control order: the first NumericUpDown is the channel, the second
        ' the note. "确定" confirms and closes.
        App.SoundMenu(item, Function(f) f.MIDI设置ToolStripMenuItem,
                      Sub(d)
                          Dim nums = d.Controls.OfType(Of NumericUpDown)().ToList()
                          nums(0).Value = channel
                          nums(1).Value = note
                          d.Controls.OfType(Of CheckBox)().Single(Function(c) c.Text.StartsWith("播放时发送 MTC")).Checked = mtc
                          AppFixture.Click(d, "确定")
                      End Sub)
    End Sub

    <Fact>
    Public Sub NoteOnFromMidiInputPlaysTheBoundItemWithTheCentreNoteOffset()
        Dim bank = App.NewBankWith("MIDI输入", App.MakeWave("m1", 5), App.MakeWave("m2", 5))
        Bind(bank.Items(1), 2, 61)
        ' Note On (0x9n) whose low nibble 1 means MIDI channel 2, with note 61 and velocity 100,
        ' matching the binding.
        SendToProgram(&H91, 61, 100)
        Assert.Same(bank.Items(1), AppFixture.WaitFor(Function() App.Players().FirstOrDefault()?.Item, 3000))
        App.StopAll()
        ' Note-off and other channels trigger nothing.
        SendToProgram(&H81, 61, 0)
        SendToProgram(&H90, 61, 100)
        Thread.Sleep(500)
        Assert.Empty(App.Players())
        ' With the centre note at 72 the input is shifted down by 12.
        App.UI(Sub() App.Ask("DeviceSettingsForm_MidiCenterNoteChanged", New GaltaTec.DeviceSettingsForm("", "", "", False, 72, 30), EventArgs.Empty))
        Try
            SendToProgram(&H91, 73, 100)
            Assert.Same(bank.Items(1), AppFixture.WaitFor(Function() App.Players().FirstOrDefault()?.Item, 3000))
        Finally
            ' Puts the centre note back to 60 so later tests see unshifted notes.
            App.UI(Sub() App.Ask("DeviceSettingsForm_MidiCenterNoteChanged", New GaltaTec.DeviceSettingsForm("", "", "", False, 60, 30), EventArgs.Empty))
            App.StopAll()
        End Try
    End Sub

    <Fact>
    Public Sub MidiLearnFillsChannelAndNoteFromAnIncomingNote()
        Dim bank = App.NewBankWith("MIDI学习", App.MakeWave("learn", 2))
        Dim item = bank.Items(0)
        ' SetSourceControl is not public. Setting it makes the menu's source the item's button, so
        ' the MIDI entry acts on this item.
        Dim setSource = GetType(ContextMenuStrip).GetMethod("SetSourceControl", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        App.UI(Sub()
                   setSource.Invoke(F.cmsSound, {App.ButtonOf(item)})
                   F.cmsSound.Show(App.ButtonOf(item), New Point(5, 5))
                   F.cmsSound.Close()
               End Sub)
        Dim caller As IAsyncResult = Nothing
        Dim d = App.OpenDialog(Sub() F.MIDI设置ToolStripMenuItem.PerformClick(), caller)
        AppFixture.OnUi(d, Sub() AppFixture.Click(d, "学习 MIDI 按键"))
        ' Note On on channel 3 (0x92) with note 64 and velocity 90. Learning should copy all three
        ' values into the item.
        SendToProgram(&H92, 64, 90)
        Dim nums = AppFixture.OnUi(d, Function() d.Controls.OfType(Of NumericUpDown)().ToList())
        ' The UDP message arrives asynchronously, so the test polls the note field until it reads
        ' 64.
        Assert.True(AppFixture.WaitFor(Function() AppFixture.OnUi(d, Function() nums(1).Value = 64), 3000))
        AppFixture.OnUi(d, Sub() AppFixture.Click(d, "确定"))
        App.AwaitCaller(caller)
        Assert.Equal(3, item.MidiChannel)
        Assert.Equal(64, item.MidiNote)
        Assert.Equal(90, item.MidiVelocity)
    End Sub

    <Fact>
    Public Sub PlayingSendsNoteOnAndMtcToTheMidiOutput()
        Dim bank = App.NewBankWith("MIDI输出", App.MakeWave("out", 3))
        Dim item = bank.Items(0)
        Bind(item, 1, 62, mtc:=True)
        ' The listener is bound before the click so no message is missed. The 3 s timeout makes
        ' Receive throw instead of hanging.
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, CInt(System.Configuration.ConfigurationManager.AppSettings("MidiOutUdpPort"))))
            listener.Client.ReceiveTimeout = 3000
            App.MouseClick(App.ButtonOf(item))
            Dim remote As IPEndPoint = Nothing
            ' Note On on channel 1 with the bound note 62 and velocity 127.
            Assert.Equal(New Byte() {&H90, 62, 127}, listener.Receive(remote))
            Dim fullFrame = listener.Receive(remote)
            ' MTC full-frame SysEx header: F0 7F 7F 01 01, followed by the hour byte.
            Assert.Equal(New Byte() {&HF0, &H7F, &H7F, 1, 1}, fullFrame.Take(5).ToArray())
            ' At the default 30 fps the hour byte carries rate code 3 in bits 6-5.
            Assert.Equal(&H60, fullFrame(5) And &H60)
            ' An MTC quarter frame is the F1 status byte plus one data byte.
            Dim quarter = listener.Receive(remote)
            Assert.Equal(&HF1, CInt(quarter(0)))
            Assert.Equal(2, quarter.Length)
        End Using
        Assert.StartsWith("MTC", App.UI(Function() F.Label4.Text))
        App.StopAll()
    End Sub
End Class
