''' <summary>
''' Holds one of two kinds of value, a progress value or a final result, and is created only through
''' InProgress or Result; the private constructor leaves the two nested classes as the only
''' subclasses. Switch dispatches on the kind held: an InProgress value runs only the progress
''' handler and a Result value runs only the result handler, and the function overload returns
''' whatever the chosen handler returns.
''' </summary>
Public MustInherit Class Either(Of TProgress, TResult)
    Public MustOverride Sub Switch(progress As Action(Of TProgress), result As Action(Of TResult))
    Public MustOverride Function Switch(Of T)(progress As Func(Of TProgress, T), result As Func(Of TResult, T)) As T

    Private Sub New()
    End Sub

    Public Shared Function InProgress(value As TProgress) As Either(Of TProgress, TResult)
        Return New InProgressValue(value)
    End Function

    Public Shared Function Result(value As TResult) As Either(Of TProgress, TResult)
        Return New ResultValue(value)
    End Function

    Private NotInheritable Class InProgressValue
        Inherits Either(Of TProgress, TResult)
        Private ReadOnly _value As TProgress
        Sub New(value As TProgress)
            _value = value
        End Sub

        Public Overrides Sub Switch(progress As Action(Of TProgress), result As Action(Of TResult))
            progress(_value)
        End Sub

        Public Overrides Function [Switch](Of T)(progress As Func(Of TProgress, T), result As Func(Of TResult, T)) As T
            Return progress(_value)
        End Function
    End Class

    Private NotInheritable Class ResultValue
        Inherits Either(Of TProgress, TResult)
        Private ReadOnly _value As TResult
        Sub New(value As TResult)
            _value = value
        End Sub

        Public Overrides Sub Switch(progress As Action(Of TProgress), result As Action(Of TResult))
            result(_value)
        End Sub

        Public Overrides Function [Switch](Of T)(progress As Func(Of TProgress, T), result As Func(Of TResult, T)) As T
            Return result(_value)
        End Function
    End Class
End Class
