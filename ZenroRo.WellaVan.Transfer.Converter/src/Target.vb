''' <summary>
''' One row of the v1 ListETransfer.edb: a display (slave) that a task is sent to.
''' </summary>
Friend NotInheritable Class Target
    Public Property TaskName As String
    Public Property SlaveName As String
End Class
