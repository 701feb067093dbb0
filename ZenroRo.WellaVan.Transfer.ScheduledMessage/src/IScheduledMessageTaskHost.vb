Imports System.ServiceModel

''' <summary>
''' WCF service contract; TestDirectory is its one remote operation.
''' </summary>
<ServiceContract()>
Public Interface IScheduledMessageTaskHost
    <OperationContract()>
    Function TestDirectory(ByVal directory As String) As Boolean
End Interface
