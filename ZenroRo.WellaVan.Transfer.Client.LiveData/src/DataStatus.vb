Imports System.ComponentModel

''' <summary>
''' Last status of one stage (an input, a transform or the display) of a Live Data task, for the
''' lights and the error popup of the status display.
''' </summary>
Public NotInheritable Class DataStatus
    Implements INotifyPropertyChanged

    Private _addresses As IEnumerable(Of String)
    Private _status As SourceComponentStatus = SourceComponentStatus.Unknown
    Private _error As Exception
    Private _nextRunTime As DateTime?
    Private _lastUpdated As DateTime?
    Private _data As String

    ''' <summary>
    ''' The addresses whose events this status shows; Nothing for the display.
    ''' </summary>
    Public Sub New(addresses As IEnumerable(Of String))
        _addresses = If(addresses, Enumerable.Empty(Of String)())
    End Sub

    Public Property Addresses As IEnumerable(Of String)
        Get
            Return _addresses
        End Get
        Set(value As IEnumerable(Of String))
            _addresses = If(value, Enumerable.Empty(Of String)())
            OnPropertyChanged("Addresses")
        End Set
    End Property

    Public Property Status As SourceComponentStatus
        Get
            Return _status
        End Get
        Set(value As SourceComponentStatus)
            If value = _status Then Return
            _status = value
            OnPropertyChanged("Status")
        End Set
    End Property

    Public Property [Error] As Exception
        Get
            Return _error
        End Get
        Set(value As Exception)
            If value Is _error Then Return
            _error = value
            OnPropertyChanged("Error")
        End Set
    End Property

    Public Property NextRunTime As DateTime?
        Get
            Return _nextRunTime
        End Get
        Set(value As DateTime?)
            _nextRunTime = value
            OnPropertyChanged("NextRunTime")
        End Set
    End Property

    Public Property LastUpdated As DateTime?
        Get
            Return _lastUpdated
        End Get
        Set(value As DateTime?)
            _lastUpdated = value
            OnPropertyChanged("LastUpdated")
        End Set
    End Property

    Public Property Data As String
        Get
            Return _data
        End Get
        Set(value As String)
            If String.Equals(value, _data, StringComparison.Ordinal) Then Return
            _data = value
            OnPropertyChanged("Data")
        End Set
    End Property

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class

''' <summary>
''' The input and transform statuses of one source.
''' </summary>
Public NotInheritable Class DataStatusPair

    Private ReadOnly _input As DataStatus
    Private ReadOnly _transform As DataStatus

    Public Sub New(inputs As IEnumerable(Of String), transforms As IEnumerable(Of String))
        _input = New DataStatus(inputs)
        _transform = New DataStatus(transforms)
    End Sub

    Public ReadOnly Property Input As DataStatus
        Get
            Return _input
        End Get
    End Property

    Public ReadOnly Property Transform As DataStatus
        Get
            Return _transform
        End Get
    End Property

End Class
