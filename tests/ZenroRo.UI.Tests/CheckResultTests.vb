Imports ZenroRo.WellaVan.Transfer.Client.Plugins

Public Class CheckResultTests
    <Fact>
    Public Sub CheckReturnsTheFirstInvalidItem()
        Dim checks = 0
        Dim result = CheckResult.Check({1, -2, -3}, Function(i)
                                                       checks += 1
                                                       Return If(i > 0, CheckResult.Valid, CheckResult.Invalid("bad " & i))
                                                   End Function)
        Assert.False(result.IsValid)
        Assert.Equal("bad -2", result.Message)
        Assert.Equal(2, checks)
        Assert.True(CheckResult.Check(New Integer() {}, Function(i) CheckResult.Invalid("never")).IsValid)
    End Sub
End Class
