' Manages transfer targets and target groups, and hands the type-specific work of validating,
' updating and discovering target info to imported provider plugins chosen by their metadata type
' string. Creating items, editing groups and updating info all go through the ItemManager base,
' which stores the items and raises item events and save-data notifications. Discover merges the
' discovery streams of the chosen providers into one published observable. One internal subscriber
' adds each discovered target as an item, and each calling WCF client gets its own callback
' subscription. _discoveryLock guards the shared discovery state, so a call made while a discovery
' is running joins it instead of starting another.
Imports System.ComponentModel.Composition
Imports System.Diagnostics
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.Reactive.Disposables
Imports System.Collections.Concurrent
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.ServiceModel
Imports System.Xml.Linq

''' <summary>
''' Provides methods used to manage targets.
''' </summary>
<Export>
<Export(GetType(INotifySaveDataChanged))>
<Export(GetType(ITargetManager))>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True)>
Friend NotInheritable Class TargetManager
    Inherits ItemManager(Of Target, ITargetEventSource, ITargetEventSink, TargetEventSource)
    Implements ITargetManager, ITargetDiscovery, IDisposable

    ''' <summary>
    ''' Handed to the base class through the TraceSource override, so base and derived tracing share
    ''' one source.
    ''' </summary>
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")

    ''' <summary>
    ''' Fixed ids passed to every discovery RequestTransmission call, so all discovery work shares
    ''' one task and target identity in the transfer queue.
    ''' </summary>
    Private Shared ReadOnly _discoveryTaskId As Guid = New Guid("57e22dbc-cd5d-4bd9-813d-513dbd2cd2c0")
    Private Shared ReadOnly _discoveryTargetId As Guid = New Guid("a0d65238-1a42-4036-b6a5-befea6e251fd")


    Private _disposed As Boolean
    ''' <summary>
    ''' Metadata can be read without creating a provider; a provider is only instantiated when its
    ''' Value is first accessed.
    ''' </summary>
    Private ReadOnly _providers As IEnumerable(Of Lazy(Of ITargetInfoProvider, ITargetInfoProviderMetadata))

    ''' <summary>
    ''' Queue priority given to discovery transmissions through RequestTransmission.
    ''' </summary>
    Const _discoveryPriority As Integer = 100


    Private ReadOnly _queueManager As TransferQueueManager


    <ImportingConstructor>
    Public Sub New(<ImportMany> providers As IEnumerable(Of Lazy(Of ITargetInfoProvider, ITargetInfoProviderMetadata)), <Import> queueManager As TransferQueueManager)
        If providers Is Nothing Then Throw New ArgumentNullException(NameOf(providers))
        If queueManager Is Nothing Then Throw New ArgumentNullException(NameOf(queueManager))

        Me._providers = providers
        Me._queueManager = queueManager
    End Sub

