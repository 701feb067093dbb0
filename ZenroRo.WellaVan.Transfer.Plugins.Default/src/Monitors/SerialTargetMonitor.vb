' Turns one target's stream of transfer progress events into notification strings. It sends one
' message when consecutive failing runs reach a threshold, and one when the first clean run
' follows that report. Packetize groups the events into runs, and Scan folds each run's outcome
' into a MonitorStatus. Where and Select then turn only the reportable states into messages built
' by the subclass. MonitorStatus is a closed set of three states, and Switch makes each step
' handle failed, first-success and continued-success cases separately.
Imports System.ComponentModel.Composition
Imports System.Reactive.Linq
Imports ZenroRo.Common
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.Reactive
Imports ZenroRo.Extensions

Namespace Monitors
    ''' <summary>
    ''' Subclasses supply only the message text; counting failures and suppressing repeat
    ''' notifications happen here.
    ''' </summary>
    Public MustInherit Class SerialTargetMonitor
        Implements ITargetMonitor

        Protected MustOverride Function CreateSuccessMessage(target As Target) As String
        Protected MustOverride Function CreateFailureMessage(target As Target) As String

        ''' <summary>
        ''' The pipeline lambdas read this on every evaluation, so the current value decides. With
        ''' the default of 6, the failure message goes out on the sixth consecutive failing run.
        ''' </summary>
        Public Property ConsecutiveFailureThreshold As Integer = 6

        Public Function Monitor(target As Target, events As IObservable(Of TransferProgressEventArgs)) As IObservable(Of String) _
            Implements ITargetMonitor.Monitor

            ' Packetize gets a Finished predicate and a Started predicate, and each run it yields
            ' is a sequence of events. The fold starts from ContinuedSuccess, so the first runs
            ' behave as if they follow a success.
            Return events.Packetize((Function(e As TransferProgressEventArgs) e.Status = TransferStatus.Finished),
                                    (Function(e As TransferProgressEventArgs) e.Status = TransferStatus.Started)) _
                         .Scan(CType(MonitorStatus.ContinuedSuccess.Instance, MonitorStatus), _
                               Function(status, run)
                                   ' A run ended by a user stop counts as neither failure nor
                                   ' success: a failure streak is kept, and FirstSuccess settles
                                   ' to ContinuedSuccess.
                                   If run.Last().Message = "Stopped by user" Then
                                       ' At exactly the threshold the count is raised by one so
                                       ' the Where below no longer matches. Otherwise the
                                       ' unchanged state would pass it again and repeat the
                                       ' failure message; with threshold 6, Failed(6) becomes
                                       ' Failed(7).
                                       Return status.Switch(Of MonitorStatus)(Function(f) If(f.Count = ConsecutiveFailureThreshold, New MonitorStatus.Failed(f.Count + 1), f),
                                                                              Function(fs) MonitorStatus.ContinuedSuccess.Instance,
                                                                              Function(cs) cs)
                                   ElseIf run.Any(Function(e) e.Error IsNot Nothing) Then
                                       ' An error on any event makes the whole run a failure. A
                                       ' streak grows by one, and after a success it restarts at
                                       ' 1.
                                       Return status.Switch(Of MonitorStatus)(Function(f) New MonitorStatus.Failed(f.Count + 1),
                                                                              Function(fs) New MonitorStatus.Failed(1),
                                                                              Function(cs) New MonitorStatus.Failed(1))
                                   Else
                                       ' A clean run after fewer failures than the threshold
                                       ' recovers silently. After a reported streak (count 6 or
                                       ' more by default), FirstSuccess yields one success
                                       ' message, and the next clean run settles to
                                       ' ContinuedSuccess.
                                       Return status.Switch(Of MonitorStatus)(Function(f) If(f.Count < ConsecutiveFailureThreshold,
                                                                                             CType(MonitorStatus.ContinuedSuccess.Instance, MonitorStatus), _
                                                                                             MonitorStatus.FirstSuccess.Instance),
                                                                              Function(fs) MonitorStatus.ContinuedSuccess.Instance,
                                                                              Function(cs) MonitorStatus.ContinuedSuccess.Instance)
                                   End If
                               End Function) _
                         .Where(Function(status) status.Switch(Of Boolean)(Function(f) f.Count = ConsecutiveFailureThreshold,
                                                                           Function(fs) True,
                                                                           Function(cs) False)) _
                         .Select(Function(status) status.Switch(Of String)(Function(f) CreateFailureMessage(target),
                                                                           Function(fs) CreateSuccessMessage(target),
                                                                           Function(cs) As String
                                                                               ' The Where above lets no ContinuedSuccess through,
                                                                               ' so this branch is not reached in this pipeline.
                                                                               Throw New InvalidOperationException("Continue success should not notifications.")
                                                                           End Function))
        End Function

        Private MustInherit Class MonitorStatus

            ''' <summary>
            ''' Only derived classes can construct a status, and Switch recognises only the three
            ''' nested ones.
            ''' </summary>
            Protected Sub New()
            End Sub

            ''' <summary>
            ''' Dispatches on the runtime subclass with TryCast, checking Failed, FirstSuccess, then
            ''' ContinuedSuccess, and returns the matching function's result. Any other subclass
            ''' reaches the throw.
            ''' </summary>
            Public Function [Switch](Of T)(failed As Func(Of Failed, T), _
                                           firstSuccess As Func(Of FirstSuccess, T), _
                                           continuedSuccess As Func(Of ContinuedSuccess, T)) As T
                Dim failedStatus = TryCast(Me, MonitorStatus.Failed)
                If failedStatus IsNot Nothing Then
                    Return failed(failedStatus)
                End If
                Dim firstSuccessStatus = TryCast(Me, MonitorStatus.FirstSuccess)
                If firstSuccessStatus IsNot Nothing Then
                    Return firstSuccess(firstSuccessStatus)
                End If
                Dim continuedSuccessStatus = TryCast(Me, MonitorStatus.ContinuedSuccess)
                If continuedSuccessStatus IsNot Nothing Then
                    Return continuedSuccess(continuedSuccessStatus)
                End If
                Throw New InvalidOperationException("Unknown MontiorSuccess type")
            End Function

            ''' <summary>
            ''' Holds how many runs in a row have failed. The pipeline creates a new instance for
            ''' each change instead of mutating one.
            ''' </summary>
            Public Class Failed
                Inherits MonitorStatus

                Private ReadOnly _count As Integer
                Public Sub New(count As Integer)
                    _count = count
                End Sub

                Public ReadOnly Property Count As Integer
                    Get
                        Return _count
                    End Get
                End Property
            End Class

            Public Class FirstSuccess
                Inherits MonitorStatus

                ''' <summary>
                ''' FirstSuccess and ContinuedSuccess carry no data, so each has one shared instance
                ''' behind a private constructor, reached through Instance.
                ''' </summary>
                Private Shared ReadOnly _instance As New FirstSuccess
                Private Sub New()
                End Sub

                Public Shared ReadOnly Property Instance As FirstSuccess
                    Get
                        Return _instance
                    End Get
                End Property
            End Class

            Public Class ContinuedSuccess
                Inherits MonitorStatus

                Private Shared ReadOnly _instance As New ContinuedSuccess
                Private Sub New()
                End Sub

                Public Shared ReadOnly Property Instance As ContinuedSuccess
                    Get
                        Return _instance
                    End Get
                End Property
            End Class

        End Class

    End Class
End Namespace
