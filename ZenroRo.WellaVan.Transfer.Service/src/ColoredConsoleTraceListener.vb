Imports System.Diagnostics

''' <summary>Writes service diagnostics to the console.</summary>
Public Class ColoredConsoleTraceListener : Inherits Essential.Diagnostics.ColoredConsoleTraceListener
    ''' <summary>The namespace trimming base path.</summary>
    Private Shared ReadOnly _sourceTrimBase As String = GetType(ColoredConsoleTraceListener).FullName.Substring(0, GetType(ColoredConsoleTraceListener).FullName.LastIndexOf("."c))
    ''' <summary>Initialises a new instance of the <see cref="ColoredConsoleTraceListener"/> class.</summary>
    Public Sub New()
        MyBase.New()
        Return
    End Sub
    ''' <summary>Initialises a new instance of the <see cref="ColoredConsoleTraceListener"/> class.</summary>
    Public Sub New(useErrorStream As Boolean)
        MyBase.New(useErrorStream)
        Return
    End Sub
    ''' <summary>
    ''' Trims the namespace of the specified <paramref name="source"/> so that the source name only
    ''' contains the plugin name.
    ''' </summary>
    Private Shared Function TrimSourceName(source As String) As String
        ' Ordinal prefix match against this class's namespace, so
        ' "ZenroRo.WellaVan.Transfer.Service.Execution" is shown as "Execution"; other sources pass
        ' through unchanged.
        If source.StartsWith(_sourceTrimBase, StringComparison.Ordinal) Then
            ' TrimStart drops the dot that separates the namespace prefix from the remaining name.
            source = source.Substring(_sourceTrimBase.Length).TrimStart("."c)
            If String.IsNullOrEmpty(source) Then
                ' A source equal to the namespace itself would otherwise print as empty, so it is
                ' shown as a single dot.
                source = "."
            End If
        End If
        Return source
    End Function
    ''' <summary>Writes trace information, a message, and event information to the output file or stream.</summary>
    Public Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Int32)
        MyBase.TraceEvent(eventCache, TrimSourceName(source), eventType, id)
        Return
    End Sub
    ''' <summary>Writes trace information to the listener specific output.</summary>
    Protected Overrides Sub WriteTrace(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Int32, message As String, relatedActivityId As Guid?, data As Object())
        ' Trimmed here as well as in TraceEvent so every write path shows the short name.
        MyBase.WriteTrace(eventCache, TrimSourceName(source), eventType, id, message, relatedActivityId, data)
        Return
    End Sub
End Class
