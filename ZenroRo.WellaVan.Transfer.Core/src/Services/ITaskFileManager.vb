Imports System.ServiceModel

Namespace Services
''' <summary>
''' Declares a WCF contract whose two operations are request-reply, because IsOneWay defaults to
''' false.
''' </summary>
<ServiceContract()>
Public Interface ITaskFileManager

    ''' <summary>
    ''' Callers block until the returned file collection arrives.
    ''' </summary>
    <OperationContract>
    Function CheckTaskFiles(task As Guid, files As IEnumerable(Of TaskFile)) As IEnumerable(Of TaskFile)

    <OperationContract>
    Sub UpdateTaskFiles(files As TaskFileData)

End Interface
End Namespace
