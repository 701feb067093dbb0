' Event data carrying a non-negative byte count, used by receivers to report how many bytes they
' are discarding as bad data.
Namespace Targets

Public NotInheritable Class DataReceivedEventArgs
    Inherits EventArgs

    Public Sub New(count As Integer)
        If count < 0 Then
            Throw New ArgumentOutOfRangeException("count", "Count cannot be negative.")
        End If
        _count = count
    End Sub

    Private ReadOnly _count As Integer
    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

End Class

End Namespace
