' Keeps a dot matrix font as a map from characters to Dots glyphs, plus the rows and columns that
' size a blank glyph. GetDots and SetDots copy glyphs with Dots.Clone, so the font does not keep
' the Dots object a caller passes in, and GetDots does not hand out the stored one. Load reads XML
' whose root holds Rows and Columns attributes and whose Dots children hold a Character attribute
' and glyph text for Dots.Parse. Save writes that same shape, so a saved font loads back. The file
' overloads open a FileStream and hand it to the stream overloads.
Imports System.Globalization
Imports System.IO
Imports System.Resources
Imports System.Windows
Imports System.Xml
Imports System.Xml.Linq

Public Class DotFont
    Private Const InvalidDimensionMessage As String = "The number of {0} must be greater than 0."
    Private fontData As New Dictionary(Of Char, Dots)
    Private rows As Integer
    Private columns As Integer

    ''' <summary>
    ''' Rejects zero or negative sizes before any field is set.
    ''' </summary>
    Public Sub New(ByVal rows As Integer, ByVal columns As Integer)
        If rows <= 0 Then
            Throw New ArgumentOutOfRangeException("rows", String.Format(CultureInfo.CurrentCulture, InvalidDimensionMessage, "rows"))
        End If

        If columns <= 0 Then
            Throw New ArgumentOutOfRangeException("columns", String.Format(CultureInfo.CurrentCulture, InvalidDimensionMessage, "columns"))
        End If

        Me.rows = rows
        Me.columns = columns
    End Sub

    ''' <summary>
    ''' Rows and columns come from the file, defaulting to 7 and 5 when its root lacks them.
    ''' </summary>
    Public Sub New(ByVal fileName As String)
        Load(fileName)
    End Sub

    ''' <summary>
    ''' A character with no glyph yields a new empty Dots of the font's size rather than Nothing.
    ''' </summary>
    Public Function GetDots(ByVal key As Char) As Dots
        If fontData.ContainsKey(key) Then
            Return fontData(key).Clone()
        Else
            Return New Dots(rows, columns)
        End If
    End Function

    ''' <summary>
    ''' Nothing deletes the glyph for key, and does nothing if there is none; otherwise the clone
    ''' replaces any earlier glyph.
    ''' </summary>
    Public Sub SetDots(ByVal key As Char, ByVal dots As Dots)
        If dots Is Nothing Then
            If fontData.ContainsKey(key) Then
                fontData.Remove(key)
            End If
        Else
            If fontData.ContainsKey(key) Then
                fontData(key) = dots.Clone()
            Else
                fontData.Add(key, dots.Clone())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a FileFormatException is rewrapped, to add the file as its source Uri; open errors such
    ''' as a missing file pass through.
    ''' </summary>
    Public Sub Load(ByVal fileName As String)
        Try
            Using fileStream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Load(fileStream)
            End Using
        Catch e As FileFormatException
            Throw New FileFormatException(New Uri(fileName, UriKind.RelativeOrAbsolute), e.Message, e.InnerException)
        End Try
    End Sub

    ''' <summary>
    ''' Malformed XML, a bad Character value, a repeated character or unparsable glyph text all
    ''' surface as one FileFormatException.
    ''' </summary>
    Public Sub Load(ByVal stream As Stream)
        Try
            Dim root As XElement
            Using reader As XmlReader = XmlReader.Create(stream, New XmlReaderSettings() With {.CloseInput = False})
                root = XElement.Load(reader)
            End Using

            ' Old glyphs are dropped first, so Load replaces the font instead of merging into it.
            fontData.Clear()
            For Each xe As XElement In From e In root.<Dots> Select e
                Dim key As Char
                ' One character is taken literally, so "7" is the digit seven. Longer values are
                ' codes: "0xC8" is read as hex 200 and "65" as decimal 65, which is 'A'. Both must
                ' fit a Byte.
                If xe.@Character.Length = 1 Then
                    key = xe.@Character(0)
                Else
                    If xe.@Character.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                        key = Convert.ToChar(Byte.Parse(xe.@Character.Substring(2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture))
                    Else
                        key = Convert.ToChar(Byte.Parse(xe.@Character, CultureInfo.InvariantCulture))
                    End If
                End If

                fontData.Add(key, Dots.Parse(xe.Value))
            Next

            If root.Attribute("Rows") IsNot Nothing Then
                rows = Integer.Parse(root.@Rows, CultureInfo.InvariantCulture)
            Else
                rows = 7
            End If

            If root.Attribute("Columns") IsNot Nothing Then
                columns = Integer.Parse(root.@Columns, CultureInfo.InvariantCulture)
            Else
                columns = 5
            End If

        Catch e As Exception
            Throw New FileFormatException("The specified file is not a dot matrix font file.", e)
        End Try
    End Sub

    Public Sub Save(ByVal fileName As String)
        Using fileStream As New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None)
            Save(fileStream)
        End Using
    End Sub

    Public Sub Save(ByVal stream As Stream)
        ' Entries are written sorted by character. Codes of 128 to 255 are written as hex, for
        ' example 200 as "0xC8", and higher codes as the character itself; Load reads both back.
        Dim root As XElement = <DotMatrixFont Rows=<%= rows %> Columns=<%= columns %>>
                                            <%= From kv In fontData _
                                                Order By kv.Key _
                                                Select <Dots Character=<%= If(Convert.ToInt32(kv.Key) >= 128 AndAlso Convert.ToInt32(kv.Key) <= 255, String.Format(CultureInfo.InvariantCulture, "0x{0:X}", Convert.ToInt32(kv.Key)), CStr(kv.Key)) %>><%= kv.Value.ToString() %></Dots> %>
                                        </DotMatrixFont>

        ' CloseOutput False keeps the caller's stream open; Flush writes buffered XML into it
        ' before the writer is disposed.
        Using xw As XmlWriter = XmlWriter.Create(stream, New XmlWriterSettings With {.Indent = True, .CloseOutput = False})
            root.Save(xw)
            xw.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Each glyph is cloned, so the copy and the original can be edited independently.
    ''' </summary>
    Public Function Clone() As DotFont
        Dim result As New DotFont(rows, columns)
        For Each kv As KeyValuePair(Of Char, Dots) In fontData
            result.fontData.Add(kv.Key, kv.Value.Clone())
        Next
        Return result
    End Function
End Class
