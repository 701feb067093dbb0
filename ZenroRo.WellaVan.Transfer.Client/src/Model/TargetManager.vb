' Client-side manager for targets: it inherits cached item handling and service calls from
' ItemManager, receives server events from "{uri}/Events", and runs discovery over a duplex WCF
' channel at "{uri}/Discovery". Create, CreateGroup and UpdateChildren go through the base
' TryClientOperation, while GroupChildAdded and GroupChildRemoved change the locally cached group
' objects. Discovery progress arrives on the nested callback object, which fans it out to the
' ReplaySubjects that Discover hands back as observables. The discovery channel is shared under
' _discoverLock, rebuilt when it is not open, and dropped when it faults, a call fails or the
' progress stream ends.
Imports System.Reactive.Subjects
Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Serialization
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Client.ServiceClients
Imports System.Diagnostics

Namespace Model
Friend NotInheritable Class TargetManager
    Inherits ItemManager(Of Target, ITargetManager)
    Implements ITargetManager, ITargetEventSink

    Public Sub New(uri As String)
        MyBase.New(uri)
        ' Server events are delivered to this instance as ITargetEventSink calls; the factory is
        ' given Subscribe and Unsubscribe lambdas to call on the source.
        _eventSubscription = EventSourceFactory.Create(Of ITargetEventSource)(Me, $"{uri}/Events", Sub(s) s.Subscribe(), Sub(s) s.Unsubscribe())
        ' _callback is already set here because VB runs field initializers right after MyBase.New;
        ' the factory only builds channels, and Discover creates them on demand.
        _discoverClient = New DuplexChannelFactory(Of ITargetDiscovery)(_callback, WcfBindingHelper.CreateDefaultBinding(),
                                                                           WcfBindingHelper.CreateEndpoint(New Uri($"{uri}/Discovery")))
    End Sub

#Region " Disposable "
    ''' <summary>
    ''' Tears down in dependency order: first server events, then the open discovery channel, then
    ''' the factory that made it, and finally the callback, which completes any waiting discovery
    ''' observers. _disposed is set first so later calls throw ObjectDisposedException; a call with
    ''' disposing False changes nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _disposed = True
                If Not _eventSubscription Is Nothing Then
                    _eventSubscription.Dispose()
                End If
                If Not _discoverChannel Is Nothing Then
                    _discoverChannel.AbortOrClose()
                End If
                If Not _discoverClient Is Nothing Then
                    _discoverClient.AbortOrClose()
                    DirectCast(_discoverClient, IDisposable).Dispose()
                End If
                If Not _callback Is Nothing Then
                    _callback.Dispose()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set only by Dispose(True) and checked at the start of each operation and event handler.
    ''' </summary>
    Private _disposed As Boolean
    Private ReadOnly _eventSubscription As IDisposable
#End Region

#Region " ItemManager "
    Protected Overrides ReadOnly Property TraceSource() As System.Diagnostics.TraceSource
        Get
            Return _trace
        End Get
    End Property

    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client.Target")
#End Region

