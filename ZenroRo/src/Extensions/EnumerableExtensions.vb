' Adds two lazy sequence operators and a string join. IndexesWhere yields the zero-based positions
' of elements that satisfy a predicate, through one object that is both the sequence and its
' enumerator. Zip pairs two sequences element by element through a selector, using a sequence
' object that creates a fresh pair of source enumerators for each enumeration. Arguments are
' checked when the method is called, while elements are read only as the result is enumerated.
Namespace Extensions
    Public Module EnumerableExtensions
        ''' <summary>
        ''' For {5, 8, 3, 9} and x &gt; 4 the result is 0, 1, 3. The source's GetEnumerator is
        ''' called here, when the extension is invoked, not on first enumeration.
        ''' </summary>
        <Runtime.CompilerServices.Extension> _
        Public Function IndexesWhere(Of T)(this As IEnumerable(Of T), predicate As Func(Of T, Boolean)) As IEnumerable(Of Integer)
            If this Is Nothing Then Throw New ArgumentNullException("this")
            If predicate Is Nothing Then Throw New ArgumentNullException("predicate")

            Return New IndexesWhereIterator(Of T)(this, predicate)
        End Function

        ''' <summary>
        ''' GetEnumerator returns the object itself, so every enumeration of the result shares one
        ''' source position. A For Each loop disposes it at the end, and any later MoveNext, Current
        ''' or Reset then throws ObjectDisposedException.
        ''' </summary>
        Private Class IndexesWhereIterator(Of T)
            Implements IEnumerable(Of Integer), IEnumerator(Of Integer)

            Private disposedValue As Boolean

            Private _base As IEnumerator(Of T)
            Private _predicate As Func(Of T, Boolean)

            Public Sub New(base As IEnumerable(Of T), predicate As Func(Of T, Boolean))
                _base = base.GetEnumerator()
                _predicate = predicate
            End Sub

            ''' <summary>
            ''' Only the first call disposes the source enumerator, and disposedValue is set on
            ''' every call, including one with disposing False.
            ''' </summary>
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                        If _base IsNot Nothing Then
                            _base.Dispose()
                        End If
                    End If
                End If
                Me.disposedValue = True
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Следующий код добавлен Visual Basic для правильной реализации шаблона высвобождаемого объекта.
                ' Не изменяйте этот код. Поместите код очистки выше в метод Dispose(disposing As Boolean).
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            Public Function GetEnumerator() As IEnumerator(Of Integer) Implements IEnumerable(Of Integer).GetEnumerator
                Return Me
            End Function

            Public Function GetEnumeratorImpl() As System.Collections.IEnumerator
                Return Me.GetEnumerator()
            End Function

            Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return Me.GetEnumeratorImpl
            End Function

            ''' <summary>
            ''' Starts at -1 so that the first element read becomes index 0; Current returns -1
            ''' before any MoveNext.
            ''' </summary>
            Private _currentIndex As Integer = -1

            Public ReadOnly Property Current() As Integer Implements IEnumerator(Of Integer).Current
                Get
                    If Me.disposedValue Then
                        Throw New ObjectDisposedException("IndexesWhereIterator")
                    End If

                    Return _currentIndex
                End Get
            End Property

            Private ReadOnly Property System_Collections_IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                If Me.disposedValue Then
                    Throw New ObjectDisposedException("IndexesWhereIterator")
                End If

                Do While _base.MoveNext()
                    ' The index advances for every source element, matched or not, so it always
                    ' equals that element's position in the source.
                    _currentIndex = _currentIndex + 1

                    If _predicate(_base.Current) Then Return True
                Loop

                Return False
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                If Me.disposedValue Then
                    Throw New ObjectDisposedException("IndexesWhereIterator")
                End If

                ' Rewinding relies on the source enumerator's own Reset, which many enumerators do
                ' not support.
                _base.Reset()
                _currentIndex = -1
            End Sub

        End Class

        <Runtime.CompilerServices.Extension> Public Function Join(this As IEnumerable(Of String), separator As String) As String
            If this Is Nothing Then Throw New ArgumentNullException("this")
            ' ToArray reads the whole sequence before String.Join applies the separator.
            Return String.Join(separator, this.ToArray())
        End Function

        ''' <summary>
        ''' Stops at the shorter input, so {1, 2, 3} with {a, b} gives two results.
        ''' </summary>
        <Runtime.CompilerServices.Extension> _
        Public Function Zip(Of TFirst, TSecond, TResult)(first As IEnumerable(Of TFirst), second As IEnumerable(Of TSecond), selector As Func(Of TFirst, TSecond, TResult)) As IEnumerable(Of TResult)
            If first Is Nothing Then Throw New ArgumentNullException("first")
            If second Is Nothing Then Throw New ArgumentNullException("second")
            If selector Is Nothing Then Throw New ArgumentNullException("selector")

            Return New ZipEnumerable(Of TFirst, TSecond, TResult)(first, second, selector)
        End Function

        ''' <summary>
        ''' Keeps the inputs and the selector so that each GetEnumerator call starts both sources
        ''' afresh, which lets the result be enumerated more than once.
        ''' </summary>
        Private NotInheritable Class ZipEnumerable(Of TFirst, TSecond, TResult)
            Implements IEnumerable(Of TResult)

            Private ReadOnly _input1 As IEnumerable(Of TFirst)
            Private ReadOnly _input2 As IEnumerable(Of TSecond)
            Private ReadOnly _selector As Func(Of TFirst, TSecond, TResult)

            Public Sub New(input1 As IEnumerable(Of TFirst), input2 As IEnumerable(Of TSecond), selector As Func(Of TFirst, TSecond, TResult))
                _input1 = input1
                _input2 = input2
                _selector = selector
            End Sub

            Public Function GetEnumerator() As IEnumerator(Of TResult) Implements IEnumerable(Of TResult).GetEnumerator
                Return New ZipEnumerator(Me)
            End Function

            Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return Me.GetEnumerator()
            End Function



            Private NotInheritable Class ZipEnumerator
                Implements IEnumerator(Of TResult)

                Private disposedValue As Boolean

                Private ReadOnly _owner As ZipEnumerable(Of TFirst, TSecond, TResult)
                Private ReadOnly _input1 As IEnumerator(Of TFirst)
                Private ReadOnly _input2 As IEnumerator(Of TSecond)
                Private _current As TResult


                Public Sub New(owner As ZipEnumerable(Of TFirst, TSecond, TResult))
                    Me._owner = owner
                    Me._input1 = owner._input1.GetEnumerator()
                    Me._input2 = owner._input2.GetEnumerator()
                End Sub

                ' IDisposable
                Private Sub Dispose(disposing As Boolean)
                    If Not Me.disposedValue Then
                        If disposing Then
                            If Me._input1 IsNot Nothing Then
                                Me._input1.Dispose()
                            End If
                            If Me._input2 IsNot Nothing Then
                                Me._input2.Dispose()
                            End If
                        End If
                    End If
                    Me.disposedValue = True
                End Sub

                Public Sub Dispose() Implements IDisposable.Dispose
                    ' Следующий код добавлен Visual Basic для правильной реализации шаблона высвобождаемого объекта.
                    ' Не изменяйте этот код. Поместите код очистки выше в метод Dispose(disposing As Boolean).
                    Me.Dispose(True)
                    GC.SuppressFinalize(Me)
                End Sub
                ' End of IDisposable

                Public ReadOnly Property Current() As TResult Implements IEnumerator(Of TResult).Current
                    Get
                        Return _current
                    End Get
                End Property

                Private ReadOnly Property System_Collections_IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
                    Get
                        Return Me.Current
                    End Get
                End Property

                Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                    ' AndAlso leaves the second source unadvanced once the first is exhausted.
                    ' _current changes only on success, so before the first call it holds the
                    ' default of TResult, and after the end it still holds the last result.
                    Dim result As Boolean = _input1.MoveNext() AndAlso _input2.MoveNext()

                    If result Then
                        _current = _owner._selector(_input1.Current, _input2.Current)
                    End If
                    Return result
                End Function

                Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                    ' Both sources are rewound, but _current keeps its last value until the next
                    ' successful MoveNext.
                    _input1.Reset()
                    _input2.Reset()
                End Sub
            End Class

        End Class

    End Module
End Namespace
