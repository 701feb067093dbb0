' Routes execution events to notification plugins. The constructor subscribes this object as the
' execution event sink. It indexes the imported task, target and transfer monitors by item type,
' and the notifiers by notification type. Incoming events are pushed into two subjects.
' RestartNotifications builds an Rx pipeline that groups those events per task, target or
' task–target pair, hands each group to the matching monitors, and delivers every message they
' emit to the notifier registered for its notification type. Configuration updates raise
' SaveDataChanged and rebuild that pipeline.
Imports System.ComponentModel.Composition
Imports System.Reactive.Disposables
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.ServiceModel

''' <summary>
''' Exported both as the class and as INotifySaveDataChanged, so listeners for save changes can
''' import it. As a WCF service, a single instance handles every call, and exception details are
''' returned to clients in faults.
''' </summary>
<Export, Export(GetType(INotifySaveDataChanged))>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True)>
Friend NotInheritable Class NotificationManager
    Implements INotificationManager, IExecutionEventSink, INotifySaveDataChanged, IDisposable

    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Notification")
    Private _disposed As Boolean
    Private ReadOnly _pluginDisposable As IDisposable
    Private ReadOnly _subscription As IDisposable
    ''' <summary>
    ''' Holds the subscription to the current pipeline. Assigning a new value disposes the previous
    ''' one, which is how a rebuild replaces the old pipeline.
    ''' </summary>
    Private ReadOnly _notifications As New SerialDisposable()
    Private ReadOnly _taskManager As ITaskManager
    Private ReadOnly _targetManager As ITargetManager
    ''' <summary>
    ''' Hot subjects with no buffering, so an event pushed while no pipeline is subscribed reaches
    ''' nobody.
    ''' </summary>
    Private ReadOnly _taskStatusUpdates As New Subject(Of TaskStatusEventArgs)
    Private ReadOnly _transferStatusUpdates As New Subject(Of TransferProgressEventArgs)

    Private ReadOnly _notifiers As Dictionary(Of String, INotifier)
    ''' <summary>
    ''' Maps a task type to pairs of (notification type, monitor). Several monitors may share one
    ''' task type.
    ''' </summary>
    Private ReadOnly _taskMonitors As Dictionary(Of String, IEnumerable(Of Tuple(Of String, ITaskMonitor)))
    Private ReadOnly _targetMonitors As Dictionary(Of String, IEnumerable(Of Tuple(Of String, ITargetMonitor)))
    ''' <summary>
    ''' Keyed by the (task type, target type) pair. Both parts must match for a monitor to see a
    ''' transfer.
    ''' </summary>
    Private ReadOnly _transferMonitors As Dictionary(Of Tuple(Of String, String), IEnumerable(Of Tuple(Of String, ITransferMonitor)))

    <ImportingConstructor>
    Friend Sub New(<Import>execution As ExecutionManager,
                   <Import>targetManager As TargetManager,
                   <Import>taskManager As TaskManager,
                   <ImportMany>taskMonitors As IEnumerable(Of Lazy(Of ITaskMonitor, ITaskMonitorMetadata)),
                   <ImportMany>targetMonitors As IEnumerable(Of Lazy(Of ITargetMonitor, ITargetMonitorMetadata)),
                   <ImportMany>transferMonitors As IEnumerable(Of Lazy(Of ITransferMonitor, ITransferMonitorMetadata)),
                   <ImportMany>notifiers As IEnumerable(Of Lazy(Of INotifier, INotifierMetadata)))

        If execution Is Nothing Then Throw New ArgumentNullException(NameOf(execution))
        If targetManager Is Nothing Then Throw New ArgumentNullException(NameOf(targetManager))
        If taskManager Is Nothing Then Throw New ArgumentNullException(NameOf(taskManager))

        ' DirectCast throws InvalidCastException if the event source is not an
        ' ExecutionEventSource. The returned subscription is what Dispose uses to stop the
        ' callbacks into TaskStatusUpdated and TransferProgressUpdated.
        _subscription = DirectCast(execution.EventSource, ExecutionEventSource).Subscribe(Me)
        _targetManager = targetManager
        _taskManager = taskManager

        _taskMonitors = ToDictionary(taskMonitors, Function(m) m.TaskType, Function(m) m.NotificationType, StringComparer.OrdinalIgnoreCase)
        _targetMonitors = ToDictionary(targetMonitors, Function(m) m.TargetType, Function(m) m.NotificationType, StringComparer.OrdinalIgnoreCase)
        ' The key compares task and target types ignoring case, like the other maps.
        _transferMonitors = ToDictionary(transferMonitors, Function(m) Tuple.Create(m.TaskType, m.TargetType), Function(m) m.NotificationType, New TypePairComparer())
        ' Reading Value creates each notifier now. Enumerable.ToDictionary throws
        ' ArgumentException if two notifiers declare notification types that differ only by case.
        _notifiers = notifiers.ToDictionary(Function(l) l.Metadata.NotificationType, Function(l) l.Value, StringComparer.OrdinalIgnoreCase)

        ' Built after all maps are filled, because GetPlugins reads them.
        _pluginDisposable = New CompositeDisposable(GetPlugins(Of IDisposable))

        RestartNotifications()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _disposed Then
            ' Repeated calls do nothing after the first, because the flag is checked before any
            ' disposal.
            If _subscription IsNot Nothing Then _subscription.Dispose()
            If _notifications IsNot Nothing Then _notifications.Dispose()
            If _pluginDisposable IsNot Nothing Then _pluginDisposable.Dispose()
        End If

        _disposed = True
    End Sub

    Private Function GetPlugins(Of T)() As IEnumerable(Of T)
        ' Concatenates notifiers, then task, target and transfer monitors in that order, keeping
        ' those of type T. An object held in more than one map is yielded once per map.
        Return _notifiers.Values.OfType(Of T)().Concat(_taskMonitors.Values.SelectMany(Function(monitors) monitors, Function(list, item) item.Item2).OfType(Of T)()).Concat(_targetMonitors.Values.SelectMany(Function(monitors) monitors, Function(list, item) item.Item2).OfType(Of T)()).Concat(_transferMonitors.Values.SelectMany(Function(monitors) monitors, Function(list, item) item.Item2).OfType(Of T)())
    End Function

    Private Sub RestartNotifications()
        ' Drops the old pipeline before building the new one. Events arriving between this line
        ' and the new Subscribe are lost.
        _notifications.Disposable = Disposable.Empty

        ' GroupBy opens a group on the first event for a task key, and the Let lookup runs once
        ' per group. Later events for that key reuse the result until the next rebuild. A task
        ' that is unknown, or whose type has no monitors, has its events discarded for the life of
        ' this pipeline.
        Dim taskNotifications = (From g In _taskStatusUpdates.GroupBy(Function(e) e.Task)
                                 Let t = _taskManager.GetItem(g.Key)
                                 Where t IsNot Nothing AndAlso _taskMonitors.ContainsKey(t.Type)
                                 From o In _taskMonitors(t.Type).Select(Function(m) m.Item2.Monitor(t, g).Select(Function(n) Tuple.Create(m.Item1, n)))
                                 Select o).Merge()

        ' Transfer progress feeds both this pipeline and the next one, since each query subscribes
        ' to the subject separately.
        Dim targetNotifications = (From g In _transferStatusUpdates.GroupBy(Function(e) e.Target)
                                   Let t = _targetManager.GetItem(g.Key)
                                   Where t IsNot Nothing AndAlso _targetMonitors.ContainsKey(t.Type)
                                   From o In _targetMonitors(t.Type).Select(Function(m) m.Item2.Monitor(t, g).Select(Function(n) Tuple.Create(m.Item1, n)))
                                   Select o).Merge()

        ' Example: an event for task "T1" and target "D1" is grouped under ("T1", "D1"). Monitors
        ' are then chosen by the pair of their types, compared ignoring case.
        Dim transferNotifications = (From g In _transferStatusUpdates.GroupBy(Function(e) Tuple.Create(e.Task, e.Target))
                                     Let task = _taskManager.GetItem(g.Key.Item1)
                                     Let target = _targetManager.GetItem(g.Key.Item2)
                                     Where task IsNot Nothing AndAlso target IsNot Nothing AndAlso _transferMonitors.ContainsKey(Tuple.Create(task.Type, target.Type))
                                     From o In _transferMonitors(Tuple.Create(task.Type, target.Type)).Select(Function(m) m.Item2.Monitor(task, target, g).Select(Function(n) Tuple.Create(m.Item1, n)))
                                     Select o).Merge()

        ' Every element is (notification type, message), so one subscriber can dispatch all three
        ' kinds.
        Dim notifications = taskNotifications.Merge(targetNotifications).Merge(transferNotifications)

        _notifications.Disposable = notifications.Subscribe(Sub(notification As Tuple(Of String, String))
                                                                Dim notifier As INotifier = Nothing
                                                                ' A message whose notification type has no
                                                                ' registered notifier is dropped without a trace.
                                                                If _notifiers.TryGetValue(notification.Item1, notifier) Then
                                                                    notifier.Send(notification.Item2)
                                                                End If
                                                            End Sub)
    End Sub

    ''' <summary>
    ''' Each configurable plugin adds its own element, in GetPlugins order. The session element is
    ''' passed through unchanged.
    ''' </summary>
    Public Function GetConfiguration(session As XElement) As XElement Implements INotificationManager.GetConfiguration
        Dim config As New XElement("NotificationConfiguration")

        For Each plugin In GetPlugins(Of IXmlConfigurable)()
            config.Add(plugin.Serialize(session))
        Next

        Return config
    End Function

    Public Sub UpdateConfiguration(element As XElement) Implements INotificationManager.UpdateConfiguration
        If element Is Nothing Then Throw New ArgumentNullException(NameOf(element))

        ' May be Nothing if there is no session child, and is handed to plugins as it is.
        Dim session = element.Element("session")

        For Each plugin In GetPlugins(Of IXmlConfigurable)()
            ' Only the first child with the plugin's element name is used. A missing element
            ' leaves that plugin's settings as they were.
            Dim data = element.Elements(plugin.ElementName).FirstOrDefault()

            If data Is Nothing Then
                _trace.TraceEvent(TraceEventType.Warning, 0, "Notification configuration data element {0} was missing.", plugin.ElementName)
                Continue For
            End If

            Try
                plugin.Deserialize(data, session)
            Catch ex As Exception
                _trace.TraceEvent(TraceEventType.[Error], 0, "Notification configuration could not be updated because: {0}", ex)
                ' Plugins already deserialized keep their new settings, so they are saved and the
                ' pipeline is rebuilt before the error is passed to the caller.
                OnSaveDataChanged()
                RestartNotifications()
                Throw
            End Try
        Next

        ' Saving and rebuilding let each monitor's Monitor call run again under its new settings.
        ' It also redoes the per-group task and target lookups.
        OnSaveDataChanged()
        RestartNotifications()
    End Sub

    Public Function SendTestMessage(notificationType As String) As Exception Implements INotificationManager.SendTestMessage
        ' A null or empty type raises ArgumentNullException. An unregistered type raises
        ' ArgumentException, as does a type registered with a Nothing notifier.
        If String.IsNullOrEmpty(notificationType) Then
            Throw New ArgumentNullException(NameOf(notificationType))
        End If

        Dim notifier As INotifier = Nothing

        If Not _notifiers.TryGetValue(notificationType, notifier) Then
            Throw New ArgumentException(String.Format("Notification type {0} is not supported.", notificationType))
        End If

        If notifier Is Nothing Then
            Throw New ArgumentException(String.Format("Notification type {0} is not loaded.", notificationType))
        End If

        ' Failures are reported through the returned exception rather than thrown here.
        Return notifier.SendTestMessage()
    End Function

    Private Sub TaskStatusUpdated(e As TaskStatusEventArgs) Implements IExecutionEventSink.TaskStatusUpdated
        _taskStatusUpdates.OnNext(e)
    End Sub

    Private Sub TransferProgressUpdated(e As TransferProgressEventArgs) Implements IExecutionEventSink.TransferProgressUpdated
        _transferStatusUpdates.OnNext(e)
    End Sub

    Public Event SaveDataChanged As EventHandler Implements INotifySaveDataChanged.SaveDataChanged
    Private Sub OnSaveDataChanged()
        RaiseEvent SaveDataChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads Value for every import, so each monitor is created here. Keys equal under keyComparer
    ''' share one list. For example, monitors for "Copy" and "copy" land in the same entry, in
    ''' import order.
    ''' </summary>
    Private Shared Function ToDictionary(Of T, TMetadata, TKey)([imports] As IEnumerable(Of Lazy(Of T, TMetadata)), keySelector As Func(Of TMetadata, TKey), valueSelector As Func(Of TMetadata, String), keyComparer As IEqualityComparer(Of TKey)) As Dictionary(Of TKey, IEnumerable(Of Tuple(Of String, T)))
        Dim dictionary As New Dictionary(Of TKey, IEnumerable(Of Tuple(Of String, T)))(keyComparer)

        For Each item In [imports]
            Dim key = keySelector(item.Metadata)
            Dim val As New Tuple(Of String, T)(valueSelector(item.Metadata), item.Value)

            If dictionary.ContainsKey(keySelector(item.Metadata)) Then
                ' The cast holds because every value added by this method is a List.
                DirectCast(dictionary(key), List(Of Tuple(Of String, T))).Add(val)
            Else
                dictionary.Add(key, New List(Of Tuple(Of String, T))(New Tuple(Of String, T)() {val}))
            End If
        Next

        Return dictionary
    End Function

    ''' <summary>
    ''' Compares (task type, target type) pairs ignoring case, giving the transfer map the same
    ''' matching rule as the single-type maps.
    ''' </summary>
    Private NotInheritable Class TypePairComparer
        Implements IEqualityComparer(Of Tuple(Of String, String))

        Public Overloads Function Equals(x As Tuple(Of String, String), y As Tuple(Of String, String)) As Boolean Implements IEqualityComparer(Of Tuple(Of String, String)).Equals
            ' Two Nothing pairs are equal. A Nothing pair never equals a non-Nothing one.
            If x Is Nothing OrElse y Is Nothing Then Return x Is y
            Return StringComparer.OrdinalIgnoreCase.Equals(x.Item1, y.Item1) AndAlso StringComparer.OrdinalIgnoreCase.Equals(x.Item2, y.Item2)
        End Function

        Public Overloads Function GetHashCode(obj As Tuple(Of String, String)) As Integer Implements IEqualityComparer(Of Tuple(Of String, String)).GetHashCode
            If obj Is Nothing Then Return 0
            Dim h1 = If(obj.Item1 Is Nothing, 0, StringComparer.OrdinalIgnoreCase.GetHashCode(obj.Item1))
            Dim h2 = If(obj.Item2 Is Nothing, 0, StringComparer.OrdinalIgnoreCase.GetHashCode(obj.Item2))
            ' Both parts are hashed with the case-insensitive comparer, so pairs that Equals
            ' treats as equal hash alike. Multiplying the second part makes ("A", "B") and ("B",
            ' "A") hash differently in general.
            Return h1 Xor (h2 * 31)
        End Function
    End Class
End Class
