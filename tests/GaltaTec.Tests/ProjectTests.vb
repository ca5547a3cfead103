''' <summary>
''' Tests for the project menu. ProjectMenu opens the title-bar menu through Button18, checks that
''' it is showing, closes it and then clicks the chosen item inside WithDialog, so the handle
''' callback can answer the dialog that item opens. The save-and-load test writes two project files
''' and switches between them, and checks that banks, the current bank and a private auto-play flag
''' come back; its Finally block restores the data file path, the last project path and the flag.
''' The other tests check the About dialog and that an unhandled exception raised in a paint handler
''' is written to crash.log.
''' </summary>
<Collection("app")>
Public Class ProjectTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    ''' <summary>Opens the 工程 menu (Button18) and picks an item; handle gets the dialog it opens.</summary>
    Private Sub ProjectMenu(menu As Func(Of GaltaTec.Form1, ToolStripMenuItem), handle As Action(Of Form))
        App.UI(Sub() F.Button18.PerformClick())
        Assert.True(App.UI(Function() F.TitleBarMenu.Visible))
        App.WithDialog(Sub()
                           F.TitleBarMenu.Close()
                           menu(F).PerformClick()
                       End Sub, handle)
    End Sub

    <Fact>
    Public Sub SaveProjectAsAndLoadProjectSwitchBetweenProjects()
        Dim first = Path.Combine(App.Dir, "第一工程.xml"), second = Path.Combine(App.Dir, "第二工程.xml")
        Dim original = GaltaTec.BankManager.GetDataFilePath()
        Dim lastProject = CStr(App.Ask("GetLastProjectPath"))
        Dim autoPlay = GetType(GaltaTec.Form1).GetField("_lyricsAutoPlayEnabled", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim autoPlayFirst = App.Field(Of Boolean)("_lyricsAutoPlayEnabled")
        Try
            App.NewBankWith("工程一", App.MakeWave("p1", 1))
            ProjectMenu(Function(f) f.工程另存为ToolStripMenuItem, Sub(d) AppFixture.ChooseFile(d, first))
            App.UI(Sub() autoPlay.SetValue(F, Not autoPlayFirst))
            Assert.True(File.Exists(first))
            Assert.Equal("工程另存：第一工程.xml", App.UI(Function() F.Label5.Text))
            ProjectMenu(Function(f) f.工程另存为ToolStripMenuItem, Sub(d) AppFixture.ChooseFile(d, second))
            App.NewBankWith("只在工程二", App.MakeWave("p2", 1))

            ProjectMenu(Function(f) f.载入工程ToolStripMenuItem, Sub(d) AppFixture.ChooseFile(d, first))
            Assert.Equal("工程已载入：第一工程.xml", App.UI(Function() F.Label5.Text))
            Dim names = App.Field(Of List(Of List(Of GaltaTec.SoundBank)))("_pages").SelectMany(Function(p) p).Select(Function(b) b.Name).ToList()
            Assert.Contains("工程一", names)
            Assert.DoesNotContain("只在工程二", names)
            ' The UI state comes back too: the bank that was current when the project was saved.
            Assert.Equal("工程一", App.Field(Of GaltaTec.SoundBank)("_currentBank").Name)
            Assert.Equal(autoPlayFirst, App.Field(Of Boolean)("_lyricsAutoPlayEnabled"))

            ProjectMenu(Function(f) f.载入工程ToolStripMenuItem, Sub(d) AppFixture.ChooseFile(d, second))
            Assert.Equal("只在工程二", App.Field(Of GaltaTec.SoundBank)("_currentBank").Name)
        Finally
            App.UI(Sub()
                       autoPlay.SetValue(F, autoPlayFirst)
                       GaltaTec.BankManager.SetDataFilePath(original)
                       App.Ask("SetLastProjectPath", lastProject)
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub AboutShowsTheProgramInformation()
        ProjectMenu(Function(f) f.关于ToolStripMenuItem,
                    Sub(d)
                        Assert.Contains(d.Controls.OfType(Of Label)(), Function(l) l.Text.Contains("GaltaTec"))
                        d.Close()
                    End Sub)
    End Sub

    <Fact>
    Public Sub UnhandledUiErrorIsWrittenToCrashLog()
        Dim log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "crash.log")
        File.Delete(log)
        ' An error in a window message handler (here a paint) that nothing catches.
        Dim thrown = False
        Dim handler As PaintEventHandler = Sub(s, e)
                                               If thrown Then Return
                                               thrown = True
                                               Throw New InvalidOperationException("界面线程未处理的错误")
                                           End Sub
        App.UI(Sub()
                   AddHandler App.Form.Label5.Paint, handler
                   App.Form.Label5.Invalidate()
               End Sub)
        Assert.True(AppFixture.WaitFor(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("界面线程未处理的错误"), 5000))
        App.UI(Sub() RemoveHandler App.Form.Label5.Paint, handler)
    End Sub
End Class
