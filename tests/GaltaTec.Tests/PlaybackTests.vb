Imports System.Reflection
Imports NAudio.Wave

<Collection("app")>
Public Class PlaybackTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    ''' <summary>Adds a bank through the list menu and drops the files on the button panel.</summary>
    Private Function NewBankWith(name As String, ParamArray files As String()) As GaltaTec.SoundBank
        App.WithDialog(Sub() F.miAddBank.PerformClick(),
                       Sub(d)
                           AppFixture.Find(Of TextBox)(d).Text = name
                           AppFixture.Click(d, "确定")
                       End Sub)
        App.UI(Sub()
                   Dim pt = F.Panel1.PointToScreen(New Point(10, 10))
                   Dim data As New DataObject(DataFormats.FileDrop, files)
                   App.Ask("Panel1_DragDrop", F.Panel1, New DragEventArgs(data, 0, pt.X, pt.Y, DragDropEffects.Copy, DragDropEffects.Copy))
               End Sub)
        Return App.Field(Of GaltaTec.SoundBank)("_currentBank")
    End Function

    Private Function ButtonOf(item As GaltaTec.SoundItem) As Button
        Return DirectCast(App.Ask("FindButtonForItem", item), Button)
    End Function

    <Fact>
    Public Sub ClickPlaysWithTimeMeterSpectrumAndEndOfPlayStops()
        Dim bank = NewBankWith("播放", App.MakeWave("tone1", 1.5), App.MakeWave("tone2", 1.5, 880))
        Assert.Equal(2, bank.Items.Count)
        App.MouseClick(ButtonOf(bank.Items(0)))
        Dim players = App.Field(Of List(Of GaltaTec.PlayerInfo))("_activePlayers")
        Assert.True(1 = App.UI(Function() players.Count), App.UI(Function() F.Label5.Text))
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() F.LevelMeter1.LeftLevel > 0), 5000))
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() F.Label2.Text <> "已播 00:00.00"), 5000))
        Dim levels = DirectCast(GetType(GaltaTec.SpectrumControl).GetField("_levels", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(F.SpectrumControl1), Single())
        Assert.True(AppFixture.WaitFor(Function() levels.Any(Function(v) v > 0), 5000))
        ' The sound ends: the end-of-play path removes the player.
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() players.Count = 0), 8000))
        Assert.True(bank.Items(0).HasPlayed)
    End Sub
End Class
