Imports System.Windows
Imports ZenroRo.UI

Public Class DotFontTests
    <Fact>
    Public Sub SavedFontLoadsWithTheSamePatterns()
        Dim font As New DotFont(3, 2)
        font.SetDots("A"c, Dots.Parse("01,10,11"))
        font.SetDots(ChrW(200), Dots.Parse("11,00,01"))
        font.SetDots(ChrW(&H20AC), Dots.Parse("10,01,10"))

        Dim loaded As New DotFont(1, 1)
        Using stream As New MemoryStream()
            font.Save(stream)
            Assert.Contains("Character=""0xC8""", Text.Encoding.UTF8.GetString(stream.ToArray()))
            stream.Position = 0
            loaded.Load(stream)
        End Using

        Assert.Equal("01,10,11", loaded.GetDots("A"c).ToString())
        Assert.Equal("11,00,01", loaded.GetDots(ChrW(200)).ToString())
        Assert.Equal("10,01,10", loaded.GetDots(ChrW(&H20AC)).ToString())
        ' A character without an entry is blank, at the font's size.
        Assert.Equal("00,00,00", loaded.GetDots("B"c).ToString())
    End Sub

    <Theory>
    <InlineData("<DotMatrixFont><Dots Character=""A"">01,10</Dots><Dots Character=""A"">11,11</Dots></DotMatrixFont>")>
    <InlineData("<DotMatrixFont><Dots Character=""A"">01,1</Dots></DotMatrixFont>")>
    Public Sub BadFontFileIsAFormatError(xml As String)
        Dim font As New DotFont(2, 2)
        font.SetDots("Z"c, Dots.Parse("11,11"))
        Using stream As New MemoryStream(Text.Encoding.UTF8.GetBytes(xml))
            Assert.Throws(Of FileFormatException)(Sub() font.Load(stream))
        End Using
    End Sub
End Class