#Region " ITargetDiscoveryClient "
    ''' <summary>
    ''' Receives duplex discovery callbacks and forwards each to every registered subject under
    ''' _lock; an error or completion also clears the list, so later callbacks reach only subjects
    ''' registered afterwards.
    ''' </summary>
    Private NotInheritable Class TargetDiscoveryCallback
        Implements ITargetDiscoveryCallback, IDisposable

        Private _disposed As Boolean
        Private ReadOnly _subscribers As New List(Of IObserver(Of String))
        Private ReadOnly _lock As New Object

        ''' <summary>
        ''' Completes every remaining observer before clearing, so a caller still watching a
        ''' discovery run sees the stream end; _disposed is set even when disposing is False.
        ''' </summary>
        Private Sub Dispose(disposing As Boolean)
            If Not _disposed Then
                If disposing Then
                    SyncLock _lock
                        For Each observer In _subscribers
                            observer.OnCompleted()
                        Next
                        _subscribers.Clear()
                    End SyncLock
                End If
            End If
            _disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(true)
            GC.SuppressFinalize(Me)
        End Sub

        Public Function AsObservable() As IObservable(Of String)
            If _disposed Then
                Throw New ObjectDisposedException("TargetDiscoveryCallback")
            End If
            ' A ReplaySubject replays, so an observer also sees progress raised before it
            ' subscribes.
            Dim subject = New ReplaySubject(Of String)
            ' Registration shares _lock with the callbacks so the list is never changed while a
            ' callback is iterating it, which would make For Each throw.
            SyncLock _lock
                _subscribers.Add(subject)
            End SyncLock
            Return subject
        End Function

        Public Sub OnProgress(progress As String) Implements ITargetDiscoveryCallback.OnProgress
            If _disposed Then
                Throw New ObjectDisposedException("TargetDiscoveryCallback")
            End If
            SyncLock _lock
                For Each observer In _subscribers
                    observer.OnNext(progress)
                Next
            End SyncLock
        End Sub

        Public Sub OnError(ByVal [error] As System.Exception) Implements ITargetDiscoveryCallback.OnError
            If _disposed Then
                Throw New ObjectDisposedException("TargetDiscoveryCallback")
            End If
            SyncLock _lock
                For Each observer In _subscribers
                    observer.OnError([error])
                Next
                ' A subject that received OnError is terminated, so it is dropped; the next
                ' Discover registers fresh ones.
                _subscribers.Clear()
            End SyncLock
        End Sub

        Public Sub OnCompleted() Implements ITargetDiscoveryCallback.OnCompleted
            If _disposed Then
                Throw New ObjectDisposedException("TargetDiscoveryCallback")
            End If
            SyncLock _lock
                For Each observer In _subscribers
                    observer.OnCompleted()
                Next
                _subscribers.Clear()
            End SyncLock
        End Sub
    End Class

    Private ReadOnly _callback As New TargetDiscoveryCallback
    Private ReadOnly _discoverClient As DuplexChannelFactory(Of ITargetDiscovery)
    ''' <summary>
    ''' Current discovery channel, or Nothing after cleanup; read and replaced only under
    ''' _discoverLock.
    ''' </summary>
    Private _discoverChannel As ICommunicationObject
    Private ReadOnly _discoverLock As New Object

    ''' <summary>
    ''' Reuses the shared channel while it is Opened, otherwise creates one. The reference is copied
    ''' under the lock and used outside it, so a concurrent cleanup cannot set the field to Nothing
    ''' mid-call.
    ''' </summary>
    Public Function Discover(parameters As IEnumerable(Of TargetDiscoveryParameters)) As IObservable(Of String)
        If _disposed Then
            Throw New ObjectDisposedException("TargetManager")
        End If
        Dim channel As ICommunicationObject
        SyncLock _discoverLock
            If _discoverChannel Is Nothing OrElse _discoverChannel.State <> CommunicationState.Opened Then
                _discoverChannel = DirectCast(_discoverClient.CreateChannel(), ICommunicationObject)
                ' A faulted channel cannot be reused, so it is dropped and the next Discover
                ' builds another.
                AddHandler _discoverChannel.Faulted, Sub(sender, e) CleanupDiscoverChannel()
            End If
            channel = _discoverChannel
        End SyncLock
        ' An internal observer that ignores values and gets CleanupDiscoverChannel as its second
        ' handler, so the channel is released when the callback ends that stream.
        _callback.AsObservable.Subscribe(Sub(v) Return, AddressOf CleanupDiscoverChannel)
        ' The caller's subject is registered before the request is sent, so progress that arrives
        ' during the call is not lost.
        Dim result = _callback.AsObservable()
        Try
            DirectCast(channel, ITargetDiscovery).Discover(parameters)
        Catch ex As CommunicationException
            ' A communication failure leaves the channel unusable, so it is released before the
            ' exception is rethrown.
            CleanupDiscoverChannel()
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Swaps the field to Nothing under the lock and closes outside it; a second call finds Nothing
    ''' and does nothing, so the Faulted, stream-end and exception paths may all run it.
    ''' </summary>
    Private Sub CleanupDiscoverChannel()
        Dim channel As ICommunicationObject
        SyncLock _discoverLock
            channel = _discoverChannel
            _discoverChannel = Nothing
        End SyncLock
        If Not channel Is Nothing Then
            channel.AbortOrClose()
        End If
    End Sub
