Imports System.Reflection
Imports System.Text

<Collection("app")>
Public Class LyricsTests
    ''' <summary>
    ''' The shared fixture, passed in by xUnit through the constructor. Test classes in the "app"
    ''' collection do not run in parallel, so they can drive the same running form one after
    ''' another.
    ''' </summary>
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    ''' <summary>
    ''' Reads App.Form on every call rather than keeping its own copy of the form.
    ''' </summary>
    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    ''' <summary>
    ''' Writes the text as UTF-8, which adds a byte-order mark, to "&lt;name&gt;.lrc" in the fixture
    ''' directory and returns the full path.
    ''' </summary>
    Private Function Lyrics(name As String, text As String) As String
        Dim file = Path.Combine(App.Dir, name & ".lrc")
        IO.File.WriteAllText(file, text, Encoding.UTF8)
        Return file
    End Function

    <Fact>
    Public Sub AddedLyricsShowInViewAndGridAndAClickedLineSeeks()
        ' Makes a bank holding one 10-second wave; Items(0) is that sound.
        Dim bank = App.NewBankWith("唱词", App.MakeWave("song", 10))
        Dim item = bank.Items(0)
        ' Two timed lines at 1.00 s and 6.50 s, plus one untimed line that still becomes a grid
        ' row. That gives three rows, with row 1 showing "00:06.50".
        Dim lrc = Lyrics("song", "[00:01.00]第一句" & vbLf & "[00:06.50]第二句" & vbLf & "没有时间的行")
        ' SoundMenu clicks the item's menu entry, and the callback answers the file dialog that
        ' entry opens.
        App.SoundMenu(item, Function(f) f.miSoundAddLyrics, Sub(d) AppFixture.ChooseFile(d, lrc))
        Assert.Equal(lrc, item.LyricsFile)
        App.MouseClick(App.ButtonOf(item))
        Assert.Equal(3, App.UI(Function() F.dgvLyrics.Rows.Count))
        Assert.Equal("00:06.50", App.UI(Function() CStr(F.dgvLyrics.Rows(1).Cells(0).Value)))
        Assert.True(App.UI(Function() F.TableLayoutPanel4.Visible))
        ' A click one line below the centre of the lyrics view seeks to that line.
        Dim onClick = GetType(Control).GetMethod("OnMouseClick", BindingFlags.Instance Or BindingFlags.NonPublic)
        App.UI(Sub()
                   Dim h = F.Panel3.ClientSize.Height
                   ' The click's y is half the height plus the larger of 30 and h / 3.5. For h =
                   ' 350 that is 175 + 100 = 275. Below 105 px, h / 3.5 drops under 30 and the 30
                   ' px floor applies.
                   onClick.Invoke(F.Panel3, {New MouseEventArgs(MouseButtons.Left, 1, 10, h \ 2 + Math.Max(30, CInt(h / 3.5R)), 0)})
               End Sub)
        ' The one player should sit just past the second line's 6.50 s. The range allows for the
        ' time spent since the seek.
        Assert.InRange(App.UI(Function() App.Players().Single().Reader.CurrentTime.TotalSeconds), 6.4, 7.2)
        ' Stops playback so the removal below and later tests start with no players.
        App.StopAll()

        App.SoundMenu(item, Function(f) f.miSoundRemoveLyrics)
        ' Removing the lyrics leaves an empty string, not Nothing.
        Assert.Equal("", item.LyricsFile)
    End Sub

    <Fact>
    Public Sub LyricSyncStampsOffsetsSavesAndAutoSyncsThroughWhisperAndOpenCC()
        ' Three tones with silence between them, in one mono file: the speech stand-in finds three stretches.
        Dim parts = {App.MakeWave("t1", 1.0,, 1), App.MakeWave("q1", 0.8, 0, 1), App.MakeWave("t2", 1.0,, 1), App.MakeWave("q2", 0.8, 0, 1), App.MakeWave("t3", 1.0,, 1)}
        ' The sample bytes are copied unchanged, so every part must already be 44.1 kHz, 16-bit
        ' mono. Tones of 1.0 s and gaps of 0.8 s put the tone starts at 0, 1.8 and 3.6 s, which is
        ' what the later regexes check.
        Dim song = Path.Combine(App.Dir, "三段.wav")
        Using w As New NAudio.Wave.WaveFileWriter(song, New NAudio.Wave.WaveFormat(44100, 16, 1))
            For Each p In parts
                Using r As New NAudio.Wave.WaveFileReader(p)
                    r.CopyTo(w)
                End Using
            Next
        End Using
        ' Lyrics without time tags, so all three rows start with no time.
        Dim lrc = Lyrics("三段", "第一段" & vbLf & "第二段" & vbLf & "第三段")

        ' Filled with the pending UI call that shows the modal dialog. AwaitCaller waits on it
        ' once the dialog is closed.
        Dim caller As IAsyncResult = Nothing
        Dim d0 = App.OpenDialog(Sub() F.Button8.PerformClick(), caller)
        Dim dlg = DirectCast(d0, GaltaTec.LyricSyncForm)
        Try
            ' Audio and lyrics are imported through the tool's own buttons.
            For Each pick In {Tuple.Create(dlg.btnImportAudio, song), Tuple.Create(dlg.btnImportLyrics, lrc)}
                ' Snapshot of the open forms, so the file dialog can be found as the one form not
                ' in the list.
                Dim before = Application.OpenForms.Cast(Of Form)().ToList()
                ' BeginInvoke runs the click on the dialog's thread without blocking the test on
                ' the modal file dialog. EndInvoke then waits for the click handler to finish
                ' after the file is chosen.
                Dim done = dlg.BeginInvoke(New Action(Sub() pick.Item1.PerformClick()))
                Dim fd = AppFixture.WaitFor(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) Not before.Contains(x) AndAlso x.Visible AndAlso x.InvokeRequired))
                AppFixture.OnUi(fd, Sub() AppFixture.ChooseFile(fd, pick.Item2))
                dlg.EndInvoke(done)
            Next
            Assert.Equal("音频：三段.wav", AppFixture.OnUi(dlg, Function() dlg.lblAudioSource.Text))
            Assert.Equal(3, AppFixture.OnUi(dlg, Function() dlg.dgvLyrics.Rows.Count))
            ' Plays for about 700 ms, then toggles play off and stamps row 1 with the current
            ' time. The regex allows a stamp from 0.30 to 0.99 s to cover timing jitter.
            AppFixture.OnUi(dlg, Sub() dlg.btnPlay.PerformClick())
            Thread.Sleep(700)
            AppFixture.OnUi(dlg, Sub()
                                     dlg.btnPlay.PerformClick()
                                     dlg.dgvLyrics.CurrentCell = dlg.dgvLyrics.Rows(1).Cells(2)
                                     dlg.btnSetCurrentTime.PerformClick()
                                 End Sub)
            Assert.Equal("播放", AppFixture.OnUi(dlg, Function() dlg.btnPlay.Text))
            Dim stamped = AppFixture.OnUi(dlg, Function() CStr(dlg.dgvLyrics.Rows(1).Cells("colTime").Value))
            Assert.Matches("^00:00\.[3-9]\d$", stamped)
            ' Stamping writes the file at once. The untimed first line is kept, lines are joined
            ' with CRLF, and the byte-order mark is stripped before the comparison.
            Assert.StartsWith("第一段" & vbCrLf & "[" & stamped & "]第二段", File.ReadAllText(lrc, Encoding.UTF8).TrimStart(ChrW(&HFEFF)))

            AppFixture.OnUi(dlg, Sub()
                                     dlg.btnOffsetUp.PerformClick()
                                     dlg.btnOffsetUp.PerformClick()
                                 End Sub)
            ' Each press of btnOffsetUp adds 0.10 s, so two presses give 00:00.20.
            Assert.Equal("00:00.20", AppFixture.OnUi(dlg, Function() dlg.txtOffsetTime.Text))
            AppFixture.OnUi(dlg, Sub() dlg.btnApplyOffset.PerformClick())
            Dim shifted = AppFixture.OnUi(dlg, Function() CStr(dlg.dgvLyrics.Rows(1).Cells("colTime").Value))
            ' Substring(6) takes the hundredths digits of "mm:ss.ff", so the applied offset shows
            ' up as +20 there.
            Assert.Equal(CInt(stamped.Substring(6)) + 20, CInt(shifted.Substring(6)))
            ' A cleared time cell takes back the row's time.
            AppFixture.OnUi(dlg, Sub() dlg.dgvLyrics.Rows(1).Cells("colTime").Value = DBNull.Value)
            Assert.Equal(shifted, AppFixture.OnUi(dlg, Function() CStr(dlg.dgvLyrics.Rows(1).Cells("colTime").Value)))

            AppFixture.OnUi(dlg, Sub() dlg.btnAutoSync.PerformClick())
            ' Waits up to 20 s for recognition to finish, and puts the current status text in the
            ' failure message.
            Assert.True(AppFixture.WaitFor(Function() AppFixture.OnUi(dlg, Function() dlg.lblAutoSyncStatus.Text.StartsWith("识别完成")), 20000), AppFixture.OnUi(dlg, Function() dlg.lblAutoSyncStatus.Text))
            Assert.Equal("识别完成：已自动填入 3 个语音片段，请试听校正。", AppFixture.OnUi(dlg, Function() dlg.lblAutoSyncStatus.Text))
            ' One cue per tone, at 0 s, 1.8 s and 3.6 s, converted to Simplified script by OpenCC.
            Dim lines = AppFixture.OnUi(dlg, Function() dlg.TextBox1.Lines)
            Assert.Equal(3, lines.Length)
            Assert.StartsWith("[00:00.00]语音片段 1", lines(0))
            Assert.Matches("^\[00:01\.(7|8)\d\]语音片段 2$", lines(1))
            Assert.Matches("^\[00:03\.(5|6)\d\]语音片段 3$", lines(2))
        Finally
            ' Closing the dialog in Finally ends its modal loop even after a failed assertion, so
            ' AwaitCaller returns and later tests are not blocked.
            AppFixture.OnUi(dlg, Sub() dlg.Close())
            App.AwaitCaller(caller)
        End Try
    End Sub
