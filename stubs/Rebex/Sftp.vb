' Stand-in for the Rebex SFTP client (a paid library): the members the Ethernet/SSH transceivers
' call, done with SSH.NET. Connect opens the SSH connection far enough to learn the server's key
' fingerprint; Login authenticates one SSH connection for SFTP and one for TCP tunnels.
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports Renci.SshNet.Sftp

Namespace Rebex.IO
    Public Enum TransferProgressState
        DataBlockProcessed
        FileSeeking
        FileTransferring
        FileTransferred
        TransferCompleted
    End Enum
End Namespace

Namespace Rebex.Net

    Public Enum SftpExceptionStatus
        ConnectFailure
        ConnectionClosed
        ProtocolError
        OperationAborted
    End Enum

    Public Enum SocketSelectMode
        SelectRead
    End Enum

    Public Enum SshChannelState
        Open
        Closed
    End Enum

    Public Class NetworkSessionException
        Inherits Exception

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class SftpException
        Inherits NetworkSessionException

        Private ReadOnly _status As SftpExceptionStatus

        Public Sub New(message As String, status As SftpExceptionStatus, innerException As Exception)
            MyBase.New(message, innerException)
            _status = status
        End Sub

        Public ReadOnly Property Status As SftpExceptionStatus
            Get
                Return _status
            End Get
        End Property
    End Class

    Public Class SftpTransferProgressChangedEventArgs
        Inherits EventArgs

        Public Sub New(bytesTransferred As Long, bytesTotal As Long, state As Rebex.IO.TransferProgressState)
            Me.BytesTransferred = bytesTransferred
            Me.BytesTotal = bytesTotal
            TransferState = state
        End Sub

        Public ReadOnly Property BytesTransferred As Long
        Public ReadOnly Property BytesTotal As Long
        Public ReadOnly Property TransferState As Rebex.IO.TransferProgressState

        Public ReadOnly Property ProgressPercentage As Decimal
            Get
                Return If(BytesTotal > 0, 100D * BytesTransferred / BytesTotal, 100D)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An SSH public key read from an OpenSSH ("type base64 comment") key file.
    ''' </summary>
    Public Class SshPublicKey
        Private _fingerprint As String

        Protected Sub New()
        End Sub

        Public Sub New(fileName As String)
            Dim parts = File.ReadAllText(fileName).Trim().Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
            _fingerprint = Sftp.FormatFingerprint(Convert.FromBase64String(parts(1)))
            If parts.Length > 2 Then Comment = parts(2)
        End Sub

        ''' <summary>The MD5 fingerprint of the key, as colon-separated hex.</summary>
        Public ReadOnly Property Fingerprint As String
            Get
                Return _fingerprint
            End Get
        End Property

        Public Property Comment As String
    End Class

    ''' <summary>
    ''' An SSH private key file in a format SSH.NET reads (PEM or OpenSSH).
    ''' </summary>
    Public Class SshPrivateKey
        Inherits SshPublicKey

        Friend ReadOnly KeyFile As PrivateKeyFile

        Public Sub New(fileName As String, password As String)
            KeyFile = If(password Is Nothing, New PrivateKeyFile(fileName), New PrivateKeyFile(fileName, password))
        End Sub
    End Class

    Public Class SshSession
        Private ReadOnly _owner As Sftp

        Friend Sub New(owner As Sftp)
            _owner = owner
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _owner.IsConnected
            End Get
        End Property

        ''' <summary>
        ''' A channel to host:port opened by the SSH server (direct-tcpip).
        ''' </summary>
        Public Function OpenTcpIpTunnel(host As String, port As Integer) As SshChannel
            Return _owner.OpenTunnel(host, port)
        End Function
    End Class

    ''' <summary>
    ''' A TCP tunnel through the SSH connection, reached through a forwarded local port.
    ''' </summary>
    Public Class SshChannel
        Implements IDisposable

        Private ReadOnly _forward As ForwardedPortLocal
        Private ReadOnly _client As TcpClient
        Private _closed As Boolean

        Friend Sub New(forward As ForwardedPortLocal, client As TcpClient)
            _forward = forward
            _client = client
        End Sub

        Public ReadOnly Property State As SshChannelState
            Get
                Return If(_closed OrElse Not _client.Connected, SshChannelState.Closed, SshChannelState.Open)
            End Get
        End Property

        Public Sub Send(buffer As Byte(), offset As Integer, count As Integer)
            _client.Client.Send(buffer, offset, count, SocketFlags.None)
        End Sub

        Public Function Receive(buffer As Byte(), offset As Integer, count As Integer) As Integer
            If _closed Then Return 0
            Return _client.Client.Receive(buffer, offset, count, SocketFlags.None)
        End Function

        ''' <summary>
        ''' True when data can be read, or when the channel has been closed.
        ''' </summary>
        Public Function Poll(microSeconds As Integer, mode As SocketSelectMode) As Boolean
            If _closed Then Return True
            Return _client.Client.Poll(microSeconds, CType(mode, SelectMode))
        End Function

        Public Function GetAvailable() As Integer
            If _closed Then Return 0
            Return _client.Client.Available
        End Function

        Public Sub Close()
            If _closed Then Return
            _closed = True
            _client.Close()
            If _forward.IsStarted Then _forward.Stop()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class Sftp
        Implements IDisposable

        Private _host As String
        Private _port As Integer
        Private _fingerprint As String
        Private _connected As Boolean
        Private _sftp As SftpClient
        Private _ssh As SshClient
        Private _upload As SftpUploadAsyncResult
        Private _download As SftpDownloadAsyncResult

        Public Event TransferProgressChanged As EventHandler(Of SftpTransferProgressChangedEventArgs)

        Public Sub New()
            Session = New SshSession(Me)
        End Sub

        Public ReadOnly Property Session As SshSession

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _connected
            End Get
        End Property

        ''' <summary>The MD5 fingerprint of the server's host key, as colon-separated hex.</summary>
        Public ReadOnly Property Fingerprint As String
            Get
                Return _fingerprint
            End Get
        End Property

        Friend Shared Function FormatFingerprint(key As Byte()) As String
            Using md5 = System.Security.Cryptography.MD5.Create()
                Return String.Join(":", md5.ComputeHash(key).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>
        ''' Connects and reads the host key; authentication follows with Login.
        ''' </summary>
        Public Sub Connect(host As String, port As Integer)
            Disconnect()
            _host = host
            _port = port
            Using probe As New SshClient(New ConnectionInfo(host, port, "none", New NoneAuthenticationMethod("none")))
                AddHandler probe.HostKeyReceived, Sub(sender, e) _fingerprint = FormatFingerprint(e.HostKey)
                Try
                    probe.Connect()
                Catch ex As SshAuthenticationException
                    ' Expected: the server wants a real login.
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is SshException
                    Throw New SftpException(ex.Message, SftpExceptionStatus.ConnectFailure, ex)
                End Try
            End Using
            _connected = True
        End Sub

        Public Sub Login(userName As String, password As String)
            Login(New PasswordAuthenticationMethod(userName, password))
        End Sub

        Public Sub Login(userName As String, privateKey As SshPrivateKey)
            Login(New PrivateKeyAuthenticationMethod(userName, privateKey.KeyFile))
        End Sub

        Private Sub Login(method As AuthenticationMethod)
            If Not _connected Then Throw New InvalidOperationException("Not connected.")
            Try
                _ssh = New SshClient(New ConnectionInfo(_host, _port, method.Username, method))
                _ssh.Connect()
                _sftp = New SftpClient(New ConnectionInfo(_host, _port, method.Username, method))
                _sftp.Connect()
            Catch ex As SshAuthenticationException
                CloseClients()
                Throw New SftpException(ex.Message, SftpExceptionStatus.ProtocolError, ex)
            End Try
        End Sub

        Friend Function OpenTunnel(host As String, port As Integer) As SshChannel
            Dim forward As New ForwardedPortLocal("127.0.0.1", 0UI, host, CUInt(port))
            _ssh.AddForwardedPort(forward)
            forward.Start()
            Dim client As New TcpClient()
            client.Connect("127.0.0.1", CInt(forward.BoundPort))
            Return New SshChannel(forward, client)
        End Function

        Public Function DirectoryExists(path As String) As Boolean
            Return _sftp.Exists(path) AndAlso _sftp.GetAttributes(path).IsDirectory
        End Function

        Public Sub CreateDirectory(path As String)
            _sftp.CreateDirectory(path)
        End Sub

        Public Function PutFileAsync(localPath As String, remotePath As String, state As Object) As Task
            Dim input = File.OpenRead(localPath)
            Dim total = input.Length
            _upload = DirectCast(_sftp.BeginUploadFile(input, remotePath, True, Nothing, Nothing, Sub(done) OnProgress(CLng(done), total)), SftpUploadAsyncResult)
            Return Task.Factory.FromAsync(_upload, Sub(result)
                                                       Try
                                                           _sftp.EndUploadFile(result)
                                                           CheckAborted(DirectCast(result, SftpUploadAsyncResult).IsUploadCanceled)
                                                       Finally
                                                           input.Dispose()
                                                       End Try
                                                       OnCompleted(total)
                                                   End Sub)
        End Function

        Public Function GetFileAsync(remotePath As String, localPath As String, state As Object) As Task
            Dim folder = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(localPath))
            Directory.CreateDirectory(folder)
            Dim total = CLng(_sftp.GetAttributes(remotePath).Size)
            Dim output = File.Create(localPath)
            _download = DirectCast(_sftp.BeginDownloadFile(remotePath, output, Nothing, Nothing, Sub(done) OnProgress(CLng(done), total)), SftpDownloadAsyncResult)
            Return Task.Factory.FromAsync(_download, Sub(result)
                                                         Try
                                                             _sftp.EndDownloadFile(result)
                                                             CheckAborted(DirectCast(result, SftpDownloadAsyncResult).IsDownloadCanceled)
                                                         Finally
                                                             output.Dispose()
                                                         End Try
                                                         OnCompleted(total)
                                                     End Sub)
        End Function

        Public Sub AbortTransfer()
            If _upload IsNot Nothing Then _upload.IsUploadCanceled = True
            If _download IsNot Nothing Then _download.IsDownloadCanceled = True
        End Sub

        Private Shared Sub CheckAborted(aborted As Boolean)
            If aborted Then Throw New SftpException("The transfer was aborted.", SftpExceptionStatus.OperationAborted, Nothing)
        End Sub

        Private Sub OnProgress(done As Long, total As Long)
            RaiseEvent TransferProgressChanged(Me, New SftpTransferProgressChangedEventArgs(done, total, Rebex.IO.TransferProgressState.DataBlockProcessed))
        End Sub

        Private Sub OnCompleted(total As Long)
            RaiseEvent TransferProgressChanged(Me, New SftpTransferProgressChangedEventArgs(total, total, Rebex.IO.TransferProgressState.TransferCompleted))
        End Sub

        Public Sub Disconnect()
            CloseClients()
            _connected = False
        End Sub

        Private Sub CloseClients()
            For Each client As BaseClient In {_sftp, _ssh}
                If client IsNot Nothing Then client.Dispose()
            Next
            _sftp = Nothing
            _ssh = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
        End Sub
    End Class
End Namespace
