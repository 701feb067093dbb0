Imports System.Reactive.Disposables
Imports System.ServiceModel

''' <summary>
''' Holds the callback sinks of remote clients and drops any that time out or fail to communicate
''' during a callback.
''' </summary>
Public MustInherit Class EventSource(Of TSink)
    ' This type can be used to store references to event sinks.
    ' It protects the event sink against possible exceptions
    ' that might occur on event callback.

    Private ReadOnly _subscribers As New List(Of TSink)
    Private ReadOnly _subLock As New Object

    ' The goal of this property is to allow derived classes
    ' to provide their own TraceSource for more convenient debugging.
    Protected MustOverride ReadOnly Property TraceSource As TraceSource

    ''' <summary>
    ''' Null and duplicate clients are not added, but the returned disposable still unsubscribes the
    ''' given client.
    ''' </summary>
    Public Function Subscribe(client As TSink) As IDisposable
        SyncLock _subLock
            ' NOTE: trying to remove a non-existing element from a List(Of T) is perfectly legal
            If client IsNot Nothing AndAlso Not _subscribers.Contains(client) Then
                _subscribers.Add(client)
            End If
        End SyncLock
        Return Disposable.Create(Sub() Unsubscribe(client))
    End Function

    Private Sub Unsubscribe(client As TSink)
        SyncLock _subLock
            _subscribers.Remove(client)
        End SyncLock
    End Sub

    Public Sub ClearSubscriptions()
        SyncLock _subLock
            _subscribers.Clear()
        End SyncLock
    End Sub

    Protected Sub AddContextSubscription()
        ' Registers the callback channel of the client making the current service call.
        Subscribe(OperationContext.Current.GetCallbackChannel(Of TSink))
    End Sub

    Protected Sub RemoveContextSubscription()
        Unsubscribe(OperationContext.Current.GetCallbackChannel(Of TSink))
    End Sub

    ''' <summary>
    ''' The callback runs for every sink while the lock is held, so Subscribe and Unsubscribe from
    ''' other threads wait until all sinks have been called. Exceptions other than timeout or
    ''' communication errors propagate and stop the loop.
    ''' </summary>
    Protected Sub ExecuteCallback(toCall As Action(Of TSink))
        ' Make a list of faulted sinks and then remove them from the sinks list.
        ' We don't remove sinks inside the loop.
        Dim faulted As New List(Of TSink)
        SyncLock _subLock
            ' Execute callback
            For Each sink In _subscribers
                Try
                    toCall.Invoke(sink)
                Catch ex As TimeoutException
                    ' The operation has timed out.
                    ' In this case we will remove the client.
                    faulted.Add(sink)
                Catch ex As CommunicationException
                    ' There was a communication problem.
                    ' In this case we will also remove the client.
                    faulted.Add(sink)
                End Try
            Next
            ' Remove faulted sinks.
            If faulted.Count > 0 Then
                TraceSource.TraceEvent(TraceEventType.Warning, 0, "Removing {0} faulted sinks.", faulted.Count)
                For Each c In faulted
                    ' Removing after the loop avoids changing the list while it is being
                    ' enumerated.
                    _subscribers.Remove(c)
                Next
            End If
        End SyncLock
    End Sub
End Class
