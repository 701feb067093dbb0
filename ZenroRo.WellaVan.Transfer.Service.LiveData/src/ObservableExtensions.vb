Imports System.ComponentModel.Composition
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Reactive
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.WellaVan.Transfer.Service.Plugins.Default

''' <summary>
''' Implements backup sources when an exception occurs.
''' </summary>
Friend Module ObservableExtensions

    ''' <summary>
    ''' Ignores any error raised by the source and completes the sequence instead.
    ''' </summary>
    <Extension()>
    Public Function Swallow(Of T)(source As IObservable(Of T)) As IObservable(Of T)
        ' Errors are dropped without being reported, so a failed source and an empty one look
        ' the same to subscribers.
        Return source.Catch(Observable.Empty(Of T)())
    End Function

    ''' <summary>
    ''' Combines two sequences, like zip, with the option of backup sequences should one or the other sequence fail.
    ''' </summary>
    ''' <typeparam name="TLeft">Type of the value produced by the left source.</typeparam>
    ''' <typeparam name="TRight">Type of the value produced by the right source.</typeparam>
    ''' <typeparam name="TCombined">Type of the value produced by the zip result selector.</typeparam>
    ''' <param name="left">Left source.</param>
    ''' <param name="right">Right source.</param>
    ''' <param name="combiner">Function to convert a left and right source value to a combined output.</param>
    ''' <returns>
    ''' Observable sequence that is the result of combining left and right sources together.
    ''' </returns>
    ''' <remarks>
    ''' If a source fails, a merged event is not generated until the next source value is returned.  All sources already available for
    ''' merging at the time of the failure will also be merged.
    ''' </remarks>
    <Extension()>
    Public Function CombineWithBackups(Of TLeft, TRight, TCombined)(
        left As IEnumerable(Of IObservable(Of TLeft)),
        right As IEnumerable(Of IObservable(Of TRight)),
        combiner As Func(Of TLeft, TRight, TCombined)) As IObservable(Of Either(Of Exception, TCombined))

        ' Arguments are checked eagerly, so a bad call fails here rather than on subscription.
        If left Is Nothing Then Throw New ArgumentNullException("left")
        If right Is Nothing Then Throw New ArgumentNullException("right")
        If combiner Is Nothing Then Throw New ArgumentNullException("combiner")

        ' Each subscription gets its own enumerators, buffers and counter; nothing is shared
        ' between subscribers.
        Return Observable.Create(Of Either(Of Exception, TCombined))(
        Function(obs)
            ' 1. Bind both streams first.

            Dim results = New CompositeDisposable

            ' Cancelled when the returned CompositeDisposable is disposed; the loops below
            ' check it so a disposed subscription stops forwarding.
            Dim cancellation = New CancellationDisposable()
            results.Add(cancellation)

            Dim leftStream = New TriggeredEnumerableObservable(Of TLeft)(left)
            Dim rightStream = New TriggeredEnumerableObservable(Of TRight)(right)
            results.Add(leftStream)
            results.Add(rightStream)

            ' Each GetNext replaces and disposes the subscription to the previous source in
            ' that stream.
            Dim leftDisposable = New SerialDisposable()
            Dim rightDisposable = New SerialDisposable()
            results.Add(leftDisposable)
            results.Add(rightDisposable)

            ' Every value ever received is kept, so a new value pairs with all earlier values
            ' from the other side. Example: left a, b and right x give (a,x), (b,x); a later
            ' right y adds (a,y), (b,y).
            Dim leftValues = New List(Of TLeft)
            Dim rightValues = New List(Of TRight)
            Dim combinables = New List(Of Tuple(Of TLeft, TRight))

            ' Fires once per round, when the counter reaches zero.
            Dim waitingForData = New Subject(Of Unit)()
            ' Streams still expected to report in this round: 2 at start, then the number of
            ' uncompleted streams on each restart.
            Dim pendingStreams As Integer

            ' Called on every value and on every completion of a stream's results; whichever
            ' call brings the counter to zero triggers emission.
            Dim combine As Action =
            Sub()
                ' Technically, if the source sequences are hot, the sequence
                ' could re-enter here without the lock.
                If Interlocked.Decrement(pendingStreams) = 0 Then
                    waitingForData.OnNext(Unit.Default)
                End If
            End Sub

            ' Pairs are built under the same lock as emission, so a round never sees a
            ' half-built list.
            results.Add(leftStream.Results.Subscribe(Sub(l)
                                                         SyncLock combinables
                                                             leftValues.Add(l)
                                                             For Each r In rightValues
                                                                 combinables.Add(Tuple.Create(l, r))
                                                             Next
                                                         End SyncLock
                                                         ' Invoked outside the lock; emission takes the lock
                                                         ' itself.
                                                         combine.Invoke()
                                                     End Sub,
                                                     AddressOf obs.OnError,
                                                     combine))

            results.Add(rightStream.Results.Subscribe(Sub(r)
                                                          SyncLock combinables
                                                              rightValues.Add(r)
                                                              For Each l In leftValues
                                                                  combinables.Add(Tuple.Create(l, r))
                                                              Next
                                                          End SyncLock
                                                          combine.Invoke()
                                                      End Sub,
                                                      AddressOf obs.OnError,
                                                      combine))

            ' Observers are called while the lock is held.
            results.Add(waitingForData.Subscribe(
            Sub(u)
                SyncLock combinables
                    ' A round with no new pairs emits nothing but still restarts or completes
                    ' the streams.
                    For Each c In combinables
                        ' A combiner exception does not end the sequence; it is sent as an
                        ' InProgress value and the remaining pairs are still processed.
                        Try
                            ' Forward events with combined value.
                            obs.OnNext(Either(Of Exception, TCombined).Result(combiner(c.Item1, c.Item2)))
                        Catch ex As Exception
                            ' Merge exception with next value.
                            obs.OnNext(Either(Of Exception, TCombined).InProgress(ex))
                        End Try

                        ' Stops mid-round after disposal; unsent pairs stay in the list.
                        If cancellation.Token.IsCancellationRequested Then Exit Sub
                    Next
                    ' Cleared only after a full round, so no pair is sent twice.
                    combinables.Clear()

                    ' Start next set of values; if any are completed, we're done.
                    If leftStream.IsCompleted AndAlso rightStream.IsCompleted Then
                        obs.OnCompleted()
                    Else
                        ' Restart waiting sequence.

                        If Not cancellation.Token.IsCancellationRequested Then
                            ' Example: left completed and right open gives 0 + 1 = 1, so the
                            ' next right value alone triggers the next round.
                            pendingStreams = CInt(If(leftStream.IsCompleted, 0, 1)) +
                                          CInt(If(rightStream.IsCompleted, 0, 1))

                            ' Each round moves to the next observable in the enumerable; the
                            ' exception is used only once it is exhausted.
                            If Not leftStream.IsCompleted Then leftDisposable.Disposable = leftStream.GetNext(New ArgumentException("The left sequence completed without a valid result."))
                            If Not rightStream.IsCompleted Then rightDisposable.Disposable = rightStream.GetNext(New ArgumentException("The right sequence completed without a valid result."))
                        End If
                    End If
                End SyncLock
            End Sub))


            ' The counter is set before the first GetNext because a synchronous source can
            ' report during subscription.
            If Not cancellation.Token.IsCancellationRequested Then
                ' 2. Start the initial sources.
                pendingStreams = 2

                leftDisposable.Disposable = leftStream.GetNext(New ArgumentException("The left sequence contained no elements."))
                rightDisposable.Disposable = rightStream.GetNext(New ArgumentException("The right sequence contained no elements."))
            End If

            ' Disposing this releases the enumerators, subjects and current source
            ' subscriptions together.
            Return results
        End Function)
    End Function

    ''' <summary>
    ''' Subscribes to the next observable of the enumerable only when GetNext is called and
    ''' republishes values through one subject.
    ''' </summary>
    Private Class TriggeredEnumerableObservable(Of T)
        Implements IDisposable

        Private ReadOnly _source As IEnumerator(Of IObservable(Of T))
        Private _isCompleted As Boolean
        Private ReadOnly _results As New Subject(Of T)

        Public Sub New(source As IEnumerable(Of IObservable(Of T)))
            ' The enumerator is created once and never reset, so each GetNext continues where
            ' the last one stopped.
            _source = source.GetEnumerator()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _source IsNot Nothing Then _source.Dispose()
            If _results IsNot Nothing Then _results.Dispose()
        End Sub

        Public ReadOnly Property IsCompleted As Boolean
            Get
                Return _isCompleted
            End Get
        End Property

        Public ReadOnly Property Results As IObservable(Of T)
            Get
                Return _results
            End Get
        End Property

        Private Function GetNextObservable(exception As Exception) As IObservable(Of T)
            If _source.MoveNext() Then
                ' A failing source is replaced by the next one, recursively, until one
                ' succeeds or the enumerable runs out.
                Return _source.Current.Catch(Function(ex As Exception) GetNextObservable(ex))
            Else
                ' The caller's exception is used only when no source remains.
                Return Observable.Throw(Of T)(exception)
            End If
        End Function

        Public Function GetNext(exception As Exception) As IDisposable
            ' Stays True until the first value arrives; a source that completes without a
            ' value becomes an error.
            Dim awaitingValue = True
            Return GetNextObservable(exception).Subscribe(
                Sub(l)
                    awaitingValue = False
                    _results.OnNext(l)
                End Sub,
                Sub(ex)
                    ' Any error, including running out of backups, becomes completion of
                    ' Results and marks the stream done.
                    _isCompleted = True
                    _results.OnCompleted()
                End Sub,
                Sub()
                    If awaitingValue Then
                        ' Reaches the combined observer's OnError through the Results
                        ' subscription and ends the whole sequence.
                        _results.OnError(New InvalidOperationException("Source completed without providing data."))
                    End If
                End Sub)
        End Function
    End Class

End Module
