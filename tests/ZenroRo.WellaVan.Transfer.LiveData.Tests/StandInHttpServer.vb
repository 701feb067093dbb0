Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Stand-in web feed for the tests: serves fixed texts by path on 127.0.0.1; any
''' other path answers 404, a path mapped to Nothing answers 500.
''' </summary>
Public NotInheritable Class StandInHttpServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Property Prefix As String
    Public ReadOnly Property Pages As New Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Port 0 takes a free port.
    ''' </summary>
    Public Sub New(Optional port As Integer = 0)
        If port = 0 Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        Prefix = String.Format("http://127.0.0.1:{0}/", port)
        _listener.Prefixes.Add(Prefix)
        _listener.Start()
        Dim t = Task.Run(AddressOf Serve)
    End Sub

    Private Sub Serve()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim page As String = Nothing
            If Not Pages.TryGetValue(context.Request.Url.AbsolutePath, page) Then
                context.Response.StatusCode = 404
            ElseIf page Is Nothing Then
                context.Response.StatusCode = 500
            Else
                Dim body = Encoding.UTF8.GetBytes(page)
                context.Response.OutputStream.Write(body, 0, body.Length)
            End If
            context.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
