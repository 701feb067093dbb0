' Stand-in for Essential.Diagnostics.ColoredConsoleTraceListener (the package is not to be had
' here): writes "source type: id : message" lines to the console, coloured by event type.
Public Class ColoredConsoleTraceListener
    Inherits TraceListenerBase

    Private Shared ReadOnly _consoleLock As New Object
    Private ReadOnly _useErrorStream As Boolean

    Public Sub New()
        Me.New(False)
    End Sub

    Public Sub New(useErrorStream As Boolean)
        _useErrorStream = useErrorStream
    End Sub

    Private Shared Function GetColor(eventType As TraceEventType) As ConsoleColor
        Select Case eventType
            Case TraceEventType.Critical
                Return ConsoleColor.Red
            Case TraceEventType.Error
                Return ConsoleColor.DarkRed
            Case TraceEventType.Warning
                Return ConsoleColor.Yellow
            Case TraceEventType.Information
                Return ConsoleColor.Gray
            Case TraceEventType.Verbose
                Return ConsoleColor.DarkCyan
            Case Else
                Return ConsoleColor.DarkGreen
        End Select
    End Function

    Protected Overrides Sub WriteTrace(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String, relatedActivityId As Guid?, data As Object())
        Dim writer = If(_useErrorStream, Console.Error, Console.Out)
        SyncLock _consoleLock
            Dim previous = Console.ForegroundColor
            Console.ForegroundColor = GetColor(eventType)
            Try
                writer.WriteLine("{0} {1}: {2} : {3}", source, eventType, id, message)
            Finally
                Console.ForegroundColor = previous
            End Try
        End SyncLock
    End Sub
End Class