#End Region

#Region " ITargetManager "

    Function Create(type As String, name As String, info As Object) As Target Implements ITargetManager.Create
        If _disposed Then
            Throw New ObjectDisposedException("TargetManager")
        End If
        ' Delegates to the base TryClientOperation with a lambda that calls the service client.
        Return TryClientOperation(Of Target)(Function(client) client.Create(type, name, info))
    End Function

    Public Function CreateGroup(name As String, children As IEnumerable(Of Guid)) As TargetGroup Implements ITargetManager.CreateGroup
        If _disposed Then
            Throw New ObjectDisposedException("TargetManager")
        End If
        Return TryClientOperation(Of TargetGroup)(Function(client) client.CreateGroup(name, children))
    End Function

    Public Sub UpdateChildren(groupId As Guid, newChildren As IEnumerable(Of Guid)) Implements ITargetManager.UpdateChildren
        If _disposed Then
            Throw New ObjectDisposedException("TargetManager")
        End If
        TryClientOperation(Sub(client) client.UpdateChildren(groupId, newChildren))
    End Sub

#End Region

#Region " ITargetEventSink "

    ''' <summary>
    ''' Both ids must already be cached, otherwise a warning is traced and the event is ignored. The
    ''' group entry is cast with DirectCast, so an id naming a plain Target throws
    ''' InvalidCastException.
    ''' </summary>
    Private Sub ITargetEventSink_GroupChildAdded(groupId As Guid, childId As Guid) Implements ITargetEventSink.GroupChildAdded
        If _disposed Then
            Throw New ObjectDisposedException("TargetManager")
        End If
        If Not ItemExists(groupId) Then
            _trace.TraceEvent(TraceEventType.Warning, 0, "Invalid group id when attempting to add child {0} to group {1}", childId, groupId)
            Return
        End If
        If Not ItemExists(childId) Then
            _trace.TraceEvent(TraceEventType.Warning, 0, "Invalid child id when attempting to add child {0} to group {1}", childId, groupId)
            Return
        End If
        _trace.TraceEvent(TraceEventType.Information, 0, "Adding child {0} to group {1}", childId, groupId)
        DirectCast(Item(groupId), TargetGroup).Children.Add(Item(childId))
    End Sub

    Private Sub ITargetEventSink_GroupChildRemoved(groupId As Guid, childId As Guid) Implements ITargetEventSink.GroupChildRemoved
        If _disposed Then
            Throw New ObjectDisposedException("TargetManager")
        End If
        If Not ItemExists(groupId) Then
            _trace.TraceEvent(TraceEventType.Warning, 0, "Invalid group id when attempting to remove child {0} from group {1}", childId, groupId)
            Return
        End If
        If Not ItemExists(childId) Then
            _trace.TraceEvent(TraceEventType.Warning, 0, "Invalid child id when attempting to remove child {0} from group {1}", childId, groupId)
            Return
        End If
        ' Remove returns False when the child is not in the group, which is only traced as a
        ' warning.
        If DirectCast(Item(groupId), TargetGroup).Children.Remove(Item(childId)) Then
            _trace.TraceEvent(TraceEventType.Information, 0, "Removing child {0} from group {1}", childId, groupId)
        Else
            _trace.TraceEvent(TraceEventType.Warning, 0, "Child {0} not found in group {1} to remove", childId, groupId)
        End If
    End Sub

#End Region

End Class
End Namespace