#Region "IDisposable Support"

    ''' <summary>
    ''' Only the discovery subscriptions are released here. _disposed is set on every call, and
    ''' Discover checks it before starting or joining a discovery.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                If Me._discoverySubs IsNot Nothing Then
                    Me._discoverySubs.Dispose()
                End If
            End If
        End If

        Me._disposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Protected Overrides ReadOnly Property TraceSource As TraceSource
        Get
            Return _trace
        End Get
    End Property

    ''' <summary>
    ''' Matches the type ordinally, so the match is case-sensitive; returns Nothing when no provider
    ''' declares that type.
    ''' </summary>
    Private Function GetProvider(type As String) As Lazy(Of ITargetInfoProvider, ITargetInfoProviderMetadata)
        Return Me._providers.FirstOrDefault(Function(p) String.Equals(p.Metadata.Type, type, StringComparison.Ordinal))
    End Function


    Friend Function GetHostProviders() As IEnumerable(Of Lazy(Of ITargetInfoProvider, ITargetInfoProviderMetadata))
        ' Host providers are the ones whose metadata declares a ServiceType.
        Return Me._providers.Where(Function(p) p.Metadata.ServiceType IsNot Nothing)
    End Function


    ''' <summary>
    ''' Items holds groups as well as plain targets, so a removed item is taken out of every group
    ''' that contains it, with one child-removed event per group.
    ''' </summary>
    Protected Overrides Sub OnRemoved(item As Target)
        For Each g In Me.Items.Values.OfType(Of TargetGroup)()
            If g.Children.Remove(item) Then
                EventSource.OnGroupChildRemoved(g.Id, item.Id)
            End If
        Next
    End Sub


    ''' <summary>
    ''' The query is deferred, so the trace is written when this is called but providers are only
    ''' enumerated later; only metadata is read, so no provider is instantiated.
    ''' </summary>
    Public Overrides Function GetItemTypes() As IEnumerable(Of String)
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Getting target types")
        Return Me._providers.Select(Function(p) p.Metadata.Type)
    End Function


    Public Overrides Sub UpdateInfo(id As Guid, info As Object)
        _trace.TraceEvent(TraceEventType.Information, 0, "Updating target {0}", id)
        ' ValidateId yields the stored target; the action text is passed to it to describe the
        ' operation.
        Dim target = Me.ValidateId(id, "update information of")

        Try
            ' The Finally ensures EndSaveDataUpdate runs even when the provider's Update throws,
            ' so every Begin is matched by an End.
            Me.BeginSaveDataUpdate()
            Me.GetProvider(target.Type).Value.Update(target.Info, info)
        Finally
            Me.EndSaveDataUpdate()
        End Try
    End Sub


    Public Function Create(type As String, name As String, info As Object) As Target Implements ITargetManager.Create
        Dim provider = Me._providers.Where(Function(lt) String.Equals(lt.Metadata.Type, type, StringComparison.Ordinal)).
            Select(Function(lt) lt).
            FirstOrDefault()
        If provider Is Nothing Then Throw New ArgumentException(My.Resources.ProviderNotFound, "type")
        ' Info the provider rejects gives Nothing instead of an exception, and nothing is added,
        ' so callers must check the result.
        If Not provider.Value.IsValid(info) Then Return Nothing

        Dim item As New Target(type, info)
        item.Name = name

        Me.AddItem(item)
        _trace.TraceEvent(TraceEventType.Information, 0, "Created target {0} [{1}] of type {2}", item.Name, item.Id, item.Type)

        Return item
    End Function


    Public Function CreateGroup(name As String, children As IEnumerable(Of Guid)) As TargetGroup Implements ITargetManager.CreateGroup
        ' Child ids are resolved through Items, so a group may contain other groups as well as
        ' plain targets.
        Dim item As New TargetGroup(children.Select(Function(cid) Me.Items(cid)))
        item.Name = name
        Me.AddItem(item)
        _trace.TraceEvent(TraceEventType.Information, 0, "Created target group {0} [{1}]", item.Name, item.Id)
        Return item
    End Function


    Public Sub UpdateChildren(groupId As Guid, newChildren As IEnumerable(Of Guid)) Implements ITargetManager.UpdateChildren
        ' DirectCast throws when the id names a plain target rather than a group.
        Dim group = DirectCast(MyBase.ValidateId(groupId, "update children of"), TargetGroup)

        ' Both differences are materialized with ToList before Children is changed, so the queries
        ' never enumerate a collection while it is being modified. For example, children {A,B} and
        ' newChildren {B,C} give toRemove {A} and toAdd {C}, and B is left as it is.
        Dim toRemove = group.Children.Where(Function(old) Not newChildren.Contains(old.Id)).ToList()
        Dim toAdd = newChildren.Where(Function(newChild) Not group.Children.Any(Function(t) t.Id = newChild)).ToList()

        ' Each count is converted to Boolean, where any nonzero value is true, so nothing is
        ' traced or saved when the new set equals the current one.
        If toRemove.Count OrElse toAdd.Count Then
            _trace.TraceEvent(TraceEventType.Information, 0, "Updating group {0}, adding {1}, removing {2}", groupId, toAdd.Count, toRemove.Count)

            For Each target In toRemove
                group.Children.Remove(target)
                EventSource.OnGroupChildRemoved(groupId, target.Id)
            Next

            For Each tid In toAdd
                group.Children.Add(Me.Items(tid))
                EventSource.OnGroupChildAdded(groupId, tid)
            Next

            ' One save-data notification covers all removals and additions made above.
            MyBase.OnSaveDataChanged()
        End If
    End Sub

    ''' <summary>
    ''' The subjects to which target info providers push discovered targets.
    ''' </summary>
    ''' <remarks>See <see cref="Discover"/>.</remarks>
    Private _discovery As IProgressObservable(Of String, Target)
    ''' <summary>
    ''' Holds onto the target info provider subscriptions.
    ''' </summary>
    Private _discoverySubs As CompositeDisposable
    ''' <summary>
    ''' Prevents race changes in creating the target discovery observables and disposing them.
    ''' </summary>
    Private ReadOnly _discoveryLock As Object = New Object

    ''' <summary>
    ''' Begins the target discovery process.
    ''' </summary>
    ''' <param name="parameters">Provider targeted discovery parameters. A specific provider may be targeted
    ''' using <see cref="TargetDiscoveryParameters.Type"/>.</param>
    ''' <remarks>
    ''' Only one discovery process may be in progress at a time. If a new one is about to be started via this
    ''' method while one is already in progress the event listeners of the first discovery are re-used to
    ''' handle the new request rather than raising an error.
    ''' </remarks>
    ''' <exception cref="ArgumentNullException"><paramref name="parameters"/> is <see langword="null"/>.</exception>
    ''' <exception cref="ObjectDisposedException">The <see cref="TargetManager"/> has been disposed.</exception>
    Public Sub Discover(parameters As IEnumerable(Of TargetDiscoveryParameters)) Implements ITargetDiscovery.Discover
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If Me._disposed Then Throw New ObjectDisposedException(NameOf(TargetManager))

        Dim handled As Boolean
        SyncLock Me._discoveryLock
            ' _discovery is Nothing when no discovery is running; the completion and error
            ' handlers reset it to Nothing.
            If Me._discovery Is Nothing Then
                If Me._discoverySubs IsNot Nothing Then
                    Me._discoverySubs.Dispose()
                End If

                Me._discoverySubs = New CompositeDisposable()
                ' Providers use this to queue their work through the transfer queue under the
                ' discovery ids. Below, only providers whose type has a matching parameter entry
                ' take part. Each provider's stream drops discovered targets that
                ' ContainsMatchingTarget finds already present, the streams are merged, and
                ' Publish makes one shared source that emits nothing until Connect.
                Dim queueAction = Function(name As String, provider As ITargetInfoProvider) _
                    _queueManager.RequestTransmission(_discoveryTaskId, _discoveryTargetId, name, provider, TransferKind.Run, _discoveryPriority)

                ' Targets are pushed down this subject
                Dim discoverySubject = Me._providers.
                    Where(Function(p) GetProviderParameters(parameters, p.Metadata.Type) IsNot Nothing).
                    Select(Function(p) p.Value.Discover(GetProviderParameters(parameters, p.Metadata.Type), queueAction, Sub(s) _queueManager.TransmissionComplete(s)).
                               WhereResultOrAnyProgress(Function(d) Not Me.ContainsMatchingTarget(p.Value, d))).
                    Merge().
                    Publish()

                ' Wrap the subjects in a progress observable
                Me._discovery = discoverySubject.AsProgress()


                ' This internal subscriber stores each discovered target. On error or completion
                ' it disposes every client subscription and clears _discovery, so the next
                ' Discover call starts a new process.
                Me._discovery.Subscribe(Sub(p) Return,
                                        Sub(t)
                                            _trace.TraceEvent(TraceEventType.Information, 0, "Discovered {0} target {2} [{1}]", t.Type, t.Id, t.Name)
                                            Me.AddItem(t)
                                        End Sub,
                                        Sub(ex)
                                            _trace.TraceEvent(TraceEventType.Error, 0, "An error occurred during the target discovery process:{0}{1}", Environment.NewLine, ex)
                                            If Me._discoverySubs IsNot Nothing Then
                                                Me._discoverySubs.Dispose()
                                                Me._discoverySubs = Nothing
                                            End If
                                            Me._discovery = Nothing
                                        End Sub,
                                        Sub()
                                            _trace.TraceEvent(TraceEventType.Information, 0, "Target discovery complete")
                                            If Me._discoverySubs IsNot Nothing Then
                                                Me._discoverySubs.Dispose()
                                                Me._discoverySubs = Nothing
                                            End If
                                            Me._discovery = Nothing
                                        End Sub)

                ' The callback channel belongs to the client making this WCF call.
                Dim callback = OperationContext.Current.GetCallbackChannel(Of ITargetDiscoveryCallback)()
                If Me._discovery IsNot Nothing Then
                    ' Progress, errors and completion are forwarded to the client; discovered
                    ' targets are ignored on this subscription.
                    Me._discoverySubs.Add(Me._discovery.Subscribe(AddressOf callback.OnProgress,
                                                                  Sub(t) Return,
                                                                  AddressOf callback.OnError,
                                                                  AddressOf callback.OnCompleted))
                End If

                ' Marks that this caller is already subscribed, so the join branch below does not
                ' subscribe it a second time.
                handled = True

                ' Connect runs only after both subscribers are attached, so neither misses early
                ' notifications. When no provider matched, the merged stream completes at once and
                ' the completion handler clears the state on this same thread, which Monitor
                ' re-entrancy allows inside the lock.
                discoverySubject.Connect()
            End If

            ' If we did not just initialize a new discovery process then we hook the new callback into the existing one.
            If Not handled Then
                ' Get the current callback channel - it may have changed
                Dim callback = OperationContext.Current.GetCallbackChannel(Of ITargetDiscoveryCallback)()

                ' A joining client receives only the notifications raised after it subscribes. The
                ' parameters of this call are not used, because the running discovery keeps the
                ' providers it was started with.
                If Me._discovery IsNot Nothing Then
                    Me._discoverySubs.Add(Me._discovery.Subscribe(AddressOf callback.OnProgress,
                                                                  Sub(t) Return,
                                                                  AddressOf callback.OnError,
                                                                  AddressOf callback.OnCompleted))
                End If
            End If
        End SyncLock
    End Sub

    Private Function ContainsMatchingTarget(provider As ITargetInfoProvider, target As Target) As Boolean
        ' Checks every stored item, groups included, using the given provider's own rules for
        ' comparing info.
        Return Me.Items.Values.Any(Function(v) provider.InfoMatches(v.Info, target.Info))
    End Function

    Private Shared Function GetProviderParameters(parameters As IEnumerable(Of TargetDiscoveryParameters), providerType As String) As TargetDiscoveryParameters
        ' When several entries share a type, the first one is used; Nothing excludes that provider
        ' from discovery.
        Return parameters.FirstOrDefault(Function(tdp) String.Equals(tdp.Type, providerType, StringComparison.Ordinal))
    End Function
End Class
