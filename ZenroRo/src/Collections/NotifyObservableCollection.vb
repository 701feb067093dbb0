Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace Collections
''' <summary>
''' Represents a dynamic data collection that provides change 
''' notifications when the contained items notify that they change.
''' </summary>
''' <typeparam name="T">The type of elements in the collection. Must implement
''' <see cref="INotifyPropertyChanged"/> interface.</typeparam>
<Serializable>
Public Class NotifyObservableCollection(Of T As INotifyPropertyChanged)
    Inherits ObservableCollection(Of T)
    ''' <summary>
    ''' Occurs when any of the properties of the items in this collection
    ''' change.
    ''' </summary>
    Public Event ItemPropertyChanged As EventHandler(Of ItemPropertyChangedEventArgs)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:NotifyObservableCollection`1"/> class that is empty.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:NotifyObservableCollection`1"/> class that contains elements copied 
    ''' from the specified collection.
    ''' </summary>
    ''' <param name="collection">The collection whose elements are copied ot this collection.</param>
    Public Sub New(collection As IEnumerable(Of T))
        MyBase.New(collection)
        ' The base constructor fills the list directly instead of through InsertItem, so handlers
        ' for the copied items have to be attached here.
        InitializeHandlers()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the "ObservableCollection" class that contains elements 
    ''' copied from the specified list
    ''' </summary>
    ''' <param name="list">The list whose elements are copied to the new list.</param>
    ''' <remarks>
    ''' The elements are copied onto the "ObservableCollection" in the same order they are read by 
    ''' the enumerator of the list.
    ''' </remarks>
    Public Sub New(list As IList(Of T))
        MyBase.New(list)
        InitializeHandlers()
    End Sub

    Private Sub InitializeHandlers()
        For index As Integer = 0 To Me.Items.Count - 1
            ' Null entries are kept in the list but never subscribed.
            If Me.Items(index) Is Nothing Then Continue For
            AddHandler Me.Items(index).PropertyChanged,
                       AddressOf HandleItemPropertyChanged
        Next
    End Sub
#End Region

#Region "Overrides of ObservableCollection(Of T)"
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        MyBase.InsertItem(index, item)
        If item Is Nothing Then Return
        AddHandler item.PropertyChanged, AddressOf HandleItemPropertyChanged
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' The handler is detached while the index still refers to the outgoing item.
        If Me.Items(index) IsNot Nothing Then _
            RemoveHandler Me.Items(index).PropertyChanged,
                          AddressOf HandleItemPropertyChanged
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As T)
        ' The handler moves from the outgoing item to the incoming one. After MyBase.SetItem,
        ' Items(index) is the new item.
        If Me.Items(index) IsNot Nothing Then _
            RemoveHandler Me.Items(index).PropertyChanged,
                          AddressOf HandleItemPropertyChanged
        MyBase.SetItem(index, item)
        If Me.Items(index) IsNot Nothing Then _
            AddHandler Me.Items(index).PropertyChanged,
                       AddressOf HandleItemPropertyChanged
    End Sub

    Protected Overrides Sub ClearItems()
        ' Handlers are detached before the base clears the list, because afterwards the items can
        ' no longer be reached.
        For Each item As T In Me.Items
            If item IsNot Nothing Then _
                RemoveHandler item.PropertyChanged,
                              AddressOf HandleItemPropertyChanged
        Next
        MyBase.ClearItems()
    End Sub
#End Region

#Region "Watching Item's Property Changes"
    ''' <summary>
    ''' An item added twice is subscribed twice, so one change raises ItemPropertyChanged twice,
    ''' both times with the index of its first occurrence.
    ''' </summary>
    Private Sub HandleItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim item As T
        Try
            ' Senders that are not of type T are ignored rather than reported.
            item = CType(sender, T)
        Catch exc As InvalidCastException
            Return
        End Try

        If item Is Nothing Then Return

        ' An item that can no longer be found produces no event.
        Dim index = Me.IndexOf(item)
        If index < 0 Then Return

        OnItemPropertyChanged(
            New ItemPropertyChangedEventArgs(index, e.PropertyName))
    End Sub

    ''' <summary>
    ''' Derived classes can override this to intercept or suppress item notifications.
    ''' </summary>
    Protected Overridable Sub OnItemPropertyChanged(ByVal e As ItemPropertyChangedEventArgs)
        RaiseEvent ItemPropertyChanged(Me, e)
    End Sub
#End Region
End Class
End Namespace
