Namespace Collections
''' <summary>
''' Tells which item of a <see cref="NotifyObservableCollection(Of T)"/> changed which property.
''' </summary>
Public Class ItemPropertyChangedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal index As Integer, ByVal propertyName As String)
        Me.Index = index
        Me.PropertyName = propertyName
    End Sub

    Public ReadOnly Property Index As Integer
    Public ReadOnly Property PropertyName As String
End Class
End Namespace
