' Holds the serialized settings of a task: a polling flag and rate, a TaskFile and a list of
' ScheduledMessageControl items. Every change to its own properties, to any TaskFile property, to
' any item of the list or to the list itself is re-raised as one PropertyChanged event of this
' object, named with a path such as "Collection.X" or "Controls[i].P". Handlers are wired in the
' constructor and rewired by the private setters whenever a new TaskFile or list is assigned.
' RunMode always reads as System and is left out of serialized data.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports ZenroRo.Collections
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.Common
Imports System.Globalization

''' <summary>
''' Deserialization does not run the constructor or field initializers, so the Controls and
''' Collection setters re-attach handlers when a value is assigned.
''' </summary>
<DataContract()>
Public NotInheritable Class ScheduledMessageTaskInfo : Implements IRunnableTaskInfo, INotifyPropertyChanged
    Public Const TaskTypeName As String = "Scheduled Message"
    Public Const TransferPriority As Integer = 5
    Public Const ServiceAddress As String = "/Tasks/ScheduledMessage"
    Private _polled As Boolean
    Private _pollRate As TimeSpan
    Private _collection As New TaskFile
    Private _controls As New NotifyObservableCollection(Of ScheduledMessageControl)

    Public Sub New()
        AddHandler _controls.ItemPropertyChanged, AddressOf OnControlPropertyChanged
        AddHandler _controls.CollectionChanged, AddressOf OnControlsChanged
        AddHandler _collection.PropertyChanged, AddressOf OnCollectionPropertyChanged
    End Sub

    <IgnoreDataMember()>
    Private Property IRunnableTaskInfo_RunMode() As RunMode Implements IRunnableTaskInfo.RunMode
        Get
            ' The value is fixed; the empty setter discards any assigned mode.
            Return RunMode.System
        End Get
        Set(ByVal value As RunMode)

        End Set
    End Property

    <DataMember()>
    Public Property Polled() As Boolean
        Get
            Return _polled
        End Get
        Set(value As Boolean)
            ' Equal values return early, so assigning the current value raises no event.
            If value = _polled Then Return

            _polled = value
            OnPropertyChanged("Polled")
        End Set
    End Property

    <DataMember()>
    Public Property PollRate() As TimeSpan
        Get
            Return _pollRate
        End Get
        Set(value As TimeSpan)
            If value = _pollRate Then Return

            _pollRate = value
            OnPropertyChanged("PollRate")
        End Set
    End Property

    <DataMember()>
    Public Property Collection() As TaskFile
        Get
            Return _collection
        End Get
        Private Set(value As TaskFile)
            ' The handler moves from the old TaskFile to the new one, so a replaced file's changes
            ' stop being relayed; a Nothing value is accepted and leaves no handler attached.
            If _collection IsNot Nothing Then
                RemoveHandler _collection.PropertyChanged, AddressOf OnCollectionPropertyChanged
            End If
            _collection = value
            If _collection IsNot Nothing Then
                AddHandler _collection.PropertyChanged, AddressOf OnCollectionPropertyChanged
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Controls() As NotifyObservableCollection(Of ScheduledMessageControl)
        Get
            Return _controls
        End Get
        Private Set(value As NotifyObservableCollection(Of ScheduledMessageControl))
            ' Nothing is rejected, and the same instance returns before any handler is touched or
            ' a change is raised.
            If value Is Nothing Then Throw New ArgumentNullException("value")
            If value Is _controls Then Return

            ' On a deserialized instance the field can still be Nothing here, so there are no
            ' handlers to remove.
            If _controls IsNot Nothing Then
                RemoveHandler _controls.ItemPropertyChanged, AddressOf OnControlPropertyChanged
                RemoveHandler _controls.CollectionChanged, AddressOf OnControlsChanged
            End If

            _controls = value
            If _controls IsNot Nothing Then
                AddHandler _controls.ItemPropertyChanged, AddressOf OnControlPropertyChanged
                AddHandler _controls.CollectionChanged, AddressOf OnControlsChanged
            End If
            OnPropertyChanged("Controls")
        End Set
    End Property

#Region "Notification"
    Private Sub OnControlPropertyChanged(ByVal sender As Object, ByVal e As ItemPropertyChangedEventArgs)
        ' An edit to property P of the item at index 2 is reported as "Controls[2].P"; the
        ' invariant culture keeps the index format independent of locale.
        OnPropertyChanged(String.Format(CultureInfo.InvariantCulture, "Controls[{0}].{1}", e.Index, e.PropertyName))
    End Sub

    Private Sub OnControlsChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Adds, removes, moves, replaces and resets are all reported as a change of Controls as a
        ' whole.
        OnPropertyChanged("Controls")
    End Sub

    Private Sub OnCollectionPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        OnPropertyChanged("Collection." & e.PropertyName)
    End Sub

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        ' With no subscribers attached, RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region 'Notification
End Class
