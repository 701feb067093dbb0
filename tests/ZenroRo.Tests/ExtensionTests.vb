Imports Xunit
Imports ZenroRo.Extensions

Public Class ExtensionTests
    <Fact>
    Public Sub ConvertsAndSearches()
        Assert.Equal("01 AB", New Byte() {1, 171}.ToHexString())
        Assert.Equal(New Byte() {1, 171}, "01 AB".GetHexBytes())
        Assert.Equal({1, 2}, {5, 8, 9, 2}.IndexesWhere(Function(x) x > 6).ToArray())
        Assert.Equal(7, XElement.Parse("<a>7</a>").ParseOrDefault(Function(s As String) Integer.Parse(s), 3))
        Assert.Equal(3, CType(Nothing, XElement).ParseOrDefault(Function(s As String) Integer.Parse(s), 3))
    End Sub
End Class
