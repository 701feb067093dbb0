Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.Threading
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

''' <summary>
''' The service composed as Program.Main composes it, without a base address (Mono opens one
''' ServiceHost per port), on its own application data folder.
''' </summary>
Friend NotInheritable Class ComposedService
    Implements IDisposable

    Public ReadOnly AppData As String
    Public ReadOnly Container As CompositionContainer
    Public ReadOnly Host As WinServiceHost

    Public Sub New(options As SerializationOptions, Optional appData As String = Nothing)
        Me.AppData = If(appData, Path.Combine(Path.GetTempPath(), "svc-tests", Path.GetRandomFileName()))
        ' Mono takes the application data folder from XDG_CONFIG_HOME.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Me.AppData)
        Container = Program.CreateContainer(Nothing)
        Host = New WinServiceHost(options)
        Container.ComposeParts(Host.Service)
        Host.Service.Start()
    End Sub

    Public Function Part(Of T)() As T
        Return Container.GetExportedValue(Of T)()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
        Container.Dispose()
    End Sub
End Class

''' <summary>
''' Hosts one manager alone on a loopback port with the service's binding and endpoint, and
''' connects to it as the clients do.
''' </summary>
Friend Module Wire
    Friend Function Listen(Of T)(instance As Object, ByRef address As Uri) As ServiceHost
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        address = New Uri("net.tcp://127.0.0.1:" & port & "/WellaVanTransfer/" & GetType(T).Name)
        Dim host As New ServiceHost(instance, address)
        Dim endpoint = host.AddServiceEndpoint(GetType(T), WcfBindingHelper.CreateDefaultBinding(), "")
        endpoint.Address = WcfBindingHelper.CreateEndpoint(address)
        host.Open()
        Return host
    End Function

    Friend Function Connect(Of T)(address As Uri, Optional callback As Object = Nothing) As T
        If callback Is Nothing Then Return ChannelFactory(Of T).CreateChannel(WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(address))
        Return DuplexChannelFactory(Of T).CreateChannel(New InstanceContext(callback), WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(address))
    End Function

    ''' <summary>Waits up to thirty seconds for a condition set by another thread.</summary>
    Friend Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Return SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(30))
    End Function
End Module

''' <summary>Records what an event source sends to its subscribers.</summary>
Friend NotInheritable Class Recorder
    Implements Core.Services.ITargetEventSink, Core.Services.ITaskEventSink, Core.Services.IExecutionEventSink,
               Core.Services.ITargetDiscoveryCallback, Core.Services.ITargetTestCallback

    Public ReadOnly Events As New List(Of String)

    Private Sub Add(e As String)
        SyncLock Events
            Events.Add(e)
        End SyncLock
    End Sub

    Public Overrides Function ToString() As String
        SyncLock Events
            Return String.Join(" | ", Events)
        End SyncLock
    End Function

    Public Function Has(prefix As String) As Boolean
        SyncLock Events
            Return Events.Any(Function(e) e.StartsWith(prefix, StringComparison.Ordinal))
        End SyncLock
    End Function

    Public Sub OnAdded(id As Guid) Implements Core.Services.IItemEventSink.OnAdded
        Add("Added " & id.ToString())
    End Sub
    Public Sub OnRemoved(id As Guid) Implements Core.Services.IItemEventSink.OnRemoved
        Add("Removed " & id.ToString())
    End Sub
    Public Sub OnItemPropertyChanged(id As Guid, propertyName As String, newValue As Object) Implements Core.Services.IItemEventSink.OnItemPropertyChanged
        Add("Item " & propertyName & "=" & Convert.ToString(newValue))
    End Sub
    Public Sub OnInfoPropertyChanged(itemId As Guid, propertyName As String, newValue As Object) Implements Core.Services.IItemEventSink.OnInfoPropertyChanged
        Add("Info " & propertyName & "=" & Convert.ToString(newValue))
    End Sub
    Public Sub GroupChildAdded(groupId As Guid, childId As Guid) Implements Core.Services.ITargetEventSink.GroupChildAdded
        Add("ChildAdded " & childId.ToString())
    End Sub
    Public Sub GroupChildRemoved(groupId As Guid, childId As Guid) Implements Core.Services.ITargetEventSink.GroupChildRemoved
        Add("ChildRemoved " & childId.ToString())
    End Sub
    Public Sub TargetAdded(taskId As Guid, targetId As Guid) Implements Core.Services.ITaskEventSink.TargetAdded
        Add("TargetAdded " & targetId.ToString())
    End Sub
    Public Sub TargetRemoved(taskId As Guid, targetId As Guid) Implements Core.Services.ITaskEventSink.TargetRemoved
        Add("TargetRemoved " & targetId.ToString())
    End Sub
    Public Sub OnScheduleChanged(id As Guid, schedule As Core.Schedule) Implements Core.Services.ITaskEventSink.OnScheduleChanged
        Add("Schedule " & schedule.GetType().Name)
    End Sub
    Public Sub TaskStatusUpdated(e As Core.TaskStatusEventArgs) Implements Core.Services.IExecutionEventSink.TaskStatusUpdated
        ' A Live Data source's status tells its component and state.
        Dim source = TryCast(e, LiveData.LiveDataEventArgs)
        Add("Task " & e.Running.ToString() & If(source Is Nothing, "", " " & source.Component.ToString() & " " & source.Status.ToString()))
    End Sub
    Public Sub TransferProgressUpdated(e As Core.TransferProgressEventArgs) Implements Core.Services.IExecutionEventSink.TransferProgressUpdated
        Add("Transfer " & e.Message)
    End Sub
    Public Sub OnProgress(progress As String) Implements Core.Services.ITargetDiscoveryCallback.OnProgress
        Add("Progress " & progress)
    End Sub
    Public Sub OnError([error] As Exception) Implements Core.Services.ITargetDiscoveryCallback.OnError, Core.Services.ITargetTestCallback.OnError
        Add("Error " & [error].Message)
    End Sub
    Public Sub OnCompleted() Implements Core.Services.ITargetDiscoveryCallback.OnCompleted, Core.Services.ITargetTestCallback.OnCompleted
        Add("Completed")
    End Sub
    Public Sub StatusChanged(status As Core.TestStatusEventArgs) Implements Core.Services.ITargetTestCallback.StatusChanged
        Add("Status " & status.Message)
    End Sub
End Class