End Class

<Collection("app")>
Public Class ShellTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    <Fact>
    Public Sub ShowInFolderOpenLyricsAndProjectFolderStartTheShell()
        Dim bank = App.NewBankWith("外壳", App.MakeWave("shell", 1))
        Dim item = bank.Items(0)
        Dim lrc = Path.Combine(App.Dir, "shell.lrc")
        File.WriteAllText(lrc, "[00:00.10]一句")
        App.SoundMenu(item, Function(f) f.miSoundAddLyrics, Sub(d) AppFixture.ChooseFile(d, lrc))
        For Each pick As Func(Of GaltaTec.Form1, ToolStripMenuItem) In {
                Function(f As GaltaTec.Form1) f.miSoundShowInExplorer, Function(f As GaltaTec.Form1) f.miSoundOpenLyrics, Function(f As GaltaTec.Form1) f.miSoundOpenLyricsFolder}
            ' Resets the status label before each item, so the assertion shows that this item left
            ' the label untouched.
            App.UI(Sub() App.Form.Label5.Text = "-")
            App.SoundMenu(item, pick)
            Assert.Equal("-", App.UI(Function() App.Form.Label5.Text))
        Next
        ' This item is only clicked, with no result checked; any exception would surface through
        ' the UI call.
        App.UI(Sub() App.Form.打开工程目录ToolStripMenuItem.PerformClick())
    End Sub
End Class
