Imports Xunit
Public Class Probe
    <Fact>
    Public Sub Env()
        Assert.Equal("hello", Environment.GetEnvironmentVariable("H006_PROBE"))
    End Sub
End Class
