Namespace Rx
''' <summary>
''' A value that is either a Left or a Right. Switch invokes exactly one delegate, the one matching
''' the case.
''' </summary>
Public MustInherit Class Either(Of TLeft, TRight)
    Public MustOverride Sub Switch(left As Action(Of TLeft), right As Action(Of TRight))
    Public MustOverride Function Switch(Of T)(left As Func(Of TLeft, T), right As Func(Of TRight, T)) As T

    ''' <summary>
    ''' Only the two nested classes derive, so LeftValue and RightValue are the only cases.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Left(value As TLeft) As Either(Of TLeft, TRight)
        Return New LeftValue(value)
    End Function

    Public Shared Function Right(value As TRight) As Either(Of TLeft, TRight)
        Return New RightValue(value)
    End Function

    Private NotInheritable Class LeftValue
        Inherits Either(Of TLeft, TRight)
        Private ReadOnly _value As TLeft
        Sub New(value As TLeft)
            _value = value
        End Sub

        Public Overrides Sub Switch(left As Action(Of TLeft), right As Action(Of TRight))
            left(_value)
        End Sub

        Public Overrides Function Switch(Of T)(left As Func(Of TLeft, T), right As Func(Of TRight, T)) As T
            Return left(_value)
        End Function
    End Class

    Private NotInheritable Class RightValue
        Inherits Either(Of TLeft, TRight)
        Private ReadOnly _value As TRight
        Sub New(value As TRight)
            _value = value
        End Sub

        Public Overrides Sub Switch(left As Action(Of TLeft), right As Action(Of TRight))
            right(_value)
        End Sub

        Public Overrides Function Switch(Of T)(left As Func(Of TLeft, T), right As Func(Of TRight, T)) As T
            Return right(_value)
        End Function
    End Class
End Class
End Namespace
