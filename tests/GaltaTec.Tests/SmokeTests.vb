Public Class SmokeTests
    <Fact>
    Public Sub Runs()
        Assert.Equal("C4", "C4")
        Assert.NotNull(Configuration.ConfigurationManager.AppSettings("PayApiBase"))
    End Sub
End Class
