' WCF duplex contract for listing, changing and deleting SSH networks; clients implement
' ISshNetTargetEventSink so the host can call them back.
Imports System.ServiceModel

<ServiceContract(CallbackContract:=GetType(ISshNetTargetEventSink))>
Public Interface ISshNetTargetHost

    <OperationContract()>
    Function GetNetworks() As IEnumerable(Of SshNetwork)

    ''' <summary>
    ''' One-way, so the caller gets no reply or fault back from the service.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub UpdateNetwork(ByVal id As Guid, ByVal name As String, ByVal ipAddr As String,
                      ByVal startPort As Integer, ByVal endPort As Integer,
                      ByVal portsPerChannel As Integer, ByVal isRouter As Boolean)

    <OperationContract(IsOneWay:=True)>
    Sub DeleteNetwork(ByVal id As Guid)

    <OperationContract(IsOneWay:=True)>
    Sub Subscribe()

    <OperationContract(IsOneWay:=True)>
    Sub Unsubscribe()

End Interface
