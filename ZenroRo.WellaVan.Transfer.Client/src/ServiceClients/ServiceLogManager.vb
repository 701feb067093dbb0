' Client proxy for the service's log, import/export and restart operations. Every member forwards
' to the remote IServiceLogManager through ClientBase's TryClientOperation, and streams go to and
' from the service as given. The three import calls and the restart add verbose trace events
' around the remote call. These events show in the trace when a request was sent and, for imports,
' whether it returned.
Imports System.Diagnostics
Imports System.IO
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace ServiceClients

    Friend NotInheritable Class ServiceLogManager
        Inherits ClientBase(Of IServiceLogManager)
        Implements IServiceLogManager

        ''' <summary>
        ''' Shares its source name with NotificationManager, so one diagnostics configuration entry
        ''' controls tracing for both.
        ''' </summary>
        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client")

        Public Sub New(uri As String)
            MyBase.New(uri)
        End Sub

        Public Sub DeleteLogs() Implements IServiceLogManager.DeleteLogs
            TryClientOperation(Sub(client) client.DeleteLogs())
        End Sub

        Public Function GetLogData(ByVal name As String) As Stream Implements IServiceLogManager.GetLogData
            Return TryClientOperation(Function(client) client.GetLogData(name))
        End Function

        Public Function GetLogNames() As String() Implements IServiceLogManager.GetLogNames
            Return TryClientOperation(Function(client) client.GetLogNames())
        End Function

        Public Function GetTargetData() As Stream Implements IServiceLogManager.GetTargetData
            Return TryClientOperation(Function(client) client.GetTargetData())
        End Function

        Public Function GetTaskData() As Stream Implements IServiceLogManager.GetTaskData
            Return TryClientOperation(Function(client) client.GetTaskData())
        End Function

        ''' <summary>
        ''' The completion event is traced only after ImportTasks returns. A "Requesting tasks
        ''' import" entry with no following "Import completed" therefore marks a call that threw or
        ''' is still running.
        ''' </summary>
        Public Sub ImportTasks(ByVal data As Stream) Implements IServiceLogManager.ImportTasks
            TryClientOperation(Sub(client)
                                   _trace.TraceEvent(TraceEventType.Verbose, 0, "Requesting tasks import")
                                   client.ImportTasks(data)
                                   _trace.TraceEvent(TraceEventType.Verbose, 0, "Import completed")
                               End Sub)
        End Sub

        ''' <summary>
        ''' Uses the same tracing pattern as ImportTasks; only the request message and the remote
        ''' call differ.
        ''' </summary>
        Public Sub ImportTargets(data As Stream) Implements IServiceLogManager.ImportTargets
            TryClientOperation(Sub(client)
                                   _trace.TraceEvent(TraceEventType.Verbose, 0, "Requesting targets import")
                                   client.ImportTargets(data)
                                   _trace.TraceEvent(TraceEventType.Verbose, 0, "Import completed")
                               End Sub)
        End Sub

        ''' <summary>
        ''' Uses the same pattern for a general data import. All three imports log the same
        ''' completion text, so only the request message tells them apart in the trace.
        ''' </summary>
        Public Sub ImportData(data As Stream) Implements IServiceLogManager.ImportData
            TryClientOperation(Sub(client)
                                   _trace.TraceEvent(TraceEventType.Verbose, 0, "Requesting data import")
                                   client.ImportData(data)
                                   _trace.TraceEvent(TraceEventType.Verbose, 0, "Import completed")
                               End Sub)
        End Sub

        Public Function ExportData() As Stream Implements IServiceLogManager.ExportData
            Return TryClientOperation(Function(client) client.ExportData())
        End Function

        ''' <summary>
        ''' Only the request is traced; no completion event is written after the remote restart
        ''' call.
        ''' </summary>
        Public Sub RestartService() Implements IServiceLogManager.RestartService
            TryClientOperation(Sub(client)
                                   _trace.TraceEvent(TraceEventType.Verbose, 0, "Requesting service restart")
                                   client.RestartService()
                               End Sub)
        End Sub

    End Class
End Namespace
