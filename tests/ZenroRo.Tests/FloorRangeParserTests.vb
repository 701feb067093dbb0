Imports Xunit

Public Class FloorRangeParserTests
    <Fact>
    Public Sub ExpandsAndCompresses()
        Dim parser As New FloorRangeParser(FloorRangeOptions.AllowAlphaPrefix Or FloorRangeOptions.AllowReverseRanges)
        Assert.Equal({"1", "2", "3", "B2", "B3", "5", "4", "x"}, parser.Parse("1-3,B2-3,5-4,x"))
        Assert.Equal("1-3,B2-3,5-4,x", parser.ToRangeString({"1", "2", "3", "B2", "B3", "5", "4", "x"}))
        Assert.Equal("1-3,5-6,3,3", New FloorRangeParser().ToRangeString({1, 2, 3, 5, 6, 3, 3}))
        ' A separator that means something in a pattern stands for itself.
        Assert.Equal({"1", "2", "3"}, FloorRangeParser.Parse("1+3", FloorRangeOptions.None, ","c, "+"c))
    End Sub

    <Fact>
    Public Sub HandlesInvalidRangesByOption()
        Assert.Equal({"5-3", "-2"}, FloorRangeParser.Parse("5-3,-2", FloorRangeOptions.None))
        Assert.Equal({"7"}, FloorRangeParser.Parse("5-3,,B1-2,7", FloorRangeOptions.RemoveInvalidRanges Or FloorRangeOptions.RemoveEmptyEntries))
        Dim ex = Assert.Throws(Of InvalidRangeException)(Function() FloorRangeParser.Parse("1,5-3", FloorRangeOptions.ThrowOnInvalidRange))
        Assert.Equal("5-3", ex.Entry)
        Assert.Equal("Range starting numbers must be less than the ending numbers.", ex.Message)
        Assert.Throws(Of InvalidRangeException)(Function() FloorRangeParser.Parse("B2-C4", FloorRangeOptions.AllowAlphaPrefix Or FloorRangeOptions.RequireMatchingPrefix Or FloorRangeOptions.ThrowOnInvalidRange))
        Assert.Equal({"B2", "B3"}, FloorRangeParser.Parse("B2-B3", FloorRangeOptions.AllowAlphaPrefix Or FloorRangeOptions.RequireMatchingPrefix))
    End Sub
End Class
