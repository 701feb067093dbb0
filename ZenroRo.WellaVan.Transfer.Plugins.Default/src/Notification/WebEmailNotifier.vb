' Delivers notifications as a URL-encoded form POST to the NotificationUrl setting. Send splits an
' XML notification into one field per child element. SendMessage then adds the recipient fields
' eml, phn and cst from the configured properties and posts everything. SendTestMessage posts only
' evt=test. Failures are traced and returned as the exception rather than thrown, and Send ignores
' that result. ToAddress, PhoneNumber and JobName round-trip through XML configuration.
Imports System.Net
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.IO

Namespace Notification

<Notifier(WebEmailNotifier.NotificationTypeName)>
<XmlConfigurable>
Public NotInheritable Class WebEmailNotifier
    Implements INotifier, IXmlConfigurable

    Public Const NotificationTypeName As String = "WebEmail"

    Property ToAddress As String
    Property PhoneNumber As String
    Property JobName As String

    Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service.Notification")

    ''' <summary>
    ''' Returns Nothing on success, otherwise the caught exception, including the missing-recipient
    ''' error below. The passed dictionary is modified in place.
    ''' </summary>
    Private Function SendMessage(parts As IDictionary(Of String, String)) As Exception
        Try
            ' At least one recipient is required, and a whitespace-only value counts as missing.
            If String.IsNullOrWhiteSpace(ToAddress) AndAlso String.IsNullOrWhiteSpace(PhoneNumber) Then
                Throw New InvalidOperationException("You must provide either an email address or phone number for notifications.")
            End If

            If Not String.IsNullOrWhiteSpace(ToAddress) Then
                parts.Add("eml", ToAddress)
            End If
            If Not String.IsNullOrWhiteSpace(PhoneNumber) Then
                parts.Add("phn", PhoneNumber)
            End If
            ' JobName only has to be non-empty, so whitespace still gets sent. If the incoming
            ' fields already contain eml, phn or cst, Add throws, and that exception is caught and
            ' returned like any other.
            If Not String.IsNullOrEmpty(JobName) Then
                parts.Add("cst", JobName)
            End If

            Dim request = DirectCast(WebRequest.Create(My.Settings.NotificationUrl), HttpWebRequest)
            request.UserAgent = "WellaVan Transfer Service"
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' Only the values are escaped, not the keys. For example, "evt" with "lost
            ' communication" becomes "evt=lost%20communication", and the pairs are joined with
            ' "&".
            Dim data = System.Text.Encoding.UTF8.GetBytes(String.Join("&", From kv In parts Select String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}={1}", kv.Key, Uri.EscapeDataString(kv.Value))))
            request.ContentLength = data.Length
            Using stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
            ' The response body is read and discarded. GetResponse throws a WebException for an
            ' error status, so a rejected post ends up in the Catch and is returned.
            Using response = request.GetResponse()
                Using read = New StreamReader(response.GetResponseStream())
                    read.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Error, 0, "Could not send web email notification because: {0}", ex.Message)
            Return ex
        End Try
        Return Nothing
    End Function

    Public Sub Send(notification As String) Implements INotifier.Send
        Dim parts = New Dictionary(Of String, String)
        Try
            ' Child local names become keys, and a repeated element name makes Add throw. If
            ' parsing fails partway, the fields gathered so far are still sent by the call below.
            Dim data = XElement.Parse(notification)
            For Each child In data.Elements()
                parts.Add(child.Name.LocalName, child.Value)
            Next
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Error, 0, "Failed to parse web email notification fields: {0}", notification)
        End Try
        SendMessage(parts)
    End Sub

    Public Function SendTestMessage() As Exception Implements INotifier.SendTestMessage
        Dim parts = New Dictionary(Of String, String) From {{"evt", "test"}}
        Return SendMessage(parts)
    End Function

    ReadOnly Property ElementName As String Implements IXmlConfigurable.ElementName
        Get
            Return NotificationTypeName
        End Get
    End Property

    Public Sub Deserialize(data As Xml.Linq.XElement, session As Xml.Linq.XElement) Implements IXmlConfigurable.Deserialize
        ' The XML axis Value gives the first matching element's text, or Nothing when the element
        ' is absent.
        Me.ToAddress = data.<ToAddress>.Value
        Me.PhoneNumber = data.<PhoneNumber>.Value
        Me.JobName = data.<JobName>.Value
    End Sub

    Public Function Serialize(session As Xml.Linq.XElement) As Xml.Linq.XElement Implements IXmlConfigurable.Serialize
        Dim root = New XElement(Me.ElementName)
        root.Add(New XElement("ToAddress", Me.ToAddress))
        root.Add(New XElement("PhoneNumber", Me.PhoneNumber))
        root.Add(New XElement("JobName", Me.JobName))
        Return root
    End Function

End Class

End Namespace
