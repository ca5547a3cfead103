''' <summary>
''' Runs bank management through the shared Form1 of the "app" collection fixture, so every step
''' runs on, or is handed to, the form's UI thread. One test covers the page buttons and the list
''' menu's add, rename, move and delete prompts on page 3. The other covers a folder dropped on the
''' list and the 添加文件夹 import. The form is shared with the other test classes in the collection, so
''' each test makes banks under its own names and checks them through private fields read by
''' reflection.
''' </summary>
<Collection("app")>
Public Class BankTests
    ''' <summary>
    ''' The one fixture instance xUnit passes to every class in the "app" collection.
    ''' </summary>
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    ''' <summary>
    ''' The list box belongs to the UI thread, so its items are turned into text there.
    ''' </summary>
    Private Function PageBanks() As List(Of String)
        Return App.UI(Function() F.ListBox1.Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToList())
    End Function

    ''' <summary>
    ''' The menu click is started without waiting. Its name dialog is filled and confirmed on that
    ''' dialog's thread, and the call returns once the click handler has returned.
    ''' </summary>
    Private Sub Prompt(menu As ToolStripMenuItem, text As String)
        App.WithDialog(Sub() menu.PerformClick(),
                       Sub(d)
                           AppFixture.Find(Of TextBox)(d).Text = text
                           AppFixture.Click(d, "确定")
                       End Sub)
    End Sub

    <Fact>
    Public Sub PageButtonsAndBankMenuAddRenameMoveDelete()
        ' Button4 selects page index 3, so the banks added below land in _pages(3).
        App.UI(Sub() F.Button4.PerformClick())
        Assert.Equal(3, App.Field(Of Integer)("_currentPage"))
        Prompt(F.miAddBank, "甲")
        Prompt(F.miAddBank, "乙")
        Prompt(F.miAddBank, "   ")
        Assert.Equal("合集名不能为空", App.UI(Function() F.Label5.Text))
        ' A taken name asks again; cancelling the second prompt adds nothing.
        Dim caller As IAsyncResult = Nothing
        ' OpenDialog is used here instead of WithDialog because the handler opens a second prompt
        ' before it returns. The caller is kept so it can be awaited after that prompt is
        ' cancelled.
        Dim d1 = App.OpenDialog(Sub() F.miAddBank.PerformClick(), caller)
        AppFixture.OnUi(d1, Sub()
                                AppFixture.Find(Of TextBox)(d1).Text = "甲"
                                AppFixture.Click(d1, "确定")
                            End Sub)
        ' The second prompt must be a window other than d1, with the same title, visible and owned
        ' by the UI thread.
        Dim d2 = AppFixture.WaitFor(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x IsNot d1 AndAlso x.Text = "添加音乐合集" AndAlso x.Visible AndAlso x.InvokeRequired))
        Assert.Equal("合集已存在！甲", App.UI(Function() F.Label5.Text))
        AppFixture.OnUi(d2, Sub() AppFixture.Click(d2, "取消"))
        App.AwaitCaller(caller)
        ' This is the page's live list, so the later asserts see renames, moves and deletes
        ' without reading the field again.
        Dim banks = App.Field(Of List(Of List(Of GaltaTec.SoundBank)))("_pages")(3)
        Assert.Equal({"甲", "乙"}, banks.Select(Function(b) b.Name).ToArray())

        ' The rename changes banks(1), 乙, which was the last bank added and is the selected one.
        Prompt(F.miRenameBank, "丙")
        Assert.Equal("丙", banks(1).Name)
        ' Up swaps the selected bank with the one above it: [甲, 丙] becomes [丙, 甲].
        App.UI(Sub() F.miBankUp.PerformClick())
        Assert.Equal({"丙", "甲"}, banks.Select(Function(b) b.Name).ToArray())
        ' With the project file locked the move still happens, and a message says it was not saved.
        Using lock = New FileStream(GaltaTec.BankManager.GetDataFilePath(), FileMode.Open, FileAccess.Read, FileShare.None)
            ' While the FileShare.None handle is open, the program cannot write the project file.
            ' The move still gives [甲, 丙], and a dialog titled 保存工程 appears.
            App.WithDialog(Sub() F.miBankDown.PerformClick(), Sub(d)
                                                                  Assert.Equal("保存工程", d.Text)
                                                                  d.Close()
                                                              End Sub)
        End Using
        Assert.Equal({"甲", "丙"}, banks.Select(Function(b) b.Name).ToArray())
        ' Setting DialogResult answers the delete confirmation with Yes and closes it. 丙 is
        ' removed, and the remaining 甲 becomes the current bank.
        App.WithDialog(Sub() F.miDeleteBank.PerformClick(), Sub(d) d.DialogResult = DialogResult.Yes)
        Assert.Equal({"甲"}, banks.Select(Function(b) b.Name).ToArray())
        Assert.Equal("甲", App.Field(Of GaltaTec.SoundBank)("_currentBank").Name)

        ' Button1 returns to page 0. 甲 lives only on page 3, so it is not listed there.
        App.UI(Sub() F.Button1.PerformClick())
        Assert.Equal(0, App.Field(Of Integer)("_currentPage"))
        Assert.DoesNotContain("甲", PageBanks())
    End Sub

    <Fact>
    Public Sub FolderDroppedOnTheListOrImportedBecomesABank()
        ' The folder holds a wave at its top level, another in a subfolder and a text file. Only
        ' the two waves become items.
        Dim folder = Path.Combine(App.Dir, "现场合集")
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.Move(App.MakeWave("f1", 1), Path.Combine(folder, "f1.wav"))
        File.Move(App.MakeWave("f2", 1), Path.Combine(folder, "sub", "f2.wav"))
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "not audio")
        ' The list box's drop handler is called directly with a FileDrop that holds only the
        ' folder path.
        App.UI(Sub() App.Ask("ListBox1_DragDrop", F.ListBox1, New DragEventArgs(New DataObject(DataFormats.FileDrop, {folder}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)))
        Dim bank = App.Field(Of GaltaTec.SoundBank)("_currentBank")
        Assert.Equal("现场合集", bank.Name)
        ' The names are sorted first because the order of the items is not asserted.
        Assert.Equal({"f1", "f2"}, bank.Items.Select(Function(i) i.Name).OrderBy(Function(n) n).ToArray())
        Assert.All(bank.Items, Sub(i) Assert.True(i.GridX >= 0 AndAlso App.ButtonOf(i) IsNot Nothing))
        Assert.Contains("现场合集", PageBanks().First(Function(s) s.Contains("现场合集")))

        ' 添加文件夹 takes the folder of the name confirmed in its file dialog.
        Dim second = Path.Combine(App.Dir, "第二文件夹")
        Directory.CreateDirectory(second)
        File.Move(App.MakeWave("f3", 1), Path.Combine(second, "f3.wav"))
        ' The typed name 选择此文件夹 does not exist. Only the folder of the confirmed path is imported,
        ' which gives 第二文件夹 with its one wave.
        App.WithDialog(Sub() F.添加文件夹ToolStripMenuItem.PerformClick(), Sub(d) AppFixture.ChooseFile(d, Path.Combine(second, "选择此文件夹")))
        Assert.Equal("已导入合集：第二文件夹（1 个）", App.UI(Function() F.Label5.Text))
        Assert.Equal("f3", App.Field(Of GaltaTec.SoundBank)("_currentBank").Items.Single().Name)
    End Sub
End Class
