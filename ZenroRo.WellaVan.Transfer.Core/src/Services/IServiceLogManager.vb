Imports System.ServiceModel

Namespace Services
    <ServiceContract()>
    Public Interface IServiceLogManager
        <OperationContract()>
        Function GetLogNames() As String()

        <OperationContract()>
        Function GetLogData(ByVal name As String) As IO.Stream

        <OperationContract()>
        Sub DeleteLogs()

        <OperationContract()>
        Function GetTaskData() As IO.Stream

        <OperationContract()>
        Function GetTargetData() As IO.Stream

        ''' <summary>
        ''' Each import takes its stream as the only parameter, the shape WCF needs for a streamed
        ''' request body; the export and log operations likewise return a bare Stream.
        ''' </summary>
        <OperationContract()>
        Sub ImportTasks(ByVal data As IO.Stream)

        <OperationContract()>
        Sub ImportTargets(ByVal data As IO.Stream)

        <OperationContract()>
        Sub ImportData(ByVal data As IO.Stream)

        <OperationContract()>
        Function ExportData() As IO.Stream

        ''' <summary>
        ''' Request-reply rather than one-way, so the caller waits for the service's answer.
        ''' </summary>
        <OperationContract()>
        Sub RestartService()
    End Interface
End Namespace
