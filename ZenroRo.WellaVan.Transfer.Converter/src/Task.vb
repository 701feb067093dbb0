''' <summary>
''' One row of the v1 TaskETransfer.edb; every value is kept as text.
''' </summary>
Friend NotInheritable Class Task
    Public Property TaskName As String
    Public Property CollectionFilename As String
    Public Property SendDateTime As String
    Public Property RunDateTime As String
End Class
