Imports Essential.Diagnostics

''' <summary>Writes trace to debug window.</summary>
Public NotInheritable Class DebugTraceListener
   Inherits TraceListenerBase

#Region "Constants"

   ''' <summary>The supported attributes.</summary>
   Private Shared ReadOnly _supportedAttributes() As String = {"template", "Template"}

   ''' <summary>The base to trim from the trace source.</summary>
   Private Shared ReadOnly _sourceTrimBase As String = GetType(DebugTraceListener).FullName.Substring(0, GetType(DebugTraceListener).FullName.LastIndexOf("."c))

#End Region  'Constants

#Region "Constructors"

   ''' <summary>Initializes a new instance of the <see cref="DebugTraceListener"/> class.</summary>
   Public Sub New()
   End Sub

   ''' <summary>Initializes a new instance of the <see cref="DebugTraceListener"/> class.</summary>
   ''' <param name="name">The name.</param>
   Public Sub New(ByVal name As String)
      MyBase.New(name)
   End Sub

#End Region  'Constructors

#Region "Overrides"

   ''' <summary>Gets the attributes supported by the listener.</summary>
   ''' <returns>An array of supported attributes.</returns>
   Protected Overrides Function GetSupportedAttributes() As String()
      ' Both casings are listed so either is accepted in configuration; the Attributes dictionary
      ' is case-insensitive, so the getter finds either.
      Return _supportedAttributes
   End Function

#End Region  'Overrides

#Region "Properties"

   Public Property Template() As String
      Get
         If Attributes.ContainsKey("template") Then
            Return Attributes("template")
         Else
            ' Used when no template attribute is configured.
            Return "{Source} {EventType}: {Id} : {Message}"
         End If
      End Get
      Set(ByVal value As String)
         Attributes("template") = value
      End Set
   End Property

#End Region  'Properties

   ''' <summary>Trims the source name.</summary>
   ''' <param name="source">The source.</param>
   ''' <returns>The trimmed string.</returns>
   Private Shared Function TrimSourceName(ByVal source As String) As String
      ' _sourceTrimBase is this class's namespace. For example,
      ' "ZenroRo.WellaVan.Transfer.Client.MainWindow" becomes "MainWindow", and a source equal to
      ' the namespace becomes ".".
      If source.StartsWith(_sourceTrimBase, StringComparison.Ordinal) Then
         source = source.Substring(_sourceTrimBase.Length).TrimStart("."c)
         If String.IsNullOrEmpty(source) Then
            source = "."
         End If
      End If
      Return source
   End Function

   Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, _
                          ByVal source As String, _
                          ByVal eventType As TraceEventType, _
                          ByVal id As Integer)
      ' Only this overload trims the source name; the other TraceEvent overloads are not
      ' overridden here.
      MyBase.TraceEvent(eventCache, TrimSourceName(source), eventType, id)
   End Sub

   Protected Overrides Sub WriteTrace(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String, relatedActivityId As System.Nullable(Of System.Guid), data() As Object)
      'nop
   End Sub
End Class
