' Runs transfers one at a time per named queue. Each request gets a handle, and handles are
' ordered by priority in a queue keyed by the name that the target's provider returns. Only the
' handle at the front of an idle queue is handed the queue's port. Disposing a subscription on a
' handle reports completion back to the manager, which then starts the next pending handle, or
' clears the running flag and closes a serial port once the queue is empty. A single lock guards
' every queue, its contents and its running flag.
Option Strict On
Option Explicit On
Option Infer Off
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.ComponentModel.Composition
Imports System.IO.Ports
Imports System.Reactive
Imports System.Reactive.Concurrency
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.Reactive.Threading.Tasks

<Export()> _
Friend NotInheritable Class TransferQueueManager
  Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service.Transfer")

  ''' <summary>
  ''' Providers are keyed by their metadata type. The dictionary is built, and every provider
  ''' instantiated, on first access, so a duplicate type surfaces as an ArgumentException from
  ''' ToDictionary at that point rather than at construction.
  ''' </summary>
  Private ReadOnly _providers As Lazy(Of Dictionary(Of String, ITargetInfoProvider))
  Private ReadOnly _queues As New Dictionary(Of String, RunningPriorityQueue(Of QueueNamedSubject))(StringComparer.Ordinal)
  ''' <summary>
  ''' Guards _queues, the items in each queue and each queue's HasRunningTransfer flag.
  ''' </summary>
  Private ReadOnly _queueLock As New Object

  <ImportingConstructor()> _
  Public Sub New(<ImportMany()> ByVal providers As IEnumerable(Of Lazy(Of ITargetInfoProvider, ITargetInfoProviderMetadata)))
    If (providers Is Nothing) Then Throw New ArgumentNullException(NameOf(providers))
    _providers = New Lazy(Of Dictionary(Of String, ITargetInfoProvider))(Function() providers.ToDictionary(Function(p) p.Metadata.Type, Function(p) p.Value))
  End Sub

  Public Function RequestTransmission(ByVal taskId As Guid, ByVal target As Target, ByVal kind As TransferKind, ByVal priority As Integer) As IObservable(Of Object)
    If (target Is Nothing) Then Throw New ArgumentNullException(NameOf(target))
    Dim provider As ITargetInfoProvider = Nothing
    If (Not _providers.Value.TryGetValue(target.Type, provider)) Then Throw New ArgumentException("Unknown target type", NameOf(target))
    ' Targets whose info maps to the same queue name share one queue and one port, even when they
    ' belong to different providers.
    Return RequestTransmission(taskId, target.Id, provider.GetQueueName(target.Info), provider, kind, priority)
  End Function

  Friend Function RequestTransmission(ByVal taskId As Guid, ByVal targetId As Guid, ByVal queueName As String, ByVal provider As ITargetInfoProvider, ByVal kind As TransferKind, ByVal priority As Integer) As IObservable(Of Object)
    SyncLock _queueLock
      'Create a queue if the name cannot be found
      If (Not _queues.ContainsKey(queueName)) Then
        _trace.TraceEvent(TraceEventType.Information, 0, "Creating queue {0}", queueName)
        ' The port is created once, by whichever provider first asks for this name; later requests
        ' reuse it.
        _queues.Add(queueName, New RunningPriorityQueue(Of QueueNamedSubject)(provider.CreateQueuePort(queueName)))
      End If

      ' Substring(0, 8) keeps the first block of the GUID's default hyphenated form.
      _trace.TraceEvent(TraceEventType.Information, 0, "Adding run for target {0} to queue {1}", targetId.ToString().Substring(0, 8), queueName)
      Dim namedSubject As QueueNamedSubject = New QueueNamedSubject(Me, queueName, taskId, targetId, kind)
      Dim queue As RunningPriorityQueue(Of QueueNamedSubject) = _queues(queueName)
      ' Only handles still waiting are enumerated, since the running one has already been
      ' dequeued. A repeat of a waiting request returns Nothing, while a repeat of the running one
      ' is accepted.
      If (queue.Any(Function(qns) Not qns.IsCompleted AndAlso qns.Task = taskId AndAlso qns.Target = targetId AndAlso qns.Kind = kind)) Then
        Return Nothing
      End If
      queue.Enqueue(namedSubject, priority)

      'Start the transmission if needed
      If (Not queue.HasRunningTransfer) Then
        ' On an idle queue the new handle is dequeued at once. For example, the first request for
        ' a name is enqueued and immediately given the port, so the returned handle has already
        ' replayed it.
        queue.HasRunningTransfer = True
        StartNextTransmission(queue.Dequeue(), queue.Port)
      End If

      Return namedSubject
    End SyncLock
  End Function

  ''' <summary>
  ''' The port is pushed through OnNext. The handle's one-item replay buffer lets a caller that
  ''' subscribes later still receive it.
  ''' </summary>
  Private Shared Sub StartNextTransmission(ByVal handle As QueueNamedSubject, ByVal port As ConfiguredPort)
    If (port.UpdateConfiguration()) Then _trace.TraceEvent(TraceEventType.Information, 0, "Updated configuration of port for queue {0}", handle.QueueName)
    _trace.TraceEvent(TraceEventType.Start, 0, "Starting transmission from queue {0} to {1} for {2}", handle.QueueName, handle.Target, handle.Task)
    handle.OnNext(port.Port)
  End Sub

  Friend Sub TransmissionComplete(ByVal handle As IObservable(Of Object))
    If (handle Is Nothing) Then Throw New ArgumentNullException(NameOf(handle))
    SyncLock _queueLock
      'Find our queue and do stuff with it
      Dim namedSubject As QueueNamedSubject = TryCast(handle, QueueNamedSubject)
      If (Not _queues.ContainsKey(namedSubject.QueueName)) Then Throw New ArgumentException("This manager does not own the provided handle.", NameOf(handle))
      ' A handle that is already completed is ignored, so disposing a second subscription does
      ' nothing.
      If (namedSubject.IsCompleted) Then Return
      Dim queue As RunningPriorityQueue(Of QueueNamedSubject) = _queues(namedSubject.QueueName)
      ' A handle still waiting in the queue is only completed; it is skipped when its turn comes.
      Dim isWaiting As Boolean = queue.Any(Function(qns) qns Is namedSubject)
      _trace.TraceEvent(TraceEventType.Stop, 0, "Transmission complete from queue {0} to {1} for {2}", namedSubject.QueueName, namedSubject.Target, namedSubject.Task)
      namedSubject.OnCompleted()
      ' A handle that was still waiting is left in the queue and the running transfer is
      ' untouched; the loop below discards it when its turn comes.
      If (isWaiting) Then Return

      Dim nextHandle As QueueNamedSubject = Nothing
      ' Completed handles are skipped. For example, if the queue holds a completed A and then B, A
      ' is dropped and B is started.
      Do While (nextHandle Is Nothing AndAlso queue.Count > 0)
        nextHandle = queue.Dequeue()
        If (nextHandle.IsCompleted) Then nextHandle = Nothing
      Loop
      If (nextHandle IsNot Nothing) Then
        'If we have more in the queue, start it!
        StartNextTransmission(nextHandle, queue.Port)
      Else
        'We have nothing more to send, kill the connection
        queue.HasRunningTransfer = False
        ' Only serial ports are closed; any other port type is left as it is.
        Dim port As SerialPort = TryCast(queue.Port.Port, SerialPort)
        If (port IsNot Nothing) Then port.Close()
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Priority queue that also carries the one port shared by all transfers of its queue name.
  ''' </summary>
  Private NotInheritable Class RunningPriorityQueue(Of T)
    Inherits PriorityQueue(Of T)
    Private ReadOnly _port As ConfiguredPort
    Public Sub New(ByVal port As ConfiguredPort)
      If (port Is Nothing) Then Throw New ArgumentNullException(NameOf(port))
      _port = port
    End Sub
    Public ReadOnly Property Port As ConfiguredPort
      Get
        Return _port
      End Get
    End Property
    ''' <summary>
    ''' Set when a handle is started, and cleared only when TransmissionComplete finds nothing left
    ''' to run; read and written only under _queueLock.
    ''' </summary>
    Public Property HasRunningTransfer As Boolean
  End Class

  ''' <summary>
  ''' Handle for one requested transfer: subscribers receive the port once the transfer starts, and
  ''' disposing a subscription releases the queue.
  ''' </summary>
  Private NotInheritable Class QueueNamedSubject
    Implements ISubject(Of Object), IDisposable

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Private Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
        If (disposing) Then
          ' dispose managed state (managed objects).
          If (_subject IsNot Nothing) Then
            _subject.Dispose()
          End If
        End If
      End If
      Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    Private ReadOnly _owner As TransferQueueManager
    ''' <summary>
    ''' Keeps the last value, so the port reaches subscribers that arrive after it was sent.
    ''' </summary>
    Private ReadOnly _subject As New ReplaySubject(Of Object)(1)
    Private ReadOnly _queueName As String
    Private _isCompleted As Boolean
    Private _task As Guid
    Private _target As Guid
    Private _kind As TransferKind

    Public Sub New(ByVal owner As TransferQueueManager, ByVal queueName As String, ByVal task As Guid, ByVal target As Guid, ByVal kind As TransferKind)
      _owner = owner
      _queueName = queueName
      _task = task
      _target = target
      _kind = kind
    End Sub

    Public ReadOnly Property QueueName As String
      Get
        Return _queueName
      End Get
    End Property

    Public ReadOnly Property IsCompleted As Boolean
      Get
        Return _isCompleted
      End Get
    End Property

    Public ReadOnly Property Task As Guid
      Get
        Return _task
      End Get
    End Property

    Public ReadOnly Property Target As Guid
      Get
        Return _target
      End Get
    End Property

    Public ReadOnly Property Kind As TransferKind
      Get
        Return _kind
      End Get
    End Property

    Public Function Subscribe(ByVal observer As IObserver(Of Object)) As IDisposable Implements IObservable(Of Object).Subscribe
      ' Disposing the returned subscription calls TransmissionComplete, which frees the queue for
      ' the next handle. A subscriber must therefore dispose it when finished with the port.
      Return New CompositeDisposable(_subject.Subscribe(observer), Disposable.Create(Sub() _owner.TransmissionComplete(Me)))
    End Function

    Public Sub OnCompleted() Implements IObserver(Of Object).OnCompleted
      ' The check and set happen together under the lock, so only the first caller forwards
      ' completion to the subject.
      SyncLock _subject
        If (_isCompleted) Then Return
        _isCompleted = True
      End SyncLock
      _subject.OnCompleted()
    End Sub

    Public Sub OnError(ByVal [error] As Exception) Implements IObserver(Of Object).OnError
      _subject.OnError([error])
    End Sub

    ''' <summary>
    ''' StartNextTransmission uses this to deliver the port.
    ''' </summary>
    Public Sub OnNext(ByVal value As Object) Implements IObserver(Of Object).OnNext
      _subject.OnNext(value)
    End Sub
  End Class
End Class
