Namespace Logging

    ''' <summary>
    ''' Base for IErrorLogger and ISerialDataLogger, which share the log file's existence check and
    ''' copy members.
    ''' </summary>
    Public Interface ILogger

        ''' <summary> Returns true if the logging file exists</summary>
        ReadOnly Property LogExists() As Boolean

        ''' <summary> The preferred filename for this log.</summary>
        ReadOnly Property PreferredCopyName() As String

        ''' <summary> Copies the log to a file.</summary>
        ''' <param name="eraseSource">Causes the source file to be deleted</param>
        Sub CopyLog(ByVal destination As String, ByVal eraseSource As Boolean)

    End Interface

End Namespace
