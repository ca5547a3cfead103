Imports System.Xml.Linq

''' <summary>The rules the jobs rest on: project file, lyrics parsing, time and timecode text, hotkey text.</summary>
<Collection("app")>
Public Class RulesTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    ''' <summary>Runs body with the project file pointed at a scratch file, then points it back.</summary>
    Private Sub WithProjectFile(file As String, body As Action)
        Dim original = GaltaTec.BankManager.GetDataFilePath()
        Try
            App.UI(Sub() GaltaTec.BankManager.SetDataFilePath(file))
            App.UI(body)
        Finally
            App.UI(Sub() GaltaTec.BankManager.SetDataFilePath(original))
        End Try
    End Sub

    <Fact>
    Public Sub ProjectFileKeepsPagesBanksAndItemSettingsAndClampsOnLoad()
        Dim file = Path.Combine(App.Dir, "rules-project.xml")
        ' Every field is set away from its default, so the round-trip comparison catches any
        ' setting the file drops.
        Dim item As New GaltaTec.SoundItem("名字", "/tmp/a.wav", 12.5, "Ctrl+F1") With {
            .GridX = 2, .GridY = 1, .HasPlayed = True, .StartFrac = 0.25, .EndFrac = 0.75, .LyricsFile = "/tmp/a.lrc",
            .SingleLoop = True, .PitchSemitones = -3, .SpeedRatio = 1.5, .MidiChannel = 5, .MidiNote = 61, .MidiVelocity = 90,
            .MidiReceiveEnabled = False, .MidiSendEnabled = False, .MtcEnabled = True, .ScheduleTimeText = "2026-12-16 08:00:00", .ScheduleRestore = True}
        ' Four pages with banks only on page 1, so empty pages must also survive the save.
        Dim pages As New List(Of List(Of GaltaTec.SoundBank)) From {
            New List(Of GaltaTec.SoundBank), New List(Of GaltaTec.SoundBank) From {New GaltaTec.SoundBank("B页"), New GaltaTec.SoundBank("第二")},
            New List(Of GaltaTec.SoundBank), New List(Of GaltaTec.SoundBank)}
        pages(1)(0).Items.Add(item)
        Dim loaded As List(Of List(Of GaltaTec.SoundBank)) = Nothing
        WithProjectFile(file, Sub()
                                  GaltaTec.BankManager.SavePages(pages)
                                  ' The argument is the number of banks per page, used when a file
                                  ' has no pages.
                                  loaded = GaltaTec.BankManager.LoadPages(5)
                              End Sub)
        Assert.Equal({0, 2, 0, 0}, loaded.Select(Function(p) p.Count).ToArray())
        Assert.Equal({"B页", "第二"}, loaded(1).Select(Function(b) b.Name).ToArray())
        Dim back = loaded(1)(0).Items.Single()
        ' Uses reflection so new properties are compared without editing the test. WaveformPeaks
        ' and any name ending in "Error" are left out.
        For Each prop In GetType(GaltaTec.SoundItem).GetProperties().Where(Function(p) p.Name <> "WaveformPeaks" AndAlso Not p.Name.EndsWith("Error"))
            Assert.Equal(prop.GetValue(item), prop.GetValue(back))
        Next

        ' Out-of-range values are clamped when read back.
        Dim xdoc = XDocument.Load(file)
        Dim x = xdoc.Descendants("Item").Single()
        ' Over-range values: pitch 20 is clamped to 12, note 300 to 127, and speed 9 to 3.0.
        x.Element("PitchSemitones").Value = "20"
        x.Element("MidiNote").Value = "300"
        x.Element("SpeedRatio").Value = "9"
        xdoc.Save(file)
        WithProjectFile(file, Sub() loaded = GaltaTec.BankManager.LoadPages(5))
        back = loaded(1)(0).Items.Single()
        Assert.Equal(12, back.PitchSemitones)
        Assert.Equal(127, back.MidiNote)
        Assert.Equal(3.0, back.SpeedRatio)
    End Sub

    <Fact>
    Public Sub MissingBrokenAndLegacyProjectFilesLoad()
        Dim missing = Path.Combine(App.Dir, "missing.xml")
        Dim broken = Path.Combine(App.Dir, "broken.xml")
        ' Truncated XML, which must not stop loading.
        File.WriteAllText(broken, "<SoundBanks><Page>")
        Dim legacy = Path.Combine(App.Dir, "legacy.xml")
        ' Seven Bank elements with no Page wrapper around them.
        File.WriteAllText(legacy, "<SoundBanks>" & String.Concat(Enumerable.Range(1, 7).Select(Function(i) $"<Bank name=""b{i}""/>")) & "</SoundBanks>")
        Dim result As List(Of List(Of GaltaTec.SoundBank)) = Nothing
        For Each f In {missing, broken}
            WithProjectFile(f, Sub() result = GaltaTec.BankManager.LoadPages(5))
            ' A missing or unreadable file loads as four empty pages.
            Assert.Equal(4, result.Count)
            Assert.All(result, Sub(p) Assert.Empty(p))
        Next
        ' Banks from a file without pages are split five to a page.
        WithProjectFile(legacy, Sub() result = GaltaTec.BankManager.LoadPages(5))
        Assert.Equal({5, 2}, result.Take(2).Select(Function(p) p.Count).ToArray())
    End Sub

    <Fact>
    Public Sub LyricsParserReadsTimeTagsAndKeepsOtherText()
        ' Header tags are kept as text with TimeMs -1. Two tags on one line give two entries.
        ' "01:02.5" reads as 62500 ms, and "00:03:25" with a colon before the fraction reads as
        ' 3250 ms. Blank and untimed lines stay with -1.
        Dim lines = GaltaTec.LyricsParser.ParseLines("[ar:歌手]" & vbCrLf & "[00:01.50][01:02.5]副歌" & vbLf & vbLf & "[00:03:25]第二行" & vbLf & "没有时间")
        Assert.Equal({"[ar:歌手]", "副歌", "副歌", "", "第二行", "没有时间"}, lines.Select(Function(l) l.Text).ToArray())
        Assert.Equal({-1, 1500, 62500, -1, 3250, -1}, lines.Select(Function(l) l.TimeMs).ToArray())
        Dim ms As Integer
        Assert.True(GaltaTec.LyricsParser.TryParseTime("02:03.456", ms))
        ' 2 * 60000 + 3 * 1000 + 456 = 123456.
        Assert.Equal(123456, ms)
        ' Rejected: 60 seconds, four fraction digits, non-numeric text, no colon, and an extra
        ' part.
        For Each bad In {"00:60.00", "1:02.3456", "abc", "01", "01:02.5:3"}
            Assert.False(GaltaTec.LyricsParser.TryParseTime(bad, ms), bad)
        Next
    End Sub

    <Fact>
    Public Sub TimeLabelsAndMtcTimecodeText()
        ' 65.439 gives .43, so hundredths are cut off, not rounded. Times of an hour or more gain
        ' an hour field. NaN shows as zeros.
        Assert.Equal("01:05.43", App.Ask("FormatTime", 65.439))
        Assert.Equal("1:02:05.50", App.Ask("FormatTime", 3725.5))
        Assert.Equal("00:00.00", App.Ask("FormatTime", Double.NaN))
        ' 75.5 s at 30 fps is 1 min 15 s plus 0.5 * 30 = 15 frames.
        Assert.Equal("MTC" & Environment.NewLine & "00:01:15:15", App.Ask("FormatMtcTimecode", 75.5))
        ' Hours wrap after 24.
        Assert.Equal("MTC" & Environment.NewLine & "01:00:00:00", App.Ask("FormatMtcTimecode", 25 * 3600.0))
    End Sub

    <Fact>
    Public Sub HotkeyTextPutsModifiersInOneOrder()
        ' Modifiers come out as Ctrl, Alt, Shift whatever their flag order. A modifier key pressed
        ' alone gives just its name.
        Assert.Equal("Ctrl+Alt+Shift+F5", App.Ask("KeyDataToString", Keys.Shift Or Keys.Control Or Keys.Alt Or Keys.F5))
        Assert.Equal("Ctrl", App.Ask("KeyDataToString", Keys.Control Or Keys.ControlKey))
    End Sub

    <Fact>
    Public Sub FilesDroppedOnAnOccupiedCellGoToTheNearestFreeCells()
        Dim bank = App.NewBankWith("落点", App.MakeWave("o1", 0.2), App.MakeWave("o2", 0.2))
        App.UI(Sub()
                   Dim pt = App.Form.Panel1.PointToScreen(New Point(10, 10))
                   ' Drops a wave and a text file at (10, 10) on Panel1, a cell that is already
                   ' taken; DragEventArgs take screen coordinates. Only the wave is added, and it
                   ' goes to the free cell (2, 0).
                   App.Ask("Panel1_DragDrop", App.Form.Panel1, New DragEventArgs(New DataObject(DataFormats.FileDrop, {App.MakeWave("o3", 0.2), Path.Combine(App.Dir, "readme.txt")}), 0, pt.X, pt.Y, DragDropEffects.Copy, DragDropEffects.Copy))
               End Sub)
        Assert.Equal(3, bank.Items.Count)
        Assert.Equal(3, bank.Items.Select(Function(i) New Point(i.GridX, i.GridY)).Distinct().Count())
        Assert.Equal(New Point(2, 0), New Point(bank.Items(2).GridX, bank.Items(2).GridY))
    End Sub
End Class
