Namespace Logging

    ''' <summary>
    ''' Every overload writes to the single log file this ILogger describes, so LogExists and
    ''' CopyLog apply to the errors written here.
    ''' </summary>
    Public Interface IErrorLogger
        Inherits ILogger

        ''' <summary> Writes data to the error logfile</summary>
        Sub WriteError(ByVal message As String)

        ''' <summary> Writes an exception to the error logfile</summary>
        Sub WriteError(ByVal ex As Exception)

        ''' <summary> Writes an exception and message to the error logfile</summary>
        Sub WriteError(ByVal ex As Exception, ByVal message As String)

        ''' <summary> Writes an exception and message to the error logfile. Optionally includes inner exceptions.</summary>
        Sub WriteError(ByVal ex As Exception, ByVal message As String, ByVal includeInner As Boolean)


    End Interface

    ''' <summary> Stores data transmitted on a SerialTransceiver</summary>
    Public Interface ISerialDataLogger
        Inherits ILogger

        Property WriteAscii() As Boolean

        ''' <summary> Writes data to the logfile</summary>
        Sub WriteData(ByVal data() As Byte, ByVal received As Boolean)

    End Interface

End Namespace
