Imports Xunit
Imports ZenroRo.CommandLine

Public Class CommandLineTests
    Public Class Options
        <CommandLineParameter(Position:=0, Mandatory:=True)>
        Public Property Source As String
        <CommandLineParameter(Position:=1)>
        Public Property Destination As String
        <CommandLineParameter(), CommandLineAlias("all")>
        Public Property Tasks As Boolean
        <CommandLineParameter()>
        Public Property Name As String
        <CommandLineParameter()>
        Public Property Tag As String
    End Class

    <Fact>
    Public Sub ParsesPositionsSwitchesAndUniquePrefixes()
        Dim result = Parser.Parse(Of Options)({"in", "-na", "Bob", "-AL", "out"})
        Assert.Equal("in", result.Source)
        Assert.Equal("out", result.Destination)
        Assert.Equal("Bob", result.Name)
        Assert.True(result.Tasks)
    End Sub

    <Fact>
    Public Sub ReportsEachKindOfError()
        Assert.Throws(Of ParameterNotDefinedException)(Function() Parser.Parse(Of Options)({"in", "-zzz"}))
        Assert.Throws(Of MissingValueException)(Function() Parser.Parse(Of Options)({"in", "-name"}))
        Assert.Throws(Of MissingValueException)(Function() Parser.Parse(Of Options)({"-name", "-tasks", "in"}))
        Assert.Throws(Of MissingParametersException)(Function() Parser.Parse(Of Options)({"-tasks"}))
        Assert.Throws(Of ParseException)(Function() Parser.Parse(Of Options)({"a", "b", "c"}))
        Dim ambiguous = Assert.Throws(Of AmbiguousMatchException)(Function() Parser.Parse(Of Options)({"in", "-ta", "x"}))
        Assert.Equal({"Tasks", "Tag"}, ambiguous.Matches)
    End Sub
End Class
