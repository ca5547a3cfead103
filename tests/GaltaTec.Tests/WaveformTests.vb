Imports System.Reflection

<Collection("app")>
Public Class WaveformTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    Private Function Wave() As GaltaTec.WaveformControl
        Return App.Form.WaveformControl1
    End Function

    ''' <summary>
    ''' DirectCast only unboxes to the exact field type, so T must match it, for example Double for
    ''' _position.
    ''' </summary>
    Private Function Peek(Of T)(name As String) As T
        Dim fi = GetType(GaltaTec.WaveformControl).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic)
        Return App.UI(Function() DirectCast(fi.GetValue(Wave()), T))
    End Function

    ''' <summary>A left-button press at x, optionally dragged to x2, then released.</summary>
    Private Sub Drag(x As Integer, x2 As Integer)
        ' Looks up Control's protected mouse handlers by name, and the press, move and release run
        ' in one UI call at a fixed y of 20.
        Dim mouse = Function(n As String) GetType(Control).GetMethod(n, BindingFlags.Instance Or BindingFlags.NonPublic)
        App.UI(Sub()
                   mouse("OnMouseDown").Invoke(Wave(), {New MouseEventArgs(MouseButtons.Left, 1, x, 20, 0)})
                   mouse("OnMouseMove").Invoke(Wave(), {New MouseEventArgs(MouseButtons.Left, 0, x2, 20, 0)})
                   mouse("OnMouseUp").Invoke(Wave(), {New MouseEventArgs(MouseButtons.Left, 1, x2, 20, 0)})
               End Sub)
    End Sub

    <Fact>
    Public Sub PlayingSoundShowsPeaksAndMovingPositionAndClickSeeks()
        Dim bank = App.NewBankWith("波形", App.MakeWave("w1", 10))
        App.MouseClick(App.ButtonOf(bank.Items(0)))
        ' Waits up to 8 s for more than 100 peaks to be filled and loading to finish.
        Assert.True(AppFixture.WaitFor(Function() Peek(Of Integer)("_peaksFilled") > 100 AndAlso Not Peek(Of Boolean)("_loading"), 8000))
        ' On this 10 s wave, a position of 0.02 corresponds to 0.2 s of playback.
        Assert.True(AppFixture.WaitFor(Function() Peek(Of Double)("_position") > 0.02, 3000))
        Dim w = App.UI(Function() Wave().Width)
        ' Pressing and releasing at the same x acts as a click, so mid-width seeks to about 5 s of
        ' the 10 s wave.
        Drag(w \ 2, w \ 2)
        Dim p = App.Players().Single()
        Dim sec = App.UI(Function() p.Reader.CurrentTime.TotalSeconds)
        ' The upper bound leaves room for playback continuing after the seek.
        Assert.InRange(sec, 4.5, 6.0)
        Assert.InRange(Peek(Of Double)("_position"), 0.45, 0.6)
        App.StopAll()
    End Sub

    <Fact>
    Public Sub DraggingRangeMarkersSetsTheItemsStartAndEnd()
        Dim bank = App.NewBankWith("范围", App.MakeWave("r1", 10))
        Dim item = bank.Items(0)
        App.MouseClick(App.ButtonOf(item))
        Dim w = App.UI(Function() Wave().Width)
        ' Dragging from the left edge to a quarter of the width moves the start marker to 0.25,
        ' which is 2.5 s.
        Drag(0, w \ 4)
        Assert.InRange(item.StartFrac, 0.23, 0.27)
        ' Dragging from the last pixel to three quarters of the width moves the end marker to
        ' 0.75, which is 7.5 s.
        Drag(w - 1, (w * 3) \ 4)
        Assert.InRange(item.EndFrac, 0.73, 0.77)
        ' The playing player follows the new range.
        Dim p = App.Players().Single()
        Assert.InRange(p.StartSec, 2.3, 2.7)
        Assert.InRange(p.EndSec, 7.3, 7.7)
        ' Played again, the sound starts at the range start and stops at its end.
        App.MouseClick(App.ButtonOf(item))
        ' Playing from 2.5 s to 7.5 s should take about 5 s, so the elapsed time must fall between
        ' 4.0 and 6.5 s.
        Dim played = Stopwatch.StartNew()
        Assert.InRange(App.UI(Function() p.Reader.CurrentTime.TotalSeconds), 2.3, 2.9)
        ' The player count drops to zero when playback reaches the range end.
        Assert.True(AppFixture.WaitFor(Function() App.Players().Count = 0, 9000))
        Assert.InRange(played.Elapsed.TotalSeconds, 4.0, 6.5)
    End Sub
End Class
