Imports Microsoft.Win32

<Collection("app")>
Public Class StartTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    <Fact>
    Public Sub StartShowsDonationDialogThenMainWindowUnregistered()
        Assert.True(App.PayShown)
        Assert.True(App.UI(Function() App.Form.Visible AndAlso App.Form.Enabled))
        ' The machine code comes from the WMI stand-in's disk serial, and no start registers it.
        Dim code = App.Field(Of String)("hdsnzcm")
        Assert.Matches("^[0-9a-f]{6}$", code)
        Using rk = Registry.CurrentUser.OpenSubKey("SoftWare\ledsys")
            Assert.Null(rk?.GetValue("HDSN_Player"))
        End Using
    End Sub
End Class
