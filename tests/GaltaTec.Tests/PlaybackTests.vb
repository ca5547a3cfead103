Imports System.Reflection

<Collection("app")>
Public Class PlaybackTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    Private Function Playing() As GaltaTec.SoundItem
        ' Returns the item of the first player that is neither paused nor stopped, or Nothing.
        Return App.Players().FirstOrDefault(Function(p) Not p.IsPaused AndAlso Not p.IsStopped)?.Item
    End Function

    <Fact>
    Public Sub ClickPlaysWithTimeMeterSpectrumAndEndOfPlayStops()
        ' The third MakeWave argument sets the tone frequency: 1000 Hz and 880 Hz here.
        Dim bank = App.NewBankWith("播放", App.MakeWave("tone1", 1.5, 1000), App.MakeWave("tone2", 1.5, 880))
        Assert.Equal(2, bank.Items.Count)
        App.MouseClick(App.ButtonOf(bank.Items(0)))
        Assert.Same(bank.Items(0), Playing())
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() F.LevelMeter1.LeftLevel > 0), 5000))
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() F.Label2.Text <> "已播 00:00.00"), 5000))
        ' The private bar array is fetched once. The wait below sees new values only because the
        ' control writes into this same array.
        Dim levels = DirectCast(GetType(GaltaTec.SpectrumControl).GetField("_levels", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(F.SpectrumControl1), Single())
        Assert.True(AppFixture.WaitFor(Function() levels.Any(Function(v) v > 0), 5000))
        ' The 1 kHz tone's loudest bar has its label ("1k") centred below it.
        Dim peak = Array.IndexOf(levels, levels.Max())
        Dim shot = App.UI(Function()
                              Dim bmp As New Bitmap(F.SpectrumControl1.Width, F.SpectrumControl1.Height)
                              F.SpectrumControl1.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                              Return bmp
                          End Function)
        ' A column counts as inked if any of the 13 rows from Height - 16 down has green above 40;
        ' that strip is the label area.
        Dim ink = Function(x As Integer) Enumerable.Range(shot.Height - 16, 13).Any(Function(y) shot.GetPixel(x, y).G > 40)
        ' Assumes 32 equal-width bars, so bar i is centred at (i + 0.5) * Width / 32. For Width
        ' 320 and peak 3, that is 35.
        Dim x0 = CInt((peak + 0.5) * shot.Width / 32)
        Dim l = x0, r = x0
        ' Widens while any of the next three columns is inked, so gaps of up to two blank columns
        ' inside the label are bridged.
        While {1, 2, 3}.Any(Function(d) ink(l - d)) : l -= 1 : End While
        While {1, 2, 3}.Any(Function(d) ink(r + d)) : r += 1 : End While
        Assert.True(r - l > 4, $"no label under bar {peak}")
        Assert.InRange((l + r) / 2, x0 - 3, x0 + 3)
        ' The sound ends: the end-of-play path removes the player and nothing else plays.
        Assert.True(AppFixture.WaitFor(Function() App.Players().Count = 0, 8000))
        Assert.True(bank.Items(0).HasPlayed)
    End Sub

    <Fact>
    Public Sub PauseResumeAndStopButtons()
        Dim bank = App.NewBankWith("暂停", App.MakeWave("long", 6))
        App.MouseClick(App.ButtonOf(bank.Items(0)))
        ' Lets the reader move past zero before pausing.
        Thread.Sleep(300)
        App.UI(Sub() F.btnPause.PerformClick())
        Dim p = App.Players().Single()
        Assert.True(p.IsPaused)
        Dim at = App.UI(Function() p.Reader.CurrentTime)
        Thread.Sleep(500)
        ' The position must stay unchanged while paused.
        Assert.Equal(at, App.UI(Function() p.Reader.CurrentTime))
        ' The button text may change after the click, so the test polls; WaitFor returns the first
        ' non-Nothing value.
        Assert.Equal("继续", AppFixture.WaitFor(Function() App.UI(Function() If(F.btnPause.Text = "继续", "继续", Nothing)), 2000))
        App.UI(Sub() F.btnPause.PerformClick())
        Assert.False(p.IsPaused)
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() p.Reader.CurrentTime > at), 3000))
        App.StopAll()
        Assert.Empty(App.Players())
        Assert.Equal("已全部停止", App.UI(Function() F.Label5.Text))
    End Sub

    <Fact>
    Public Sub NextAndPreviousFollowTheGrid()
        Dim bank = App.NewBankWith("上下曲", App.MakeWave("n1", 5), App.MakeWave("n2", 5), App.MakeWave("n3", 5))
        App.MouseClick(App.ButtonOf(bank.Items(0)))
        ' Button11 moves from item 0 to item 1. Two presses of Button14 then land on item 2, which
        ' fits stepping back through item 0 and wrapping to the last item.
        App.UI(Sub() F.Button11.PerformClick())
        Assert.Same(bank.Items(1), Playing())
        App.UI(Sub() F.Button14.PerformClick())
        App.UI(Sub() F.Button14.PerformClick())
        Assert.Same(bank.Items(2), Playing())
        App.StopAll()
    End Sub

    <Fact>
    Public Sub LoopOneLoopAllAndContinuousPlayAtTheEnd()
        Dim bank = App.NewBankWith("循环", App.MakeWave("c1", 0.6), App.MakeWave("c2", 0.6, 660))
        Dim a = bank.Items(0), b = bank.Items(1)
        Try
            ' With Button5 on, a 0.6 s sound still playing after 1.5 s must have restarted.
            App.UI(Sub() F.Button5.PerformClick())
            App.MouseClick(App.ButtonOf(a))
            Thread.Sleep(1500)
            Assert.Same(a, Playing())

            App.UI(Sub() F.Button6.PerformClick())
            ' Turning on Button6 also clears _loopOne, so playback alternates a, b, a.
            Assert.False(App.Field(Of Boolean)("_loopOne"))
            Assert.Same(b, AppFixture.WaitFor(Function() If(Playing() Is b, b, Nothing), 3000))
            Assert.Same(a, AppFixture.WaitFor(Function() If(Playing() Is a, a, Nothing), 3000))

            App.UI(Sub() F.Button15.PerformClick())
            ' Button15 clears _loopAll. Playback runs on to b and then stops, because b is the
            ' last item.
            Assert.False(App.Field(Of Boolean)("_loopAll"))
            Assert.Same(b, AppFixture.WaitFor(Function() If(Playing() Is b, b, Nothing), 3000))
            ' Continuous play stops after the last item.
            Assert.True(AppFixture.WaitFor(Function() App.Players().Count = 0, 3000))
        Finally
            ' Presses Button15 again to undo the change for later tests.
            App.UI(Sub() F.Button15.PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub LoopAllMovesOnAtTheRangeEndEveryTime()
        Dim bank = App.NewBankWith("范围循环", App.MakeWave("e1", 1), App.MakeWave("e2", 1, 660))
        Dim a = bank.Items(0), b = bank.Items(1)
        ' Each item ends at half its length (0.5 s). Five rounds check that the range end moves
        ' play on every time, not only the first time.
        a.EndFrac = 0.5
        b.EndFrac = 0.5
        App.UI(Sub() F.Button6.PerformClick())
        Try
            App.MouseClick(App.ButtonOf(a))
            For i = 1 To 5
                Assert.Same(b, AppFixture.WaitFor(Function() If(Playing() Is b, b, Nothing), 3000))
                Assert.Same(a, AppFixture.WaitFor(Function() If(Playing() Is a, a, Nothing), 3000))
            Next
        Finally
            App.UI(Sub() F.Button6.PerformClick())
            App.StopAll()
        End Try
    End Sub

    <Fact>
    Public Sub VolumeSpeedPitchAndEqReachThePlayingSound()
        Dim bank = App.NewBankWith("效果", App.MakeWave("fx", 8))
        Dim item = bank.Items(0)
        App.MouseClick(App.ButtonOf(item))
        Dim p = App.Players().Single()
        App.UI(Sub() F.VolumeSlider1.Value = 40)
        ' The slider value is a percentage: 40 gives volume 0.4.
        Assert.Equal(0.4F, p.VolumeProvider.Volume, 3)

        App.SoundMenu(item, Function(f) f.变速设置ToolStripMenuItem,
                      Sub(d)
                          ' A TrackBar value of 15 gives speed ratio 1.5, which also reaches the
                          ' playing shifter's tempo and takes the shifter out of bypass.
                          AppFixture.Find(Of TrackBar)(d).Value = 15
                          d.Close()
                      End Sub)
        Assert.Equal(1.5, item.SpeedRatio, 3)
        Assert.Equal(1.5, p.PitchShifter.TempoScale, 3)
        Assert.False(p.PitchShifter.IsBypassed)

        App.SoundMenu(item, Function(f) f.变调ToolStripMenuItem,
                      Sub(d)
                          AppFixture.Find(Of TrackBar)(d).Value = 12
                          d.Close()
                      End Sub)
        Assert.Equal(12, item.PitchSemitones)
        ' 12 semitones is one octave, so the pitch scale is 2^(12/12) = 2.0.
        Assert.Equal(2.0, p.PitchShifter.PitchScale, 3)
        Dim before = App.UI(Function() p.Reader.CurrentTime)
        ' Playback must keep advancing after the tempo and pitch changes.
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() p.Reader.CurrentTime) > before + TimeSpan.FromMilliseconds(300), 3000))

        App.WithDialog(Sub() F.Button12.PerformClick(),
                       Sub(d)
                           DirectCast(d, GaltaTec.EqualizerForm).TrackBar1.Value = 2
                           Dim slider = AppFixture.Find(Of GaltaTec.EqSlider)(d)
                           ' The slider at MaxRaw sets band 0 to a 12 dB gain.
                           slider.Value = GaltaTec.EqSlider.MaxRaw
                           d.Close()
                       End Sub)
        Assert.Equal(12.0F, p.Equalizer.GetBandGain(0), 1)
        ' The linked neighbour keeps its gain (12 dB x 4/9) when the dialog is opened again.
        App.WithDialog(Sub() F.Button12.PerformClick(), Sub(d) d.Close())
        Assert.Equal(12.0F * 4 / 9, GaltaTec.BankManager.GetEqSettings().Gains(1), 3)
        App.StopAll()
    End Sub
End Class
