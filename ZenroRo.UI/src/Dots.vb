Imports System.Globalization
Imports System.Text

''' <summary>
''' A pattern of on and off dots, Rows by Columns. Changing Rows or Columns keeps the dots that
''' fit the new size. The text form, read by Parse and written by ToString, gives each row as
''' 1s and 0s with commas between rows: "010,101".
''' </summary>
Public Class Dots
    Private _dots As Boolean(,)
    Private _rows As Integer
    Private _columns As Integer

    Public Sub New(ByVal rows As Integer, ByVal columns As Integer)
        _rows = rows
        _columns = columns
        ReDim _dots(rows - 1, columns - 1)
    End Sub

    ''' <summary>
    ''' Raised by SetDot when a dot changes; setting a dot to the value it has raises nothing.
    ''' </summary>
    Public Event DotChanged As EventHandler(Of DotChangedEventArgs)

    Public Property Rows As Integer
        Get
            Return _rows
        End Get
        Set(value As Integer)
            Resize(value, _columns)
        End Set
    End Property

    Public Property Columns As Integer
        Get
            Return _columns
        End Get
        Set(value As Integer)
            Resize(_rows, value)
        End Set
    End Property

    Private Sub Resize(ByVal rows As Integer, ByVal columns As Integer)
        If rows = _rows AndAlso columns = _columns Then Return
        Dim resized(rows - 1, columns - 1) As Boolean
        For i = 0 To Math.Min(rows, _rows) - 1
            For j = 0 To Math.Min(columns, _columns) - 1
                resized(i, j) = _dots(i, j)
            Next
        Next
        _dots = resized
        _rows = rows
        _columns = columns
    End Sub

    Public Function GetDot(ByVal row As Integer, ByVal column As Integer) As Boolean
        Return _dots(row, column)
    End Function

    Public Sub SetDot(ByVal row As Integer, ByVal column As Integer, ByVal value As Boolean)
        If _dots(row, column) = value Then Return
        _dots(row, column) = value
        RaiseEvent DotChanged(Me, New DotChangedEventArgs(row, column))
    End Sub

    Public Function Clone() As Dots
        ' The copy gets the dots but none of the DotChanged handlers.
        Dim result As New Dots(_rows, _columns)
        result._dots = CType(_dots.Clone(), Boolean(,))
        Return result
    End Function

    Public Overrides Function ToString() As String
        Dim text As New StringBuilder()
        For i = 0 To _rows - 1
            If i > 0 Then text.Append(","c)
            For j = 0 To _columns - 1
                text.Append(If(_dots(i, j), "1"c, "0"c))
            Next
        Next
        Return text.ToString()
    End Function

    ''' <summary>
    ''' White space around each row is ignored, so a pattern may be written one row a line.
    ''' Rows of unequal length or characters other than 0 and 1 throw FormatException.
    ''' </summary>
    Public Shared Function Parse(ByVal s As String) As Dots
        If s Is Nothing Then Throw New ArgumentNullException("s")
        Dim lines = s.Split(","c).Select(Function(l) l.Trim()).ToArray()
        If lines.Length = 0 OrElse lines(0).Length = 0 Then Throw New FormatException("A dot pattern needs at least one row and column.")

        Dim result As New Dots(lines.Length, lines(0).Length)
        For i = 0 To lines.Length - 1
            If lines(i).Length <> result._columns Then
                Throw New FormatException(String.Format(CultureInfo.CurrentCulture, "Row {0} of the dot pattern has {1} columns instead of {2}.", i + 1, lines(i).Length, result._columns))
            End If
            For j = 0 To result._columns - 1
                Select Case lines(i)(j)
                    Case "1"c
                        result._dots(i, j) = True
                    Case "0"c
                    Case Else
                        Throw New FormatException(String.Format(CultureInfo.CurrentCulture, "'{0}' is not a dot; use 0 or 1.", lines(i)(j)))
                End Select
            Next
        Next
        Return result
    End Function
End Class
