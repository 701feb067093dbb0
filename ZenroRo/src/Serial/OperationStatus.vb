Namespace Serial
    ''' <summary>
    ''' Status information of a serial operation.
    ''' </summary>
    Public Class OperationStatus
        ''' <summary>
        ''' Both fields are set once in the constructor, which makes an instance immutable.
        ''' </summary>
        Private ReadOnly _percentComplete As Integer
        Private ReadOnly _message As String

        ''' <summary>
        ''' Creates a new Operation Status instance.
        ''' </summary>
        ''' <param name="percentComplete">
        ''' 0 to 100 designating the percentage complete of the operation. Any value outside this range results
        ''' in an <see cref="ArgumentOutOfRangeException" /> to be thrown.
        ''' </param>
        ''' <param name="message">The message representing the current operation status.</param>
        Public Sub New(ByVal percentComplete As Integer, ByVal message As String)
            ' The range is inclusive. For example, 0 and 100 are accepted, while -1 and 101 throw.
            ' Message is stored without any check and may be Nothing.
            If percentComplete < 0 OrElse percentComplete > 100 Then
                Throw New ArgumentOutOfRangeException("percentComplete", My.Resources.OperationStatusInvalidPercentage)
            End If

            _percentComplete = percentComplete
            _message = message
        End Sub

        ''' <summary>
        ''' 0 to 100 designating the percentage complete of the operation.
        ''' </summary>
        Public ReadOnly Property PercentComplete() As Integer
            Get
                Return _percentComplete
            End Get
        End Property

        ''' <summary>
        ''' The message representing the current operation status.
        ''' </summary>
        Public ReadOnly Property Message() As String
            Get
                Return _message
            End Get
        End Property
    End Class
End Namespace
