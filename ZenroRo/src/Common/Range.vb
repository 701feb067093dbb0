Imports System.Runtime.Serialization

Namespace Common
''' <summary>
''' A period from Start up to, not including, End.
''' </summary>
<DataContract(Name:="RangeOf{0}")>
Public Class Range(Of T As IComparable(Of T))

    Public Sub New(ByVal start As T, ByVal [end] As T)
        Me.Start = start
        Me.End = [end]
    End Sub

    <DataMember()>
    Public Property Start As T

    <DataMember()>
    Public Property [End] As T

    Public Function Contains(ByVal value As T) As Boolean
        Return Start.CompareTo(value) <= 0 AndAlso [End].CompareTo(value) > 0
    End Function
End Class
End Namespace
