' Stand-in for Essential.Diagnostics.TraceListenerBase (the package is not to be had here): routes
' every trace call that passes the listener's filter to WriteTrace.
Public MustInherit Class TraceListenerBase
    Inherits TraceListener

    Protected Sub New()
    End Sub

    Protected Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Overrides Sub Write(message As String)
        WriteTrace(Nothing, Nothing, TraceEventType.Information, 0, message, Nothing, Nothing)
    End Sub

    Public Overrides Sub WriteLine(message As String)
        Write(message)
    End Sub

    Public Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer)
        TraceEvent(eventCache, source, eventType, id, String.Empty)
    End Sub

    Public Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String)
        If Filter IsNot Nothing AndAlso Not Filter.ShouldTrace(eventCache, source, eventType, id, message, Nothing, Nothing, Nothing) Then Return
        WriteTrace(eventCache, source, eventType, id, message, Nothing, Nothing)
    End Sub

    Public Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, format As String, ParamArray args As Object())
        If Filter IsNot Nothing AndAlso Not Filter.ShouldTrace(eventCache, source, eventType, id, format, args, Nothing, Nothing) Then Return
        Dim message = If(args Is Nothing OrElse args.Length = 0, format, String.Format(Globalization.CultureInfo.InvariantCulture, format, args))
        WriteTrace(eventCache, source, eventType, id, message, Nothing, args)
    End Sub

    ''' <summary>Writes one trace record.</summary>
    Protected MustOverride Sub WriteTrace(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String, relatedActivityId As Guid?, data As Object())
End Class
