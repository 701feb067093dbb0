' Tracks the live progress of one target within a transfer task so it can be bound to a view. It
' subscribes to a stream of progress notifications and copies each one's status, message and error
' into properties that raise PropertyChanged only when the value differs. It also listens to the
' target's own PropertyChanged and forwards Name changes. Dispose ends the subscription and
' detaches from the target, whose event otherwise keeps a delegate pointing at this instance.
Imports System.ComponentModel

Imports ZenroRo.WellaVan.Transfer.Core


Namespace Model
    Friend NotInheritable Class TargetStatus
        Implements INotifyPropertyChanged
        Implements IDisposable

        Private disposedValue As Boolean

        Private ReadOnly _task As Guid
        Private ReadOnly _subscription As IDisposable
        Private ReadOnly _target As Target
        Private _status As TransferStatus
        Private _message As String
        Private _error As Exception

        ''' <summary>
        ''' Hooks up both the progress stream and the target event straight away, so the caller must
        ''' Dispose the instance to undo both.
        ''' </summary>
        Public Sub New(taskId As Guid, target As Target, changes As IObservable(Of TransferProgressEventArgs))
            If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
            If changes Is Nothing Then Throw New ArgumentNullException(NameOf(changes))

            _task = taskId
            _target = target
            ' Each notification overwrites all three values. The error and completion callbacks
            ' are empty, so a failed or finished stream simply leaves the last values in place.
            _subscription = changes.Subscribe(Sub(tp)
                                                  Status = tp.Status
                                                  Message = tp.Message

                                                  ' An AggregateException is flattened, and if exactly
                                                  ' one inner exception remains it is exposed
                                                  ' directly. For example, an aggregate wrapping an
                                                  ' aggregate that wraps one IOException becomes that
                                                  ' IOException, while two inner exceptions keep the
                                                  ' original aggregate.
                                                  Dim ae = TryCast(tp.Error, AggregateException)
                                                  If ae Is Nothing Then
                                                      [Error] = tp.Error
                                                  Else
                                                      ae = ae.Flatten()
                                                      If ae.InnerExceptions.Count = 1 Then
                                                          [Error] = ae.InnerExceptions(0)
                                                      Else
                                                          [Error] = tp.Error
                                                      End If
                                                  End If
                                              End Sub,
                                                  Sub(ex)
                                                  End Sub,
                                                  Sub()
                                                  End Sub)
            AddHandler target.PropertyChanged, AddressOf TargetPropertyChanged
        End Sub

        ''' <summary>
        ''' The disposedValue flag makes repeated calls do nothing, and with disposing False no
        ''' managed objects are touched.
        ''' </summary>
        Private Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _subscription IsNot Nothing Then
                        _subscription.Dispose()
                    End If
                    RemoveHandler _target.PropertyChanged, AddressOf TargetPropertyChanged
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public ReadOnly Property Task As Guid
            Get
                Return _task
            End Get
        End Property

        Public ReadOnly Property Id As Guid
            Get
                Return _target.Id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _target.Name
            End Get
        End Property

        Public Property Status As TransferStatus
            Get
                Return _status
            End Get
            Private Set(value As TransferStatus)
                If value <> _status Then
                    _status = value
                    OnPropertyChanged(NameOf(Status))
                End If
            End Set
        End Property

        Public Property Message As String
            Get
                Return _message
            End Get
            Private Set(value As String)
                If value <> _message Then
                    _message = value
                    OnPropertyChanged(NameOf(Message))
                End If
            End Set
        End Property

        Public Property [Error] As Exception
            Get
                Return _error
            End Get
            Private Set(value As Exception)
                ' Compares by reference, so a different exception instance counts as a change even
                ' when its content matches.
                If value IsNot _error Then
                    _error = value
                    OnPropertyChanged(NameOf([Error]))
                End If
            End Set
        End Property

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub TargetPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only a Name change on the target is forwarded, raised as this object's own Name so
            ' that bindings refresh.
            If String.Equals(e.PropertyName, NameOf(Name), StringComparison.Ordinal) Then
                OnPropertyChanged(NameOf(Name))
            End If
        End Sub
    End Class
End Namespace
