Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Settings of a Live Data task: the collection sent to the displays, the sources polled for data
''' and the merged display data last produced from them. Deserialization does not run the
''' constructor, so the private setters attach the change handlers.
''' </summary>
<DataContract()>
<KnownType(GetType(GenericSource)), KnownType(GetType(StockSource)), KnownType(GetType(WeatherSource))>
Public NotInheritable Class LiveDataTaskInfo
    Implements INotifyPropertyChanged

    Private _collection As TaskFile
    Private _sources As ObservableCollection(Of ISourceAddress)
    Private _customerId As String
    Private _displayData As String

    Public Sub New()
        Collection = New TaskFile()
        Sources = New ObservableCollection(Of ISourceAddress)()
    End Sub

    ''' <summary>
    ''' A change to any property of the task file is reported as "Collection".
    ''' </summary>
    <DataMember()>
    Public Property Collection As TaskFile
        Get
            Return _collection
        End Get
        Private Set(value As TaskFile)
            If _collection IsNot Nothing Then RemoveHandler _collection.PropertyChanged, AddressOf OnCollectionPropertyChanged
            _collection = value
            If _collection IsNot Nothing Then AddHandler _collection.PropertyChanged, AddressOf OnCollectionPropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' Adding, removing or replacing a source is reported as "Sources".
    ''' </summary>
    <DataMember()>
    Public Property Sources As ObservableCollection(Of ISourceAddress)
        Get
            Return _sources
        End Get
        Private Set(value As ObservableCollection(Of ISourceAddress))
            If _sources IsNot Nothing Then RemoveHandler _sources.CollectionChanged, AddressOf OnSourcesChanged
            _sources = value
            If _sources IsNot Nothing Then AddHandler _sources.CollectionChanged, AddressOf OnSourcesChanged
        End Set
    End Property

    <DataMember()>
    Public Property CustomerId As String
        Get
            Return _customerId
        End Get
        Set(value As String)
            _customerId = value
        End Set
    End Property

    ''' <summary>
    ''' The merged source data as XML text. Written by the service on every update, so it raises no
    ''' change notification (that would restart the running task).
    ''' </summary>
    <DataMember()>
    Public Property DisplayData As String
        Get
            Return _displayData
        End Get
        Set(value As String)
            _displayData = value
        End Set
    End Property

    Private Sub OnCollectionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        OnPropertyChanged("Collection")
    End Sub

    Private Sub OnSourcesChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        OnPropertyChanged("Sources")
    End Sub

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
