''' <summary>
''' Represents pre-transformed data that has been fetched from a source.
''' </summary>
Public NotInheritable Class SourceData

    ''' <summary>
    ''' Immutable holder; both values are fixed at construction and the class cannot be
    ''' inherited.
    ''' </summary>
    Private ReadOnly _data As String
    Private ReadOnly _lastModified As DateTime

    ''' <summary>
    ''' No argument checks: data may be Nothing, and HttpDataProvider passes DateTime.MinValue
    ''' when no date is known.
    ''' </summary>
    Public Sub New(data As String, lastModified As DateTime)
        _data = data
        _lastModified = lastModified
    End Sub

    ''' <summary>
    ''' Raw data.
    ''' </summary>
    Public ReadOnly Property Data As String
        Get
            Return _data
        End Get
    End Property

    ''' <summary>
    ''' Last modified date of the data source.
    ''' </summary>
    Public ReadOnly Property LastModified As Date
        Get
            Return _lastModified
        End Get
    End Property

End Class
