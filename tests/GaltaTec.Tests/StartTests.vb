Imports Microsoft.Win32

''' <summary>
''' xUnit runs the tests of the "app" collection one after another and passes each class the single
''' AppFixture of that collection, so the form, open dialogs and registry state carry over between
''' tests.
''' </summary>
<Collection("app")>
Public Class StartTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    <Fact>
    Public Sub StartShowsDonationDialogThenMainWindowUnregistered()
        ' The start sequence must have shown the pay dialog before the main form became usable.
        Assert.True(App.PayShown)
        ' Both flags are checked because the main form stays disabled while the blocking pay
        ' dialog is open.
        Assert.True(App.UI(Function() App.Form.Visible AndAlso App.Form.Enabled))
        ' The machine code comes from the WMI stand-in's disk serial, and no start registers it.
        Dim code = App.Field(Of String)("hdsnzcm")
        ' The code is six lowercase hex characters.
        Assert.Matches("^[0-9a-f]{6}$", code)
        Assert.NotEmpty(GaltaTec.pay.GetDiskSerial0())
        ' Comparing with a fresh ComputeRegCode result checks that the field holds the same value
        ' the pay dialog computes.
        Assert.Equal(GaltaTec.pay.ComputeRegCode(), code)
        Using rk = Registry.CurrentUser.OpenSubKey("SoftWare\ledsys")
            ' The null-conditional treats a missing key the same as a missing value, and either
            ' one counts as unregistered.
            Assert.Null(rk?.GetValue("HDSN_Player"))
        End Using
    End Sub
End Class

<Collection("app")>
Public Class DonationTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    <Fact>
    Public Sub DonateShowsOrderAmountAndQrAndPollsPendingWithoutRegistering()
        App.UI(Sub() App.Ask("ShowPayBlocking"))
        ' InvokeRequired is only true once the dialog's handle exists on another thread, so this
        ' waits until the dialog has actually been created.
        Dim p = AppFixture.WaitFor(Function() Application.OpenForms.OfType(Of GaltaTec.pay)().FirstOrDefault(Function(x) x.InvokeRequired))
        Assert.False(App.UI(Function() App.Form.Enabled))
        ' Button2 is enabled only after a delay, so the test allows up to 10 s.
        Assert.True(AppFixture.WaitFor(Function() AppFixture.OnUi(p, Function() p.Button2.Enabled), 10000))
        AppFixture.OnUi(p, Sub() p.Button2.PerformClick())
        ' The first click switches Button2 to the confirm-payment step and fills the amount, order
        ' and QR image.
        Assert.True(AppFixture.WaitFor(Function() AppFixture.OnUi(p, Function() p.Button2.Text = "我已付款，进行审批"), 10000))
        Assert.Equal("捐助金额：¥ 20.00", AppFixture.OnUi(p, Function() p.LabelAmount.Text))
        Assert.NotNull(AppFixture.OnUi(p, Function() p.PictureBox1.Image))
        AppFixture.OnUi(p, Sub() p.Button2.PerformClick())
        ' The second click starts polling, and the status stays on the pending prefix because no
        ' approval arrives.
        Assert.True(AppFixture.WaitFor(Function() AppFixture.OnUi(p, Function() p.LabelStatus.Text.StartsWith("等待审批...（")), 10000))
        Assert.Matches("^订单号：\d+$", AppFixture.OnUi(p, Function() p.LabelOrder.Text))
        ' Button1 closes the dialog, and the main form must re-enable within 3 s.
        AppFixture.OnUi(p, Sub() p.Button1.PerformClick())
        Assert.True(AppFixture.WaitFor(Function() App.UI(Function() App.Form.Enabled), 3000))
        Using rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SoftWare\ledsys")
            Assert.Null(rk?.GetValue("HDSN_Player"))
        End Using
    End Sub
End Class
