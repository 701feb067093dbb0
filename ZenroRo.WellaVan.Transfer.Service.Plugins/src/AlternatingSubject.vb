' Publishes two Unit signals that strictly take turns: First fires only when no trigger has been
' accepted yet or the last accepted one was TriggerSecond, and Second fires only after an accepted
' TriggerFirst. Out-of-turn triggers are dropped. Both triggers share one lock and the
' _readyForFirst flag, so the check, the flip and the OnNext happen as one step.
Imports System.Reactive
Imports System.Reactive.Subjects

Friend NotInheritable Class AlternatingSubject
    Implements IDisposable

    Private _disposed As Boolean
    ''' <summary>
    ''' Starts True, so the first accepted trigger must be TriggerFirst; e.g. TriggerSecond,
    ''' TriggerFirst, TriggerFirst, TriggerSecond emits only First, then Second.
    ''' </summary>
    Private _readyForFirst As Boolean = True
    Private _triggerLock As New Object
    Private _first As New Subject(Of Unit)
    Private _second As New Subject(Of Unit)

    Private Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                If _first IsNot Nothing Then
                    _first.Dispose()
                End If
                If _second IsNot Nothing Then
                    _second.Dispose()
                End If
            End If
        End If
        _disposed = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property First As System.IObservable(Of Unit)
        Get
            Return _first
        End Get
    End Property

    Public ReadOnly Property Second As System.IObservable(Of Unit)
        Get
            Return _second
        End Get
    End Property

    Public Sub TriggerFirst()
        SyncLock _triggerLock
            If Me._readyForFirst Then
                _readyForFirst = False
                _first.OnNext(Nothing)
            End If
        End SyncLock
    End Sub
    Public Sub TriggerSecond()
        SyncLock _triggerLock
            If Not Me._readyForFirst Then
                _readyForFirst = True
                _second.OnNext(Nothing)
            End If
        End SyncLock
    End Sub
End Class
