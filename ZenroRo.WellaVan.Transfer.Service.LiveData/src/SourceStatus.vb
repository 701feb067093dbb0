Imports System.Xml.Linq

''' <summary>
''' Represents the status of data source and when it was last activated, along with all data that has been last collected
''' from the input in the event of an error if elements are not complete.
''' </summary>
''' <remarks>
''' The source status is used when passing information from a live data source to core data and for the generation of
''' the data as a user interface from the client.
''' </remarks>
Public NotInheritable Class SourceStatus

    ''' <summary>
    ''' Both streams are stored and returned as given; this class never subscribes to them.
    ''' </summary>
    Private ReadOnly _status As IObservable(Of LiveDataEventArgs)
    Private ReadOnly _data As IObservable(Of XElement)

    ''' <summary>
    ''' Nothing for either argument throws ArgumentNullException; there is no default empty
    ''' stream.
    ''' </summary>
    Public Sub New(status As IObservable(Of LiveDataEventArgs),
                   data As IObservable(Of XElement))
        If status Is Nothing Then Throw New ArgumentNullException("status")
        If data Is Nothing Then Throw New ArgumentNullException("data")
        _status = status
        _data = data
    End Sub

    Public ReadOnly Property Status As IObservable(Of LiveDataEventArgs)
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property Data As IObservable(Of XElement)
        Get
            Return _data
        End Get
    End Property

End Class
