Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Xunit
Imports ZenroRo.Collections

Public Class CollectionTests
    Private Class Item
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Sub Touch(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub
    End Class

    <Fact>
    Public Sub MirrorFollowsItsBaseAndKeepsReplacedItems()
        Dim source As New ObservableCollection(Of Integer)({1, 2, 3})
        Dim mirror = MirrorObservableCollection.Create(Of Integer, String, ObservableCollection(Of Integer))(source, Function(i) "#" & i)
        source.Add(4)
        source.RemoveAt(0)
        source.Move(0, 2)
        Assert.Equal({"#3", "#4", "#2"}, mirror)
        mirror(0) = "mine"
        source(0) = 30
        source(1) = 40
        Assert.Equal({"mine", "#40", "#2"}, mirror)
        Assert.Throws(Of InvalidOperationException)(Sub() mirror.Add("x"))
        source.Clear()
        Assert.Empty(mirror)
    End Sub

    <Fact>
    Public Sub NotifyCollectionReportsItemChangesUntilRemoved()
        Dim a As New Item(), b As New Item()
        Dim list As New NotifyObservableCollection(Of Item)({a})
        list.Add(b)
        Dim seen As New List(Of String)
        AddHandler list.ItemPropertyChanged, Sub(s, e) seen.Add(e.Index & e.PropertyName)
        b.Touch("X")
        a.Touch("Y")
        list.Remove(a)
        a.Touch("Z")
        list.Clear()
        b.Touch("W")
        Assert.Equal({"1X", "0Y"}, seen)
    End Sub
End Class
