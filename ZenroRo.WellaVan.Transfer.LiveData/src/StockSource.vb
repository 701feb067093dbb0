' Holds the settings of a stock source: an update interval, a customer id and three symbols, all
' sent as data members. Each setter raises PropertyChanged only when the stored value really
' changes. Inputs, Transforms and AdditionalVariables are private implementations, so callers
' reach them only through ISourceAddress. Inputs uses WebSourceHelper to build a main and a backup
' feed address from the customer id.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract()>
Public NotInheritable Class StockSource
    Implements ISourceAddress

    Public Const SourceName = "Stock"

    ''' <summary>
    ''' New instances start with a five-minute interval.
    ''' </summary>
    Private _updateFrequency As TimeSpan = TimeSpan.FromMinutes(5)
    Private _customerId As String
    ''' <summary>
    ''' Default symbols for a newly constructed instance.
    ''' </summary>
    Private _symbol1 As String = "DJIA"
    Private _symbol2 As String = "NASDAQ"
    Private _symbol3 As String = "S&P 500"

    <DataMember()>
    Public Property UpdateFrequency As TimeSpan Implements ISourceAddress.UpdateFrequency
        Get
            Return _updateFrequency
        End Get
        Set(ByVal value As TimeSpan)
            ' TimeSpan compares by value, so assigning the same interval raises no event.
            If value <> _updateFrequency Then
                _updateFrequency = value
                OnPropertyChanged("UpdateFrequency")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property CustomerId As String Implements ISourceAddress.CustomerId
        Get
            Return _customerId
        End Get
        Set(ByVal value As String)
            ' Ordinal comparison: a change only in letter case raises the event, and Nothing and
            ' an empty string count as different values.
            If String.Equals(value, _customerId, StringComparison.Ordinal) = False Then
                _customerId = value
                OnPropertyChanged("CustomerId")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Symbol1 As String
        Get
            Return _symbol1
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _symbol1, StringComparison.Ordinal) = False Then
                _symbol1 = value
                OnPropertyChanged("Symbol1")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Symbol2 As String
        Get
            Return _symbol2
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _symbol2, StringComparison.Ordinal) = False Then
                _symbol2 = value
                OnPropertyChanged("Symbol2")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Symbol3 As String
        Get
            Return _symbol3
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _symbol3, StringComparison.Ordinal) = False Then
                _symbol3 = value
                OnPropertyChanged("Symbol3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Yields the main address, then the backup. For example, customer id "a b" gives the base URI
    ''' followed by "qk=a%20b&amp;fd=s1"; a Nothing id leaves qk empty.
    ''' </summary>
    Private ReadOnly Property Inputs As IEnumerable(Of String) Implements ISourceAddress.Inputs
        Get
            Return WebSourceHelper.FormatUriEncodedWithBackup("qk={0}&fd=s1", _customerId)
        End Get
    End Property

    Private ReadOnly Property Transforms As IEnumerable(Of String) Implements ISourceAddress.Transforms
        Get
            ' One transform, given as a resource path.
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
            ' An empty sequence rather than Nothing, so callers can enumerate it without a null
            ' check.
            Return Enumerable.Empty(Of Tuple(Of String, Object))()
        End Get
    End Property

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so setters may call this at any time.
    ''' </summary>
    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
