' Holds the settings of a weather source: an update interval, a station, a display name and a
' customer id, all sent as data members. Each setter raises PropertyChanged only on a change.
' Through ISourceAddress it yields a main and a backup feed address carrying the customer id,
' station and display name. It also yields one transform resource and the display name as an extra
' variable.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract()>
Public NotInheritable Class WeatherSource
    Implements ISourceAddress

    Public Const SourceName = "Weather"

    Private _updateFrequency As TimeSpan = TimeSpan.FromMinutes(5)
    Private _station As String
    Private _displayName As String
    Private _customerId As String

    <DataMember()>
    Public Property UpdateFrequency As TimeSpan Implements ISourceAddress.UpdateFrequency
        Get
            Return _updateFrequency
        End Get
        Set(value As TimeSpan)
            If value <> _updateFrequency Then
                _updateFrequency = value
                OnPropertyChanged("UpdateFrequency")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Station As String
        Get
            Return _station
        End Get
        Set(value As String)
            ' VB's <> treats Nothing and an empty string as equal, so switching between them
            ' raises no event, unlike CustomerId's ordinal check.
            If value <> _station Then
                _station = value
                OnPropertyChanged("Station")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set(value As String)
            If value <> _displayName Then
                _displayName = value
                OnPropertyChanged("DisplayName")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property CustomerId As String Implements ISourceAddress.CustomerId
        Get
            Return _customerId
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _customerId, StringComparison.Ordinal) = False Then
                _customerId = value
                OnPropertyChanged("CustomerId")
            End If
        End Set
    End Property

    Private ReadOnly Property Inputs As IEnumerable(Of String) Implements ISourceAddress.Inputs
        Get
            ' Arguments fill {0} customer id, {1} station and {2} display name in that order;
            ' station "X Y" becomes st=X%20Y, and a Nothing value leaves its parameter empty.
            Return WebSourceHelper.FormatUriEncodedWithBackup("qk={0}&fd=w1&st={1}&dn={2}", _customerId, _station, _displayName)
        End Get
    End Property

    Private ReadOnly Property Transforms As IEnumerable(Of String) Implements ISourceAddress.Transforms
        Get
            Return {"resource://Transforms/DoNothing.xsl"}
        End Get
    End Property

    Public ReadOnly Property Name As String Implements ISourceAddress.Name
        Get
            Return SourceName
        End Get
    End Property

    Private ReadOnly Property AdditionalVariables As IEnumerable(Of Tuple(Of String, Object)) Implements ISourceAddress.AdditionalVariables
        Get
            ' A Nothing display name becomes an empty string, so the variable's value is never
            ' Nothing.
            Return {Tuple.Create(Of String, Object)("displayName", If(DisplayName, String.Empty))}
        End Get
    End Property

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
