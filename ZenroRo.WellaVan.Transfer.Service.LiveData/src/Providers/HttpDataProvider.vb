' Fetches HTTP or HTTPS locations as SourceData, either through an observable over the begin/end
' response pattern or by a blocking call. Both paths build the request the same way: they bypass
' the cache, pass default credentials to any proxy and attach a cookie container kept per location
' for the life of the process. They then read the body and the Last-Modified header in one shared
' response handler.
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Reactive.Linq
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins

Namespace Providers

    ''' <summary>
    ''' Asynchronous HTTP data provider.
    ''' </summary>
    <DataProvider("^https?://")>
    Public NotInheritable Class HttpDataProvider
        Implements IAsyncDataProvider

        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution.LiveData")

        ''' <summary>
        ''' Permanent cookie store for HTTP sources.
        ''' </summary>
        Private Shared storedCookies As New Dictionary(Of String, CookieContainer)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Guards storedCookies and the containers in it, since every request to the same location
        ''' shares one container.
        ''' </summary>
        Private Shared storedLock As New Object()

        ''' <summary>
        ''' Closes the response in every case, including when reading or date parsing throws; a
        ''' missing Last-Modified header gives DateTime.MinValue, and StreamReader decodes the body
        ''' as UTF-8 unless a byte order mark says otherwise.
        ''' </summary>
        Private Shared Function ProcessResponse(response As HttpWebResponse, request As HttpWebRequest) As SourceData
            If response Is Nothing Then Throw New ArgumentNullException("response")

            Try
                ' Store cookies.
                If response.Cookies IsNot Nothing Then
                    SyncLock storedLock
                        ' The container came from CreateRequest, so later requests to the same
                        ' location send these cookies back.
                        request.CookieContainer.Add(response.Cookies)
                    End SyncLock
                End If

                Dim lastModified As DateTime
                Dim headerLastModified = response.Headers(HttpResponseHeader.LastModified)

                If String.IsNullOrEmpty(headerLastModified) Then
                    lastModified = DateTime.MinValue
                Else
                    lastModified = DateTime.Parse(headerLastModified)
                End If

                Using sr = New StreamReader(response.GetResponseStream())
                    Return New SourceData(data:=sr.ReadToEnd(), lastModified:=lastModified)
                End Using
            Finally
                If response IsNot Nothing Then response.Close()
            End Try
        End Function

        ''' <summary>
        ''' Cookie containers are keyed by the full location string ignoring case, so two URLs
        ''' differing only in their query get separate containers.
        ''' </summary>
        Private Shared Function CreateRequest(location As String) As HttpWebRequest
            Dim request = DirectCast(WebRequest.Create(location), HttpWebRequest)
            If request.Proxy IsNot Nothing Then request.Proxy.Credentials = CredentialCache.DefaultCredentials
            SyncLock storedLock
                If Not storedCookies.ContainsKey(location) Then storedCookies.Add(location, New CookieContainer)
                request.CookieContainer = storedCookies(location)
            End SyncLock
            request.CachePolicy = New HttpRequestCachePolicy(HttpRequestCacheLevel.BypassCache)
            Return request
        End Function

        ''' <summary>
        ''' The trailing call invokes the delegate from FromAsyncPattern, which starts
        ''' BeginGetResponse at once, before anyone subscribes.
        ''' </summary>
        Public Function GetDataAsync(location As String) As IObservable(Of SourceData) Implements IAsyncDataProvider.GetDataAsync
            If location Is Nothing Then Throw New ArgumentNullException("location")

            Dim request As HttpWebRequest = CreateRequest(location)
            _trace.TraceEvent(TraceEventType.Information, 0, "Provider: Beginning async HTTP request for {0} at {1:G}.", location, Date.Now)

            ' Asychronous web request. The response is read and closed as the request ends, even
            ' when the subscriber has gone (a stopped task), so no connection is left open.
            ' Exceptions, such as a bad date, reach subscribers as OnError.
            Return Observable.FromAsyncPattern(Of SourceData)(AddressOf request.BeginGetResponse,
                                                              Function(result) ProcessResponse(DirectCast(request.EndGetResponse(result), HttpWebResponse), request))()
        End Function

        Public Function GetData(location As String) As SourceData Implements IDataProvider.GetData
            If location Is Nothing Then Throw New ArgumentNullException("location")

            Dim request As HttpWebRequest = CreateRequest(location)
            _trace.TraceEvent(TraceEventType.Information, 0, "Provider: Beginning HTTP request for {0} at {1:G}.", location, Date.Now)

            ' Synchronous web request.
            Try
                Return ProcessResponse(DirectCast(request.GetResponse(), HttpWebResponse), request)
            Catch ex As WebException
                If ex.Response IsNot Nothing Then ex.Response.Close()
                Throw
            End Try
        End Function

    End Class

End Namespace
