''' <summary>
''' Where the converted files go: a folder (DirectoryDataSaver) or an export zip (ExportDataSaver).
''' </summary>
Friend Interface IDataSaver
    Inherits IDisposable

    ''' <summary>
    ''' Copies a task's file in under Tasks/&lt;taskId&gt;.
    ''' </summary>
    Sub Copy(ByVal fileName As String, ByVal taskId As Guid)
    Sub Save(ByVal fileName As String, ByVal data As XElement)
End Interface
