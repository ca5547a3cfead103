Imports System.Reflection
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("app")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class

''' <summary>
''' Starts the program as its start does (the My application makes Form1 the main form) on a UI
''' thread of its own, with its project file in a fresh folder and the donation-server stand-in on
''' 127.0.0.1 (tests' App.config), and passes the donation dialog as a user does: waits out its
''' countdown and presses "继续使用".
''' </summary>
Public Class AppFixture
    Implements IDisposable

    Public ReadOnly Form As GaltaTec.Form1
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "galtatec-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly PayShown As Boolean

    Public Sub New()
        IO.Directory.CreateDirectory(Dir)
        GaltaTec.BankManager.SetDataFilePath(Path.Combine(Dir, "默认工程.xml"))
        ' Started from its own folder, where the Windows shell stand-ins (explorer.exe, notepad.exe) are.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Dim server As New GaltaTec.PayServer(18765)
        Dim uiThread As New Thread(Sub() GaltaTec.My.MyProject.Application.Run(New String() {})) With {.IsBackground = True}
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        Form = WaitFor(Function() Application.OpenForms.OfType(Of GaltaTec.Form1)().FirstOrDefault())
        Dim p = WaitFor(Function() Application.OpenForms.OfType(Of GaltaTec.pay)().FirstOrDefault(Function(x) x.InvokeRequired))
        PayShown = p IsNot Nothing
        WaitFor(Function() OnUi(p, Function() p.Button1.Enabled AndAlso p.Button1.Text = "继续使用"), 20000)
        OnUi(p, Sub() p.Button1.PerformClick())
        WaitFor(Function() UI(Function() Form.Enabled))
    End Sub

    Public Shared Function WaitFor(Of T)(probe As Func(Of T), Optional ms As Integer = 15000) As T
        Dim sw = Stopwatch.StartNew()
        Do
            Dim v As T = Nothing
            Try
                v = probe()
            Catch ex As InvalidOperationException
            End Try
            If v IsNot Nothing AndAlso Not v.Equals(False) Then Return v
            If sw.ElapsedMilliseconds > ms Then Return v
            Thread.Sleep(50)
        Loop
    End Function

    Public Shared Function OnUi(Of T)(c As Control, f As Func(Of T)) As T
        Return DirectCast(c.Invoke(f), T)
    End Function

    Public Shared Sub OnUi(c As Control, a As Action)
        c.Invoke(a)
    End Sub

    Public Function UI(Of T)(f As Func(Of T)) As T
        Return OnUi(Form, f)
    End Function

    Public Sub UI(a As Action)
        OnUi(Form, a)
    End Sub

    ''' <summary>Reads a private field of Form1 on the UI thread.</summary>
    Public Function Field(Of T)(name As String) As T
        Dim fi = GetType(GaltaTec.Form1).GetField(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic)
        Return UI(Function() DirectCast(fi.GetValue(If(fi.IsStatic, Nothing, Form)), T))
    End Function

    ''' <summary>Calls a private member of Form1 on the UI thread.</summary>
    Public Function Ask(name As String, ParamArray args As Object()) As Object
        Dim mi = GetType(GaltaTec.Form1).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length >= args.Length)
        Dim full = args.Concat(mi.GetParameters().Skip(args.Length).Select(Function(p) p.DefaultValue)).ToArray()
        Return UI(Function() mi.Invoke(Form, full))
    End Function

    ''' <summary>
    ''' Starts trigger on the UI thread without waiting for it, waits for the window it opens and runs
    ''' handle on that window's thread; returns when trigger has finished.
    ''' </summary>
    Public Sub WithDialog(trigger As Action, handle As Action(Of Form))
        Dim caller As IAsyncResult = Nothing
        Dim dlg = OpenDialog(trigger, caller)
        dlg.Invoke(Sub() handle(dlg))
        AwaitCaller(caller)
    End Sub

    ''' <summary>
    ''' Starts trigger and returns the window it opens, once its handle belongs to the UI thread
    ''' (InvokeRequired): before that, Mono runs an Invoke on the calling thread.
    ''' </summary>
    Public Function OpenDialog(trigger As Action, ByRef caller As IAsyncResult) As Form
        Dim before = UI(Function() Application.OpenForms.Cast(Of Form)().ToList())
        caller = Form.BeginInvoke(trigger)
        Dim dlg = WaitFor(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) Not before.Contains(f) AndAlso f.Visible AndAlso f.InvokeRequired))
        Assert.NotNull(dlg)
        Return dlg
    End Function

    Public Sub AwaitCaller(caller As IAsyncResult)
        Assert.True(caller.AsyncWaitHandle.WaitOne(15000), "the dialog's caller did not return")
        Form.EndInvoke(caller)
    End Sub

    ''' <summary>Stop (Button13), once the update timer has enabled it for the playing sound.</summary>
    Public Sub StopAll()
        WaitFor(Function() UI(Function() Form.Button13.Enabled), 3000)
        UI(Sub() Form.Button13.PerformClick())
    End Sub

    ''' <summary>Clicks the button with this text in a dialog's controls.</summary>
    Public Shared Sub Click(dlg As Form, text As String)
        Find(Of Button)(dlg, Function(b) b.Text = text).PerformClick()
    End Sub

    ''' <summary>A mouse click on a control (the sound buttons take no focus, so PerformClick skips them).</summary>
    Public Sub MouseClick(c As Control)
        Dim onClick = GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic)
        UI(Sub() onClick.Invoke(c, {EventArgs.Empty}))
    End Sub

    Public Shared Function Find(Of T As Control)(root As Control, Optional match As Func(Of T, Boolean) = Nothing) As T
        For Each c As Control In root.Controls
            Dim hit = TryCast(c, T)
            If hit IsNot Nothing AndAlso (match Is Nothing OrElse match(hit)) Then Return hit
            Dim inner = Find(c, match)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>Adds a bank through the list menu's name prompt and drops the files on the button panel.</summary>
    Public Function NewBankWith(name As String, ParamArray files As String()) As GaltaTec.SoundBank
        WithDialog(Sub() Form.miAddBank.PerformClick(),
                   Sub(d)
                       Find(Of TextBox)(d).Text = name
                       Click(d, "确定")
                   End Sub)
        UI(Sub()
               Dim pt = Form.Panel1.PointToScreen(New Point(10, 10))
               Dim data As New DataObject(DataFormats.FileDrop, files)
               Ask("Panel1_DragDrop", Form.Panel1, New DragEventArgs(data, 0, pt.X, pt.Y, DragDropEffects.Copy, DragDropEffects.Copy))
           End Sub)
        Return Field(Of GaltaTec.SoundBank)("_currentBank")
    End Function

    Public Function ButtonOf(item As GaltaTec.SoundItem) As Button
        Return DirectCast(Ask("FindButtonForItem", item), Button)
    End Function

    Public Function Players() As List(Of GaltaTec.PlayerInfo)
        Return UI(Function() Field(Of List(Of GaltaTec.PlayerInfo))("_activePlayers").ToList())
    End Function

    ''' <summary>Opens the sound menu on the item's button and clicks a menu item; handle gets the dialog it opens.</summary>
    Public Sub SoundMenu(item As GaltaTec.SoundItem, menu As Func(Of GaltaTec.Form1, ToolStripMenuItem), Optional handle As Action(Of Form) = Nothing)
        ' A right-click hands the button to the menu as its source control, then shows it.
        Dim setSource = GetType(ContextMenuStrip).GetMethod("SetSourceControl", BindingFlags.Instance Or BindingFlags.NonPublic)
        UI(Sub()
               setSource.Invoke(Form.cmsSound, {ButtonOf(item)})
               Form.cmsSound.Show(ButtonOf(item), New Point(5, 5))
           End Sub)
        Dim pick As Action = Sub()
                                 Form.cmsSound.Close()
                                 menu(Form).PerformClick()
                             End Sub
        If handle Is Nothing Then UI(pick) Else WithDialog(pick, handle)
    End Sub

    ''' <summary>Types a path into the file dialog's name box and confirms.</summary>
    Public Shared Sub ChooseFile(d As Form, file As String)
        Dim name = AppFixture.Find(Of ComboBox)(d, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown AndAlso c.GetType() Is GetType(ComboBox))
        name.Text = file
        AppFixture.Find(Of Button)(d, Function(b) b.Text.Contains("Save") OrElse b.Text.Contains("Open")).PerformClick()
    End Sub

    ''' <summary>Writes a 44.1 kHz sine wave file of the given length (silence where hz = 0), stereo unless told.</summary>
    Public Function MakeWave(name As String, seconds As Double, Optional hz As Double = 440, Optional channels As Integer = 2) As String
        Dim file = Path.Combine(Dir, name & ".wav")
        Dim gen As New SignalGenerator(44100, channels) With {.Frequency = hz, .Gain = If(hz > 0, 0.5, 0)}
        WaveFileWriter.CreateWaveFile16(file, gen.Take(TimeSpan.FromSeconds(seconds)))
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            UI(Sub() Form.Close())
        Catch
        End Try
    End Sub
End Class
