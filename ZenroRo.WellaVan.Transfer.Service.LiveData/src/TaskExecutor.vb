' Turns a live-data task's sources into periodic XML fetches and publishes the merged text as the
' task's display data. Each source becomes a status subject plus a query that starts on every
' Starts emission. The query ticks on the source's update frequency until Stops, fetches inputs
' and transforms, and emits transformed XML. ResetStatusSource joins the source queries with
' CombineLatest and MergeElements, writes the result to DisplayData, and records the latest status
' per slot. It runs at construction and again whenever the source collection changes, with the
' previous subscriptions disposed through the SerialDisposable.
Imports System.Collections.Specialized
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.Reactive.Disposables
Imports System.Xml
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.LiveData.DataFactories
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

''' <summary>
''' Executor bound to one task; the task's info must be a LiveDataTaskInfo, or the CType in the
''' constructor throws.
''' </summary>
Friend NotInheritable Class TaskExecutor
    Inherits ZenroRo.WellaVan.Transfer.Service.Plugins.TaskExecutor
    Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution.LiveData")
    Private ReadOnly _task As Guid
    Private ReadOnly _info As LiveDataTaskInfo
    Private ReadOnly _schedule As SustainedSchedule
    Private ReadOnly _providers As DataProviderFactory
    Private ReadOnly _transforms As DataTransformFactory
    ''' <summary>
    ''' Holds the current subscription set; assigning a new CompositeDisposable disposes the
    ''' previous one, which stops the old source queries.
    ''' </summary>
    Private _updater As New SerialDisposable
    ''' <summary>
    ''' Slot layout: two slots per source (input, then other components), then one display slot.
    ''' Slots stay Nothing until a status arrives, which is why LastStatuses filters nulls.
    ''' </summary>
    Private _lastStatuses As New List(Of LiveDataEventArgs)
    ''' <summary>
    ''' True between a Starts and the next Stops emission; SourceCollectionChanged reads it to
    ''' decide whether to start the rebuilt queries.
    ''' </summary>
    Private _running As Boolean


    Friend Sub New(task As SustainedTask, providers As DataProviderFactory, transforms As DataTransformFactory)
        If task Is Nothing Then Throw New ArgumentNullException("task")
        If providers Is Nothing Then Throw New ArgumentNullException("providers")
        If transforms Is Nothing Then Throw New ArgumentNullException("transforms")
        _task = task.Id
        _info = CType(task.Info, LiveDataTaskInfo)
        _schedule = task.Schedule
        _providers = providers
        _transforms = transforms
        AddHandler _info.Sources.CollectionChanged, AddressOf SourceCollectionChanged
        ' Starts and Stops are merged into one Boolean stream so the flag follows whichever came
        ' last.
        Starts.Select(Function(u) True).Merge(Stops.Select(Function(u) False)).Subscribe(Sub(r) _running = r)
        ResetStatusSource()
    End Sub


    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _updater IsNot Nothing Then _updater.Dispose()
    End Sub


    Public Overrides ReadOnly Property LastStatuses As IEnumerable(Of TaskStatusEventArgs)
        Get
            ' A copy: the sources set their statuses from other threads.
            Return _lastStatuses.ToArray().Where(Function(e) e IsNot Nothing)
        End Get
    End Property


    ''' <summary>
    ''' The service restarts a running task on the same change, before this handler runs, so a
    ''' run under way is handed on to the rebuilt subscriptions with a start of their own.
    ''' </summary>
    Private Sub SourceCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' The rebuilt queries only begin fetching on a Starts emission, so without the Start call
        ' below a running task would show nothing until restarted.
        ResetStatusSource()
        If _running Then Start()
    End Sub


    Private Sub ResetStatusSource()
        ' One SourceStatus per source, in collection order; that order fixes each source's slots
        ' in the status list.
        Dim sources = (From s In _info.Sources Select GetSourceUpdates(s)).ToList()
        Dim statuses As New Subject(Of LiveDataEventArgs)
        Dim indata As IObservable(Of String)
        If sources.Count = 0 Then
            ' With no sources, DisplayData only changes through the Starts branch below, which
            ' clears it.
            indata = Observable.Never(Of String)()
        Else
            ' Aggregate folds left, so sources A, B, C become (A combined with B) combined with C.
            ' A value appears once every source has emitted, then on any source's emission. Each
            ' non-blank result is reported as DisplaySuccess before it reaches DisplayData.
            indata = (From xe In (From ss In sources Select ss.Data).Aggregate(Function(left, right) left.CombineLatest(right, MergeElements(statuses)))
                      Where xe IsNot Nothing
                      Select s = xe.ToString()
                      Where Not String.IsNullOrWhiteSpace(s)).Do(Sub(d) statuses.OnNext(LiveDataEventArgs.DisplaySuccess(_task, d)))
        End If

        Dim allstatuses As List(Of IObservable(Of LiveDataEventArgs)) = (From ss In sources Select ss.Status).ToList()
        allstatuses.Add(statuses)

        Dim subs As New CompositeDisposable()
        ' The rebuilt subscriptions get a list of their own, so the ones being replaced, still running
        ' on their timers, write only to the old one.
        Dim lastStatuses As New List(Of LiveDataEventArgs)
        ' Example: with three sources, source 1's input status goes to slot 2 and its other
        ' statuses to slot 3. The display slot is then slot 6, for seven slots in all.
        For i = 0 To sources.Count - 1
            ' Copied into a local so each lambda captures its own index, not the loop variable.
            Dim index As Integer = i
            lastStatuses.Add(Nothing)
            lastStatuses.Add(Nothing)
            subs.Add(sources(i).Status.Subscribe(Sub(v)
                                                     If v.Component = SourceComponent.Input Then
                                                         lastStatuses(index * 2) = v
                                                     Else
                                                         lastStatuses(index * 2 + 1) = v
                                                     End If
                                                 End Sub))
        Next
        lastStatuses.Add(Nothing)
        subs.Add(statuses.Subscribe(Sub(v)
                                        lastStatuses(lastStatuses.Count - 1) = v
                                    End Sub))
        _lastStatuses = lastStatuses

        ' Hands the base class one stream holding every source's statuses plus the display
        ' statuses.
        OnStatusSourceChanged(Observable.Merge(allstatuses))
        ' Each start first clears the display to an empty string. DistinctUntilChanged with
        ' ordinal comparison then skips identical text, so OnUpdateAvailable fires only when the
        ' displayed string actually changes.
        subs.Add(indata.Merge(Starts.Select(Function(v) String.Empty)).DistinctUntilChanged(StringComparer.Ordinal).Subscribe(Sub(d)
                                                                                                                                   _info.DisplayData = d
                                                                                                                                   OnUpdateAvailable()
                                                                                                                               End Sub))
        _updater.Disposable = subs
    End Sub


    Private Function GetSourceUpdates(source As ISourceAddress) As SourceStatus
        Dim status As New Subject(Of LiveDataEventArgs)
        ' Every Starts emission subscribes a fresh QuerySource. All of them report into the same
        ' status subject, so the source keeps one status stream across restarts.
        Dim query = Starts.SelectMany(Function(sta) QuerySource(source, status), Function(sta, xe) xe)
        Return New SourceStatus(status, query)
    End Function


    Private Function QuerySource(source As ISourceAddress, status As IObserver(Of LiveDataEventArgs)) As IObservable(Of XElement)
        Dim q As IObservable(Of XElement)
        If _schedule.ActivePeriods.Any() Then
            ' StartWith(-1) makes the first check happen at once, not after one UpdateFrequency
            ' interval.
            q = (From tick In Observable.Interval(source.UpdateFrequency).StartWith(-1).Do(Sub(l)
                                                                                               If _schedule.IsActive Then
                                                                                                   _trace.TraceEvent(TraceEventType.Information, 0, "Getting updates for {0}", source.Inputs.First())
                                                                                                   status.OnNext(LiveDataEventArgs.InputUpdating(_task, source.Inputs.First()))
                                                                                                   status.OnNext(LiveDataEventArgs.TransformUpdating(_task, source.Transforms.First()))
                                                                                                   Return
                                                                                               End If
                                                                                               ' FirstOrDefault yields DateTime.MinValue when no
                                                                                               ' run time lies ahead, so the test below fails and
                                                                                               ' control falls through to the "No active periods"
                                                                                               ' failure.
                                                                                               Dim nextStart As DateTime = _schedule.RunTimes().FirstOrDefault(Function(d) d > DateTime.Now)
                                                                                               If nextStart > DateTime.Now Then
                                                                                                   _trace.TraceEvent(TraceEventType.Information, 0, "Waiting for active period for {0}", source.Inputs.First())
                                                                                                   status.OnNext(LiveDataEventArgs.DisplayWaiting(_task, nextStart))
                                                                                                   Return
                                                                                               End If
                                                                                               _trace.TraceEvent(TraceEventType.Information, 0, "No active periods for {0}", source.Inputs.First())
                                                                                               status.OnNext(LiveDataEventArgs.InputFailed(_task, source.Inputs.First(), New InvalidOperationException("No active periods")))
                                                                                           End Sub).TakeUntil(Stops)
                 Where _schedule.IsActive).SelectMany(Function(tick)
                                                          ' Each input address gets its own async provider,
                                                          ' and its data or error is reported as that input's
                                                          ' status.
                                                          Dim inputs = From s In source.Inputs Select _providers.GetAsyncProvider(s).Do(Sub(sd) status.OnNext(LiveDataEventArgs.InputSuccess(_task, s, sd.Data)), Sub(ex) status.OnNext(LiveDataEventArgs.InputFailed(_task, s, ex)))
                                                          Dim transforms = From s In source.Transforms Select _providers.GetAsyncProvider(s).Do(Sub(sd) status.OnNext(LiveDataEventArgs.TransformSuccess(_task, s, sd.Data)), Sub(ex) status.OnNext(LiveDataEventArgs.TransformFailed(_task, s, ex)))
                                                          ' The transform is chosen by the transform data,
                                                          ' applied to the input with the source's additional
                                                          ' variables, and its output parsed as XML. A
                                                          ' transform or parse error is reported as
                                                          ' DisplayFailed and rethrown, so that combination
                                                          ' counts as failed.
                                                          Dim combined = inputs.CombineWithBackups(transforms, Function(input As SourceData, transform As SourceData) As XElement
                                                                                                 Try
                                                                                                     Return XElement.Parse(_transforms.GetTransform(transform.Data).Transform(input.Data, transform.Data, source.AdditionalVariables))
                                                                                                 Catch ex As Exception
                                                                                                     status.OnNext(LiveDataEventArgs.DisplayFailed(_task, ex))
                                                                                                     Throw
                                                                                                 End Try
                                                                                             End Function)
                                                          ' Per tick, only the first successful combination is
                                                          ' kept; failures are filtered out before Take 1.
                                                          Return (From e In combined Where e.Switch(Function(ex) False, Function(d) True) Take 1).Select(Function(e) e.Switch(Of XElement)(Function(ex) Nothing, Function(d) d)).Swallow()
                                                      End Function, Function(tick, it) it).Where(Function(xe) xe IsNot Nothing).StartWith({New XElement("e", "")})
        Else
            ' Defer reports the failure on each subscription, meaning each start. Never then keeps
            ' this source silent, so CombineLatest over all sources produces no display value.
            q = Observable.Defer(Function()
                                     _trace.TraceEvent(TraceEventType.Information, 0, "No active periods for {0}", source.Inputs.First())
                                     status.OnNext(LiveDataEventArgs.InputFailed(_task, source.Inputs.First(), New InvalidOperationException("No active periods")))
                                     Return Observable.Never(Of XElement)()
                                 End Function)
        End If
        Return q
    End Function


    Private Function MergeElements(observer As IObserver(Of LiveDataEventArgs)) As Func(Of XElement, XElement, XElement)
        If observer Is Nothing Then Throw New ArgumentNullException("observer")

        Return Function(left As XElement, right As XElement) As XElement
                   ' A null result is dropped by the filter in ResetStatusSource, so that emission
                   ' is skipped and no display update follows.
                   If left Is Nothing OrElse right Is Nothing Then Return Nothing
                   Try
                       ' A copy is needed because CombineLatest keeps left as its latest value and
                       ' reuses it on later emissions; editing it in place would pile up children.
                       Dim e As New XElement(left)
                       ' Example: left <r><a><x/></a></r> and right <s><a><y/></a><b/></s> give
                       ' <r><a><x/><y/></a><b/></r>. Only the first same-named child receives
                       ' nodes, and right's root name is dropped. Parented nodes are cloned when
                       ' added, so right stays unchanged.
                       For Each c In right.Elements
                           Dim existing As XElement = e.Element(c.Name)
                           If existing IsNot Nothing Then
                               existing.Add(c.Nodes)
                           Else
                               e.Add(c)
                           End If
                       Next
                       Return e
                   Catch ex As XmlException
                       observer.OnNext(LiveDataEventArgs.DisplayFailed(_task, ex))
                       Return Nothing
                   End Try
               End Function
    End Function
End Class
