''' <summary>
''' Describes one file extension with an optional description and turns it into file dialog filter
''' text, a Description|*.ext pair; several pairs are joined with | and the shared AllFiles pair can
''' be appended. For example, New Extension("txt") gives TXT Files (*.txt)|*.txt, and AllFiles gives
''' All Files (*.*)|*.*. The shared overloads take Extension or String collections and all build the
''' same joined form.
''' </summary>
Public Class Extension
    Private ReadOnly _extension As String
    Private ReadOnly _description As String

    Public Shared ReadOnly AllFiles As New Extension("*", "All Files")

    Public Sub New(extension As String)
        Me.New(extension, Nothing)
    End Sub

    Public Sub New(extension As String, description As String)
        ' An empty string is rejected as well as null, so every instance has text for its *.ext
        ' pattern.
        If String.IsNullOrEmpty(extension) Then Throw New ArgumentNullException("extension")

        Me._extension = extension
        Me._description = description
    End Sub

    Public ReadOnly Property Extension() As String
        Get
            Return Me._extension
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            ' Without a description, one is built from the upper-cased extension, so csv becomes
            ' CSV Files (*.csv).
            If String.IsNullOrEmpty(Me._description) Then
                Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} Files (*.{1})", [Extension].ToUpperInvariant(), [Extension])
            End If

            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} (*.{1})", _description, [Extension])
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.ToFileDialogFilter()
    End Function

    Public Function ToFileDialogFilter() As String
        Return Me.ToFileDialogFilter(False)
    End Function

    Public Function ToFileDialogFilter(appendAllFiles As Boolean) As String
        Dim result = Me.Description & "|*." & [Extension]

        If (appendAllFiles) Then
            Return result & "|" & AllFiles.ToFileDialogFilter()
        End If

        Return result
    End Function

    Public Shared Function ToFileDialogFilter(extensions() As Extension, appendAllFiles As Boolean) As String
        Return ToFileDialogFilter(CType(extensions, IEnumerable(Of Extension)), appendAllFiles)
    End Function


    ''' <summary>
    ''' Each pair is followed by |, and TrimEnd removes the last one. So {txt, csv} without AllFiles
    ''' gives TXT Files (*.txt)|*.txt|CSV Files (*.csv)|*.csv. A null or empty collection gives an
    ''' empty string, or only the AllFiles pair.
    ''' </summary>
    Public Shared Function ToFileDialogFilter(extensions As IEnumerable(Of Extension), appendAllFiles As Boolean) As String
        Dim result As New Text.StringBuilder()

        If extensions IsNot Nothing Then
            For Each e As ZenroRo.Extension In extensions
                result.Append(e.ToFileDialogFilter())
                result.Append("|")
            Next e
        End If

        If appendAllFiles Then
            result.Append(AllFiles.ToFileDialogFilter())
        End If

        Return result.ToString().TrimEnd("|"c)
    End Function

    Public Shared Function ToFileDialogFilter(extensions() As String, appendAllFiles As Boolean) As String
        ' A null array returns an empty string even when appendAllFiles is True, unlike the
        ' IEnumerable overloads.
        If extensions Is Nothing Then Return String.Empty
        Return ToFileDialogFilter(Array.ConvertAll(Of String, Extension)(extensions, AddressOf StringToExtension), appendAllFiles)
    End Function

    Public Shared Function ToFileDialogFilter(extensions As IEnumerable(Of String), appendAllFiles As Boolean) As String
        Dim result As New Text.StringBuilder()

        If extensions IsNot Nothing Then
            For Each e As String In extensions
                result.Append(New Extension(e).ToFileDialogFilter())
                result.Append("|")
            Next e
        End If

        If appendAllFiles Then
            result.Append(AllFiles.ToFileDialogFilter())
        End If

        Return result.ToString().TrimEnd("|"c)
    End Function

    Private Shared Function StringToExtension(extString As String) As Extension
        Return New Extension(extString)
    End Function

End Class
