Imports System.Reflection

<Collection("app")>
Public Class SoundMenuTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    Private Shared Sub KeyDown(c As Control, keys As Keys)
        ' OnKeyDown is protected, so reflection raises the key event without real keyboard input.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {New KeyEventArgs(keys)})
    End Sub

    <Fact>
    Public Sub RenameHotkeyAndDeleteFromTheSoundMenu()
        Dim bank = App.NewBankWith("菜单", App.MakeWave("s1", 3), App.MakeWave("s2", 3))
        Dim item = bank.Items(1)
        App.SoundMenu(item, Function(f) f.miSoundRename,
                      Sub(d)
                          ' Surrounding spaces are trimmed from the new name.
                          AppFixture.Find(Of TextBox)(d).Text = "  新名字 "
                          AppFixture.Click(d, "确定")
                      End Sub)
        Assert.Equal("新名字", item.Name)

        ' The hotkey is captured with Alt and Shift and plays the item from the keyboard.
        App.SoundMenu(item, Function(f) f.miSoundHotkey, Sub(d) KeyDown(d, Keys.Shift Or Keys.Alt Or Keys.F5))
        Assert.Equal("Alt+Shift+F5", item.Hotkey)
        ' The same keys sent to the main form must start this item.
        App.UI(Sub() KeyDown(F, Keys.Shift Or Keys.Alt Or Keys.F5))
        Assert.Same(item, App.Players().Single().Item)
        App.StopAll()
        App.SoundMenu(item, Function(f) f.删除快捷键ToolStripMenuItem)
        ' After removal the hotkey may be Nothing or an empty string; both are accepted.
        Assert.Equal("", If(item.Hotkey, ""))

        ' The confirmation is answered Yes. Its button is gone afterwards, so ButtonOf returns
        ' Nothing.
        App.SoundMenu(item, Function(f) f.miSoundDelete, Sub(d) d.DialogResult = DialogResult.Yes)
        Assert.Equal(1, bank.Items.Count)
        Assert.Null(App.ButtonOf(item))
    End Sub

    <Fact>
    Public Sub SingleLoopReplaysTheItemUntilTurnedOff()
        Dim bank = App.NewBankWith("单曲", App.MakeWave("loop1", 0.6), App.MakeWave("loop2", 0.6))
        Dim item = bank.Items(0)
        App.SoundMenu(item, Function(f) f.单曲循环ToolStripMenuItem)
        Assert.True(item.SingleLoop)
        App.MouseClick(App.ButtonOf(item))
        ' A 0.6 s sound still playing after 1.5 s must have looped. Once looping is turned off it
        ' ends, and nothing plays after it.
        Thread.Sleep(1500)
        Assert.Same(item, App.Players().Single().Item)
        App.SoundMenu(item, Function(f) f.取消单曲循环ToolStripMenuItem)
        Assert.False(item.SingleLoop)
        Assert.True(AppFixture.WaitFor(Function() App.Players().Count = 0, 3000))
    End Sub

    <Fact>
    Public Sub TimedPlayStartsTheItemAndResumesThePreviousOne()
        Dim bank = App.NewBankWith("定时", App.MakeWave("bed", 20), App.MakeWave("jingle", 0.8, 660))
        Dim bed = bank.Items(0), jingle = bank.Items(1)
        App.MouseClick(App.ButtonOf(bed))
        ' Two seconds ahead, entered as hour, minute and second strings.
        Dim at = Date.Now.AddSeconds(2)
        App.SoundMenu(jingle, Function(f) f.定时播放ToolStripMenuItem,
                      Sub(d)
                          Dim t = DirectCast(d, GaltaTec.Timetask)
                          t.DomainUpDown1.Text = at.Hour.ToString("00")
                          t.DomainUpDown2.Text = at.Minute.ToString("00")
                          t.DomainUpDown3.Text = at.Second.ToString("00")
                          t.RadioButton1.Checked = True
                          t.Button17.PerformClick()
                      End Sub)
        Assert.StartsWith(at.ToString("yyyy-MM-dd HH:mm:ss"), jingle.ScheduleTimeText)
        Assert.Same(jingle, AppFixture.WaitFor(Function() If(App.Players().FirstOrDefault()?.Item Is jingle, jingle, Nothing), 5000))
        ' After the jingle the bed resumes where it was, and the schedule moves to tomorrow.
        Assert.Same(bed, AppFixture.WaitFor(Function() If(App.Players().FirstOrDefault()?.Item Is bed, bed, Nothing), 5000))
        Dim resumedAt = App.UI(Function() App.Players().Single().Reader.CurrentTime.TotalSeconds)
        ' The bed played for about 2 s before the jingle, so resuming from the start would read
        ' near zero.
        Assert.True(resumedAt > 0.5, resumedAt.ToString())
        Assert.StartsWith(at.AddDays(1).ToString("yyyy-MM-dd"), jingle.ScheduleTimeText)
        ' A time a month behind (the machine slept) plays once and moves on to the next day ahead.
        Dim map = App.Field(Of Dictionary(Of GaltaTec.SoundItem, Date))("ScheduleMap")
        ' Puts the private schedule entry 30 days in the past. The timer should move it past now
        ' within one second.
        App.UI(Sub() map(jingle) = at.AddDays(-30))
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() map(jingle) > Date.Now), 1000))
        Assert.Same(bed, AppFixture.WaitFor(Function() If(App.Players().FirstOrDefault()?.Item Is bed, bed, Nothing), 5000))
        ' Button1 in the schedule dialog clears the schedule, leaving an empty text.
        App.SoundMenu(jingle, Function(f) f.定时播放ToolStripMenuItem, Sub(d) DirectCast(d, GaltaTec.Timetask).Button1.PerformClick())
        Assert.Equal("", jingle.ScheduleTimeText)
        App.StopAll()
    End Sub
End Class
