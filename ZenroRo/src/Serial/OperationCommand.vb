' Pairs a non-empty command byte array with the status to report when the command starts and a
' predicate that decides whether a timeout raised for it is suppressed. Every shorter constructor
' chains down to the four-argument one, which validates the arguments and stores them without
' copying.
Namespace Serial
    ''' <summary>
    ''' Command data transmitted to the serial port, with associated descriptions.
    ''' </summary>
    Public Class OperationCommand
        Private ReadOnly _command As Byte()
        Private ReadOnly _status As OperationStatus
        Private ReadOnly _timeoutFilter As Func(Of TimeoutException, Boolean)

        Public Sub New(ByVal command As Byte(), ByVal percentComplete As Integer, ByVal message As String)
            ' A percentComplete outside 0 to 100 makes OperationStatus throw before the full
            ' constructor runs.
            Me.New(command, New OperationStatus(percentComplete, message))
        End Sub

        Public Sub New(ByVal command As Byte(), ByVal status As OperationStatus)
            ' The default filter returns False for every exception, so no timeout is suppressed
            ' unless the caller supplies a filter.
            Me.New(command, status, Function(ex) False)
        End Sub

        Public Sub New(ByVal command As Byte(), ByVal percentComplete As Integer, ByVal message As String, ByVal timeoutFilter As Func(Of TimeoutException, Boolean))
            Me.New(command, New OperationStatus(percentComplete, message), timeoutFilter)
        End Sub

        Public Sub New(ByVal command As Byte(), ByVal status As OperationStatus, ByVal timeoutFilter As Func(Of TimeoutException, Boolean))
            If command Is Nothing Then
                Throw New ArgumentNullException("command")
            End If

            ' This check runs after the null check, because reading Length on Nothing would throw
            ' a NullReferenceException instead of an ArgumentException.
            If command.Length = 0 Then
                Throw New ArgumentException("Command must have at least 1 byte.", "command")
            End If

            If timeoutFilter Is Nothing Then
                Throw New ArgumentNullException("timeoutFilter")
            End If

            _command = command
            _status = status
            _timeoutFilter = timeoutFilter
        End Sub

        ''' <summary>
        ''' The serial command to execute.
        ''' </summary>
        Public ReadOnly Property Command() As Byte()
            Get
                ' The caller's array is returned as is, so changes made to it through this
                ' property, or through the array passed in, are seen by later readers.
                Return _command
            End Get
        End Property

        ''' <summary>
        ''' The status to report at the start of this operation
        ''' </summary>
        Public ReadOnly Property Status() As OperationStatus
            Get
                Return _status
            End Get
        End Property

        ''' <summary>
        ''' Filter to determine whether this particular exception should be suppressed.
        ''' </summary>
        Public ReadOnly Property TimeoutFilter() As Func(Of TimeoutException, Boolean)
            Get
                Return _timeoutFilter
            End Get
        End Property
    End Class
End Namespace
