Imports System.ComponentModel
Imports System.Threading
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.Serial
Imports Rebex.Net
Imports System.IO
Imports System.Text
Imports System.Reactive.Linq
Imports System.Reactive.Disposables


''' <summary>
''' Two lifetimes meet here. Shared fields hold the SSH keys that LoadKeys reads once per process,
''' and instance fields hold one connection at a time. That connection is an Sftp session plus a TCP
''' tunnel, and a polling thread feeds incoming bytes back into this object.
''' </summary>
Public MustInherit Class EthernetSshTransceiver
    Implements IDisposable

    ''' <summary>
    ''' One trace source serves every instance, shared methods included, so LoadKeys can log key
    ''' errors before any instance exists.
    ''' </summary>
    Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")
    ''' <summary>
    ''' Only the public constructor sets _target, _network and _autosearch. With the protected
    ''' constructor they stay Nothing, so VerifyConnection accepts any display and Connect never
    ''' searches other ports.
    ''' </summary>
    Private ReadOnly _target As SshNetTargetInfo
    Private ReadOnly _network As SshNetwork
    Private ReadOnly _autosearch As Boolean
    ''' <summary>
    ''' Kept as an Integer so Interlocked.Exchange in Dispose can flip it from 0 to 1 exactly once.
    ''' Any nonzero value means disposed to CheckDisposed, ReceiveData and Disconnect.
    ''' </summary>
    Private disposedValue As Integer
    Private Shared _displayFingerPrint As String
    Private Shared _standardPrivateKey As SshPrivateKey
    Private Shared _customPrivateKey As SshPrivateKey
    ''' <summary>
    ''' The initializer calls LoadKeys while the type's shared fields are initialized, so the three
    ''' key fields are filled before the first instance is built. The stored value itself is not
    ''' read here.
    ''' </summary>
    Private Shared ReadOnly _keysLoaded As Boolean = LoadKeys()
    'ssh
    Private ReadOnly _handleReceive As Boolean
    ''' <summary>
    ''' _port and _ipAddress are the first address Connect tries. A port found by the automatic
    ''' search is written to the target through SetPortNoChange, not into this field.
    ''' </summary>
    Private _port As Integer
    Private _ipAddress As String
    ''' <summary>
    ''' Guards every read and write of _operationId, which both the worker thread and CancelAsync
    ''' callers touch.
    ''' </summary>
    Private ReadOnly _operationLock As New Object
    ''' <summary>
    ''' Nothing means no operation is running, which also counts as cancelled.
    ''' CheckOperationInProgress sets it to a new object when an operation starts, and CancelAsync
    ''' clears it.
    ''' </summary>
    Private _operationId As Object
    ''' <summary>
    ''' Set by Connect(asyncOp) and by the worker. While it is Nothing, SendCurrentStatus raises no
    ''' status events.
    ''' </summary>
    Private _asyncOp As AsyncOperation
    Private _operation As IEthernetSshOperation
    Private _client As Sftp
    ''' <summary>
    ''' The tunnel that carries command and response bytes. WriteData sends on it, and ReceiveData
    ''' reads from it when the polling thread reports data.
    ''' </summary>
    Private _sshChannel As SshChannel
    Private ReadOnly _sshPollingThreadHandler As ThreadStart = AddressOf ThreadHandler
    ''' <summary>
    ''' Each successful connect starts a new background thread that watches the channel current at
    ''' that moment.
    ''' </summary>
    Private _sshPollingThread As Thread
    ''' <summary>
    ''' Raised on the polling thread with only a byte count. The handler must read those bytes from
    ''' _sshChannel itself, as ReceiveData does.
    ''' </summary>
    Public Event DataReceived As EventHandler(Of SshNetDataReceivedEventArgs)
    ''' <summary>
    ''' Turns incoming bytes into complete responses for both ReceiveData and SendCommand. When it
    ''' is Nothing, received bytes are read and dropped, and SendCommand stops waiting for answers.
    ''' </summary>
    Protected Property Receiver As IEthernetSshReceiver
    ' Synchronization
    Public Event TestStatusReceived As EventHandler(Of TestStatusEventArgs)
    Public Event OperationInProgressChanged As EventHandler
    ''' <summary>
    ''' Set by the polling thread once Receiver has a complete response, and waited on by
    ''' SendCommand. Because it is auto-reset, each response releases at most one wait.
    ''' </summary>
    Private ReadOnly ReceiveResponse As New AutoResetEvent(False)
    ''' <summary>
    ''' A gate the polling thread waits on after signalling a response. SendCommand closes it before
    ''' writing and opens it once it has taken Receiver's data, so the response cannot be
    ''' overwritten first. It starts open, so unsolicited responses pass straight through.
    ''' </summary>
    Private ReadOnly ProcessResponse As New ManualResetEvent(True)
    ''' <summary>
    ''' SendCommand sets this when CheckResponse accepts a response. ReceiveData clears it before
    ''' handing the response over, and after being released it passes the response to
    ''' ProcessIncoming only if the flag is still False.
    ''' </summary>
    Private responseSolicited As Boolean
    ' 1 while the receive thread waits in SignalAndWait.
    Private _receiverParked As Integer
    ''' <summary>
    ''' Milliseconds SendCommand waits for a response on each try. With the defaults, 5 tries of 500
    ''' ms each, plus 50 ms pauses, give roughly 2.75 s before a TimeoutException.
    ''' </summary>
    Private _timeOut As Integer = 500
    Private _maxTries As Integer = 5

    ''' <summary>
    ''' When handleReceive is True, ReceiveData is subscribed to DataReceived, so bytes announced by
    ''' the polling thread are consumed and parsed by this instance.
    ''' </summary>
    Protected Sub New(ByVal ipAddress As String, port As Integer, handleReceive As Boolean)
        If ipAddress Is Nothing Then Throw New ArgumentNullException("ipAddress")
        _port = port
        _ipAddress = ipAddress
        _handleReceive = handleReceive
        If handleReceive Then AddHandler DataReceived, AddressOf ReceiveData
    End Sub

    ''' <summary>
    ''' Behind a router, the connection goes to the network's IP, while the tunnel target and
    ''' VerifyConnection still rely on the target's data.
    ''' </summary>
    Public Sub New(sNetwork As SshNetwork, sTarget As SshNetTargetInfo, handleReceive As Boolean, autoSearch As Boolean)
        Me.New(sTarget.IpAddr, sTarget.Port, handleReceive)
        If sNetwork.IsRouter Then _ipAddress = sNetwork.IpAddr
        _network = sNetwork
        _target = sTarget
        _autosearch = autoSearch
    End Sub

    ''' <summary>
    ''' Interlocked.Exchange lets only the first call run the cleanup. CancelAsync is called here,
    ''' but its Disconnect does nothing once disposedValue is 1, so the channel and client are
    ''' closed explicitly below.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Interlocked.Exchange(disposedValue, 1) <> 1 Then
            If disposing Then
                If IsOperationInProgress Then CancelAsync()

                If _client IsNot Nothing Then
                    If _sshChannel IsNot Nothing Then
                        _sshChannel.Close()
                        _sshChannel.Dispose()
                    End If
                    _client.Disconnect()
                    _client.Dispose()
                End If

                If _handleReceive Then RemoveHandler DataReceived, AddressOf ReceiveData

                ' ProcessResponse is set before it is closed so a polling thread parked in
                ' SignalAndWait is released and sees disposedValue. Later waits on the closed
                ' handles throw ObjectDisposedException, which ReceiveData catches.
                If ProcessResponse IsNot Nothing Then
                    ProcessResponse.Set()
                    ProcessResponse.Close()
                End If
                If ReceiveResponse IsNot Nothing Then ReceiveResponse.Close()

            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "Strictly Ssh"
    Protected Property IpAddress As String
        Get
            Return _ipAddress
        End Get
        Set(value As String)
            _ipAddress = value
        End Set
    End Property

    Protected Property Port As Integer
        Get
            Return _port
        End Get

        Set(value As Integer)
            _port = value
        End Set
    End Property


    ''' <summary>
    ''' Receive a file from the display
    ''' </summary>
    ''' <param name="localFileName">Will create directory if does not exist</param>
    ''' <param name="remoteFileName"></param>
    ''' <returns></returns>
    Protected Function ReceiveFileFromDisplay(localFileName As String, remoteFileName As String) _
        As IProgressObservable(Of SftpTransferProgressChangedEventArgs, String)
        ' Each subscription starts its own download and forwards the client's
        ' TransferProgressChanged events as progress. The connection check runs when this method
        ' is called, not when someone subscribes.
        CheckDisposed()
        If _client IsNot Nothing AndAlso _client.IsConnected Then
            Return ProgressObservable.Create(Of SftpTransferProgressChangedEventArgs, String)(
                Function(obs)
                    ' Becomes True once the handler is detached, so disposing the subscription
                    ' after the transfer finished does not call AbortTransfer.
                    Dim dead = False
                    Dim progressHandler As EventHandler(Of SftpTransferProgressChangedEventArgs) =
                        Sub(sender, e) obs.OnProgress(e)
                    Dim detach As Action = Sub()
                                               dead = True
                                               RemoveHandler _client.TransferProgressChanged,
                                                              progressHandler
                                           End Sub

                    AddHandler _client.TransferProgressChanged, progressHandler
                    _client.GetFileAsync(remoteFileName, localFileName, Nothing).ContinueWith(
                        Sub(t As System.Threading.Tasks.Task)
                            detach()
                            If t.IsFaulted Then
                                ' An SftpException inside the task's AggregateException is
                                ' reported on its own. Any other failure is reported as the whole
                                ' aggregate.
                                For Each exc In t.Exception.InnerExceptions
                                    If TypeOf exc Is SftpException Then
                                        obs.OnError(exc) 'connection lost
                                        Exit Sub
                                    End If
                                Next
                                obs.OnError(t.Exception)
                            Else
                                ' Emits the remote file name as the single result before
                                ' completing.
                                obs.OnResult(remoteFileName)
                                obs.OnCompleted()
                            End If
                        End Sub)

                    ' Disposing the subscription before the transfer ends aborts the client's
                    ' current transfer and stops forwarding progress.
                    Return Disposable.Create(Sub()
                                                 If dead = False Then
                                                     _client.AbortTransfer()
                                                     detach()
                                                 End If
                                             End Sub)
                End Function)
        End If
        ' When the client is missing or not connected, the error reaches the subscriber rather
        ' than being thrown to the caller.
        Return ProgressObservable.Throw(Of SftpTransferProgressChangedEventArgs, String)(
            New InvalidOperationException("Client not connected"))
    End Function

    ''' <summary>
    ''' Send a file to the display
    ''' </summary>
    ''' <param name="localFileName"></param>
    ''' <param name="remoteFileName">Will create directory if does not exist</param>
    ''' <returns></returns>
    Protected Function SendFileToDisplay(localFileName As String, remoteFileName As String) _
        As IObservable(Of SftpTransferProgressChangedEventArgs)
        ' Works like ReceiveFileFromDisplay in the opposite direction, except that the observable
        ' carries only progress and completion with no result value. The remote folder is prepared
        ' synchronously during subscription.
        CheckDisposed()
        If _client IsNot Nothing AndAlso _client.IsConnected Then
            Return Observable.Create(Of SftpTransferProgressChangedEventArgs)(
                Function(obs)
                    Dim dead = False
                    Dim progressHandler As EventHandler(Of SftpTransferProgressChangedEventArgs) =
                        Sub(sender, e) obs.OnNext(e)
                    Dim detach As Action = Sub()
                                               dead = True
                                               RemoveHandler _client.TransferProgressChanged,
                                                              progressHandler
                                           End Sub

                    AddHandler _client.TransferProgressChanged, progressHandler
                    ' A bare name such as "a.txt" yields an empty directory, so no directory check
                    ' or creation happens.
                    Dim filedirectory = Path.GetDirectoryName(remoteFileName)
                    If Not String.IsNullOrEmpty(filedirectory) _
                        AndAlso Not _client.DirectoryExists(filedirectory) Then _client.CreateDirectory(filedirectory)

                    ' The task continuation runs detach before signalling, so progress events stop
                    ' before OnCompleted or OnError.
                    _client.PutFileAsync(localFileName, remoteFileName, Nothing).ContinueWith(
                        Sub(t As System.Threading.Tasks.Task)
                            detach()
                            If t.IsFaulted Then
                                For Each exc In t.Exception.InnerExceptions
                                    If TypeOf exc Is SftpException Then
                                        obs.OnError(exc) 'connection lost
                                        Exit Sub
                                    End If
                                Next
                                obs.OnError(t.Exception)
                            Else
                                obs.OnCompleted()
                            End If
                        End Sub)

                    Return Disposable.Create(Sub()
                                                 If dead = False Then
                                                     _client.AbortTransfer()
                                                     detach()
                                                 End If
                                             End Sub)
                End Function)
        End If
        Return Observable.Throw(Of SftpTransferProgressChangedEventArgs)(
            New InvalidOperationException("Client not connected"))
    End Function


    Private Sub TransferProgressChanged(ByVal sender As Object, ByVal e As SftpTransferProgressChangedEventArgs)
        _trace.TraceEvent(TraceEventType.Information, 0, "Transfer progress {0}", e.ProgressPercentage)
        Select Case e.TransferState
            Case Rebex.IO.TransferProgressState.DataBlockProcessed
                _trace.TraceEvent(TraceEventType.Information, 0, "Transfer state Datablockprocessed {0}", _
                                  e.ProgressPercentage)
            Case Rebex.IO.TransferProgressState.FileSeeking
                _trace.TraceEvent(TraceEventType.Information, 0, "Transfer state Datablockprocessed {0}", _
                                  e.ProgressPercentage)
            Case Rebex.IO.TransferProgressState.FileTransferring
                _trace.TraceEvent(TraceEventType.Information, 0, "Transfer state FileTransferring {0}", _
                                  e.ProgressPercentage)
            Case Rebex.IO.TransferProgressState.FileTransferred
                _trace.TraceEvent(TraceEventType.Information, 0, "Transfer state FileTransferred {0}", _
                                  e.ProgressPercentage)
            Case Rebex.IO.TransferProgressState.TransferCompleted
                _trace.TraceEvent(TraceEventType.Information, 0, "Transfer state TransferCompleted {0}", _
                                  e.ProgressPercentage)
        End Select

    End Sub

    ''' <summary>
    ''' Reads keys from the Keys folder under the process's current directory. The first .pub file
    ''' that parses supplies the fingerprint that OpenConnection expects from the display. For .pri
    ''' files, the first that loads with a Standard- or Custom- name prefix fills each slot. For
    ''' example, "Standard-operator.pri" becomes the standard key with the comment "operator", which
    ''' LoginConnection uses as the user name.
    ''' </summary>
    Public Shared Function LoadKeys() As Boolean
        Dim currentDirectory = Environment.CurrentDirectory
        ' A missing Keys folder loads no key, as an empty one does.
        Dim hasKeys = Directory.Exists(Path.Combine(currentDirectory, "Keys"))
        Dim authorizedKeysFiles = If(hasKeys, Directory.GetFiles(currentDirectory, "Keys\*.pub"), New String() {})
        Dim id As String
        _displayFingerPrint = "defaultstring goes here"
        ' A .pub file that fails to parse is logged and skipped, and the loop stops at the first
        ' one that succeeds.
        For Each authorizedKeysFile In authorizedKeysFiles
            Try
                _displayFingerPrint = New SshPublicKey(authorizedKeysFile).Fingerprint.ToString()
            Catch ex As Exception
                _trace.TraceEvent(TraceEventType.Warning, 0, "Error loading Display key {0}.", ex.Message)
                Continue For
            End Try
            Exit For
        Next

        ' The Is Nothing checks keep the first key loaded for each prefix, so a second call to
        ' LoadKeys does not replace keys already held. It does reset the fingerprint and read it
        ' again.
        For Each PrivateKeyFile In If(hasKeys, Directory.GetFiles(currentDirectory, "Keys\*.pri"), New String() {})
            id = Path.GetFileNameWithoutExtension(PrivateKeyFile)
            Try
                ' IndexOf equal to 0 tests that the file name starts with the prefix.
                If id.IndexOf("Standard-") = 0 And _standardPrivateKey Is Nothing Then
                    _standardPrivateKey = New SshPrivateKey(PrivateKeyFile, Nothing)
                    _standardPrivateKey.Comment = id.Replace("Standard-", String.Empty)
                End If
                If id.IndexOf("Custom-") = 0 And _customPrivateKey Is Nothing Then
                    _customPrivateKey = New SshPrivateKey(PrivateKeyFile, Nothing)
                    _customPrivateKey.Comment = id.Replace("Custom-", String.Empty)
                End If
            Catch ex As Exception
                ' A failing .pri file is only logged, and the loop goes on with the remaining
                ' files.
                _trace.TraceEvent(TraceEventType.Warning, 0, "Error loading Client key {0}.", ex.Message)
            End Try
        Next
        Return True

    End Function

    Private Sub OnTestStatusReceived(ByVal message As String)
        RaiseEvent TestStatusReceived(Me, New TestStatusEventArgs(message))
    End Sub

    ''' <summary>
    ''' The status is posted to the operation's synchronization context. The calling thread then
    ''' sleeps pausetime milliseconds, but only when TestStatusReceived has subscribers. For
    ''' example, a failed rotary check holds the connecting thread 5000 ms only if someone is
    ''' listening.
    ''' </summary>
    Public Sub SendCurrentStatus(ByVal message As String, pausetime As Integer)
        If _asyncOp IsNot Nothing Then _asyncOp.Post(Sub(state) OnTestStatusReceived(message), message)
        If TestStatusReceivedEvent IsNot Nothing And pausetime > 0 Then Thread.Sleep(pausetime)
    End Sub

    ''' <summary>
    ''' Expects _client to be created already. It connects, logs in, opens the tunnel and starts a
    ''' polling thread for it. Any exception is traced and turned into a False result.
    ''' </summary>
    Protected Function TryConnect(client As Sftp, ipAddress As String, sshPort As Integer) As Boolean
        Dim connected = False
        Try
            _client.Connect(_ipAddress, sshPort)
            _client.Login("test", "test")

            'setup sshchannel 
            _sshChannel = _client.Session.OpenTcpIpTunnel(ipAddress, Port)

            'start the ssh poll thread
            _sshPollingThread = New Thread(AddressOf ThreadHandler)
            _sshPollingThread.IsBackground = True
            _sshPollingThread.Start()

            connected = True
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Critical, 0, "Error trying to connect to displays:{0}{1}", _
                              Environment.NewLine, ex)
        End Try

        Return connected
    End Function

    ''' <summary>
    ''' Result codes: -2 means no key was given, -1 means the server rejected the login with a
    ''' NetworkSessionException, and 1 means success. Other exceptions propagate to the caller. An
    ''' empty userid falls back to the key's comment, taken from the key file name.
    ''' </summary>
    Protected Function LoginConnection(userid As String, privateKey As SshPrivateKey) As Integer
        If privateKey Is Nothing Then Return (-2)
        If userid = "" Then userid = privateKey.Comment
        Try
            _client.Login(userid, privateKey)
        Catch ex As NetworkSessionException
            Return -1
        End Try
        Return 1
    End Function


    ''' <summary>
    ''' Reuses the existing Sftp object. It closes the old tunnel and disconnects, but does not
    ''' dispose, before connecting again. It then checks the server fingerprint and tries logins in
    ''' order: custom key, standard key, then the fixed test login. Finally it opens the tunnel and
    ''' starts a polling thread. It returns False on SFTP and other errors, but a fingerprint
    ''' mismatch propagates and ends Connect, including any port search.
    ''' </summary>
    Protected Function OpenConnection(ipaddress As String, ipport As Integer) As Boolean
        If _client IsNot Nothing Then
            If _sshChannel IsNot Nothing Then
                _sshChannel.Close()
                _sshChannel.Dispose()
            End If
            _client.Disconnect()
        End If
        _trace.TraceEvent(TraceEventType.Information, 0, "Opening Ssh Connection at IP {0}, port {1}.", ipaddress, _
                          ipport)
        Try
            SendCurrentStatus(String.Format("Opening Ssh Connection at IP {0}, port {1}.", ipaddress, ipport), 0)
            _client.Connect(ipaddress, ipport)
            ' The server fingerprint is compared as a string with the one LoadKeys stored.
            If Not _client.Fingerprint.Equals(_displayFingerPrint) Then
                SendCurrentStatus(String.Format("Failed Fingerprint Verification ex={0} fd={1}.", _displayFingerPrint, _
                                                _client.Fingerprint), 3000)
                Throw New ReceiveFailedException("Failed Display Fingerprint Verification.")
            End If
            Dim success As Integer
            success = LoginConnection("", _customPrivateKey)
            If success = -1 Then
                SendCurrentStatus(String.Format("Custom Login Failed at Display."), 2000)
            End If
            ' Both -1 (rejected) and -2 (no custom key) fall through to the standard key.
            If success < 0 Then
                ' A rejected login can leave the session closed, so the client reconnects before
                ' the next attempt.
                If Not _client.Session.IsConnected Then
                    _client.Disconnect()
                    _client.Connect(ipaddress, ipport)
                End If
                success = LoginConnection("", _standardPrivateKey)
                If success = -2 Then
                    SendCurrentStatus(String.Format("Missing Standard user private key trying test login."), 2000)
                    _trace.TraceEvent(TraceEventType.Warning, 0, "Missing Standard user private key trying test login.")
                End If
                If success < 0 Then
                    If Not _client.Session.IsConnected Then
                        _client.Disconnect()
                        _client.Connect(ipaddress, ipport)
                    End If
                    ' If this last login also fails, its exception is caught below and the method
                    ' returns False.
                    _client.Login("test", "test")
                    SendCurrentStatus(String.Format("Standard user private key failed using test login."), 4000)
                    _trace.TraceEvent(TraceEventType.Warning, 0,
                                      "Standard user private key failed using test login.")
                End If
            End If
            'setup sshchannel 
            _sshChannel = _client.Session.OpenTcpIpTunnel(ipaddress, Port)

            'start the ssh poll thread
            _sshPollingThread = New Thread(AddressOf ThreadHandler)
            ' Background so the polling thread does not keep the process alive.
            _sshPollingThread.IsBackground = True
            _sshPollingThread.Start()
        Catch ex As ReceiveFailedException
            ' Rethrown so the caller sees the fingerprint failure instead of a False result.
            Throw

        Catch ex As SftpException
            ' Only ConnectionClosed is logged as an abort. Every other SftpException status is
            ' logged as a timeout.
            If ex.Status = SftpExceptionStatus.ConnectionClosed Then
                _trace.TraceEvent(TraceEventType.Information, 0, "Ssh Connection Aborted at IP {0}, port {1}.", _
                                  ipaddress, ipport)
            Else
                _trace.TraceEvent(TraceEventType.Information, 0, "Ssh Connection Timed Out at IP {0}, port {1}.", _
                                  ipaddress, ipport)
            End If
            Return False
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Information, 0, "Failed Ssh Unknown error at IP {0}, port {1}.", _
                              ipaddress, ipport)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Verify if the mac address is in the expected mac address from the target
    ''' if the rotary switch was changed for a new address, we will accept it 
    ''' under the condition the new switch is a number bw 1 and 16
    ''' switch cannot move from one module to the adjacent module because then 
    ''' we need to verify if that address is taken in the new module nad if so we
    ''' cannot accept it 
    ''' </summary>
    ''' <param name="target"></param>
    ''' <returns></returns>
    Protected Function VerifyConnection(ByVal target As SshNetTargetInfo) As Boolean

        ' Without a target, any connected display is accepted. Otherwise it asks for the display's
        ' IP info using SendCommand, which may throw TimeoutException. The first 10 bytes and the
        ' last byte of the reply are dropped, and the rest is read as ASCII fields separated by
        ' ';': rotary, MAC and IP. For example, a 30-byte reply decodes bytes 10 through 28.
        If _target IsNot Nothing Then
            Dim builder As New SshNetDisplayCommandBuilder(1)
            Dim result = SendCommand(builder.GetIPInfo())
            If result Is Nothing OrElse result.Length < 11 Then
                _trace.TraceEvent(TraceEventType.Warning, 0, "Invalid IP info response from Display.")
                Return False
            End If
            Dim ipinfo = Encoding.ASCII.GetString(result, 10, result.Length - 11).Split(";"c)
            If ipinfo.Length < 3 Then
                _trace.TraceEvent(TraceEventType.Warning, 0, "Invalid IP info response from Display.")
                Return False
            End If

            Dim Rotary As Integer
            ' A rotary field that does not parse leaves Rotary at 0, which fails the check unless
            ' the target's address is 0.
            Int32.TryParse(ipinfo(0), Rotary)
            Dim Mac As String = ipinfo(1).Trim()
            ' A rotary mismatch is reported first. The MAC message appears only when the rotary
            ' matched.
            If Rotary <> _target.Address OrElse Not _network.ValidateMacCheck(Mac, _target.MacAddr.Trim()) Then
                If Rotary <> _target.Address Then
                    SendCurrentStatus(String.Format("Failed Rotary check exp={0} fnd={1}", _target.Address, Rotary), _
                                      5000)
                Else
                    SendCurrentStatus(String.Format("Failed Mac check exp={0} fnd={1}", _target.MacAddr.Trim(), Mac), _
                                      5000)
                End If
                Return False
            Else
                ' On success, the MAC and IP the display reported are stored on the target.
                _target.SetMacAddrNoChange(Mac)
                _target.SetIPAddrNoChange(ipinfo(2).Trim())
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Always starts from a new Sftp object and tries the configured address and port first. If
    ''' that fails and automatic search is enabled behind a router, it tries every other port in the
    ''' network's range. Any failure ends in ReceiveFailedException. The message tells a failed
    ''' verification apart from having no connection, except after a search, which always gives the
    ''' same message.
    ''' </summary>
    Protected Sub Connect()
        If _client IsNot Nothing Then
            If _sshChannel IsNot Nothing Then
                _sshChannel.Close()
                _sshChannel.Dispose()
            End If

            _client.Disconnect()
            _client.Dispose()
        End If

        _client = New Sftp

        'Try the original ip address and port.
        Dim connect As Integer = 0
        ' connect records that an SSH session opened, even if verification later failed. The
        ' non-search branch uses it to choose its error message.
        If OpenConnection(_ipAddress, _port) Then
            connect = 1
            If VerifyConnection(_target) Then
                Exit Sub
            Else
                _trace.TraceEvent(TraceEventType.Information, 0, "Failed Verify at IP {0}, port {1}.", _ipAddress, _
                                  _port)
            End If
        End If
        If _autosearch AndAlso _network IsNot Nothing AndAlso _network.IsRouter Then

            ' Locking the shared network object lets only one transceiver on that network run a
            ' port search at a time.
            SyncLock _network


                If Not IsCancelled Then
                    SendCurrentStatus(String.Format("Display not found a original address starting AutoFind {0}, port {1}.", IpAddress, _port), 10000)
                    _trace.TraceEvent(TraceEventType.Information, 0,
                                      "Display Not found a original address starting AutoFind {0}, Port {1}.",
                                      IpAddress, _port)
                End If

                Dim startPort As Integer
                Dim endPort As Integer

                If _network.AutoPortsInChannel(_port, startPort, endPort) Then
                    For i As Integer = startPort To endPort
                        ' CancelAsync stops the search between ports, and the exception below is
                        ' then thrown.
                        If IsCancelled Then Exit For

                        If i = _port Then
                            Continue For
                        End If
                        If OpenConnection(_ipAddress, i) Then
                            connect = 1
                            If VerifyConnection(_target) Then
                                ' The port that answered and verified is recorded on the target.
                                _target.SetPortNoChange(i)
                                Exit Sub
                            Else
                                _trace.TraceEvent(TraceEventType.Information, 0, "Failed Verify at IP {0}, Port {1}.",
                                                  _ipAddress, i)
                            End If
                        End If
                    Next
                End If
                ' Also reached when AutoPortsInChannel gives no range or the search was cancelled.
                Throw New ReceiveFailedException("Did Not find Display at any port.")
            End SyncLock
        Else
            If connect = 1 Then
                Throw New ReceiveFailedException("Failed Mac & Switch verify.")
            Else
                Throw New ReceiveFailedException("Could Not make Ssh connection.")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs on the polling thread. Every 80 ms it checks the channel for readable data and raises
    ''' DataReceived with the number of bytes waiting, so ReceiveData also runs on this thread. It
    ''' ends when the channel reads as readable with no bytes, which is end of stream, or when an
    ''' exception occurs while the channel is not Open.
    ''' </summary>
    Private Sub ThreadHandler()
        Dim terminate As Boolean = False
        Dim pollerror As Boolean
        ' The channel this thread was started for; a reconnect's channel gets a thread of its own.
        Dim channel = _sshChannel

        Do
            Dim available As Integer
            If channel IsNot Nothing Then
                Try
                    ' poll the stream for new data every 80 milliseconds 
                    pollerror = channel.Poll(80000, Rebex.Net.SocketSelectMode.SelectRead)

                    ' get the available data in the ssh stream 

                    available = channel.GetAvailable()

                    ' A poll that reports readable with nothing available means the remote side
                    ' closed the stream.
                    If pollerror = True And available = 0 Then
                        terminate = True
                    End If

                    ' Notify the parent thread 
                    If available > 0 Then
                        Dim receivedArgs As New SshNetDataReceivedEventArgs
                        receivedArgs.Count = available
                        receivedArgs.EventType = SshNetDataType.Chars
                        RaiseEvent DataReceived(Me, receivedArgs)
                    End If
                Catch ex As Exception When channel.State <> SshChannelState.Open
                    ' Disconnect, Dispose or a reconnect closed the channel under this thread.
                    terminate = True
                End Try
            End If
        Loop Until terminate = True
    End Sub

    ''' <summary>
    ''' Stores asyncOp so the status messages raised while connecting reach the caller's context.
    ''' OperationInProgressChanged is then raised there, or directly on this thread when no
    ''' operation is given.
    ''' </summary>
    Protected Overridable Sub Connect(asyncOp As AsyncOperation)
        CheckDisposed()
        _asyncOp = asyncOp
        Connect()
        If asyncOp Is Nothing Then
            OnOperationInProgressChanged()
        Else
            asyncOp.Post(Sub(state)
                             OnOperationInProgressChanged()
                         End Sub, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing after Dispose. It resets Receiver so partial data is dropped, then closes the
    ''' tunnel and the client. Closing the channel makes its polling thread leave through the
    ''' exception filter.
    ''' </summary>
    Protected Overridable Sub Disconnect()
        If Me.disposedValue = 0 Then
            If Receiver IsNot Nothing Then Receiver.Reset()
            OnOperationInProgressChanged()
            If _client IsNot Nothing Then
                If _sshChannel IsNot Nothing Then
                    _sshChannel.Close()
                    _sshChannel.Dispose()
                End If

                _client.Disconnect()
                _client.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only while a tunnel exists and reports Open.
    ''' </summary>
    Protected ReadOnly Property IsOpen As Boolean
        Get
            CheckDisposed()
            If _client IsNot Nothing AndAlso _sshChannel IsNot Nothing AndAlso _sshChannel.State = SshChannelState.Open _
                Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


#End Region

    ''' <summary>
    ''' True whenever no operation id is held, including before any operation has started. A
    ''' SendCommand call with ignoreCancelled False would therefore return Nothing outside an
    ''' operation.
    ''' </summary>
    Private ReadOnly Property IsCancelled As Boolean
        Get
            SyncLock _operationLock
                Return _operationId Is Nothing
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Claims the single operation slot under the lock, so two overlapping starts cannot both
    ''' succeed.
    ''' </summary>
    Private Sub CheckOperationInProgress()
        SyncLock _operationLock
            If _operationId IsNot Nothing Then _
                Throw New InvalidOperationException(My.Resources.ProgrammerSingleUseMessage)
            _operationId = New Object
        End SyncLock
    End Sub

    Public ReadOnly Property IsOperationInProgress As Boolean
        Get
            SyncLock _operationLock
                Return _operationId IsNot Nothing
            End SyncLock

        End Get
    End Property

    Protected Sub OnOperationInProgressChanged()
        RaiseEvent OperationInProgressChanged(Me, EventArgs.Empty)
    End Sub

    Protected Sub CheckDisposed()
        If disposedValue <> 0 Then Throw New ObjectDisposedException("EthernetSshTransceiver")
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing when the tunnel is missing or not Open. SendCommand takes
    ''' that as a lost channel.
    ''' </summary>
    Protected Function WriteData(ByVal data() As Byte) As Boolean

        CheckDisposed()
        If data Is Nothing Then Throw New ArgumentNullException("data")

        If _sshChannel IsNot Nothing AndAlso _sshChannel.State = SshChannelState.Open Then
            _sshChannel.Send(data, 0, data.Length)
            Return True

        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Receive function for raw data from sshchannel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ReceiveData(ByVal sender As Object, ByVal e As SshNetDataReceivedEventArgs)

        ' Runs on the polling thread. It reads the announced bytes and feeds them one at a time to
        ' Receiver. On each complete response it signals SendCommand and parks until SendCommand
        ' has taken the data. If no command claimed the response, it goes to ProcessIncoming.
        If e.EventType <> SshNetDataType.Chars OrElse disposedValue <> 0 Then
            'only want to receive character type events
            Exit Sub
        End If

        'classes that process the data immediately in response to byte arrival
        Dim data(e.Count - 1) As Byte
        Dim processed As Boolean

        If _sshChannel IsNot Nothing Then
            _sshChannel.Receive(data, 0, e.Count)
        End If

        'now process the received data 
        If data IsNot Nothing AndAlso data.Length <> 0 AndAlso Receiver IsNot Nothing Then
            Dim lastIndex As Integer = data.Length - 1
            For i As Integer = 0 To lastIndex
                'process the data through the response processor this is where bytes are combined into the correct
                'units of 8, 16, 32 etc.
                Try
                    processed = Receiver.ProcessResponseByte(data(i))
                Catch ex As Exception
                    _trace.TraceEvent(TraceEventType.Error, 0, "Unhandled exception: Source {0} - Message {1}", _
                                      ex.Source, ex.Message)

                End Try
                'if we trigger the completion event then handle it

                If processed Then
                    responseSolicited = False
                    If disposedValue <> 0 Then
                        Exit For
                    End If
                    Try
                        ' SendCommand spins on this flag before closing ProcessResponse again, so
                        ' this thread must have left SignalAndWait first.
                        _receiverParked = 1
                        ' Signals ReceiveResponse and waits on ProcessResponse in one step. When
                        ' no command is pending, ProcessResponse is already set and the thread
                        ' continues at once.
                        WaitHandle.SignalAndWait(ReceiveResponse, ProcessResponse)
                        _receiverParked = 0
                    Catch ex As ObjectDisposedException
                        _trace.TraceEvent(TraceEventType.Warning, 0,
                                          "Received data from SshNet port after transceiver disposal.")
                        Exit For
                    End Try

                    ' Dispose sets ProcessResponse to release this thread, so the flag is checked
                    ' again before touching Receiver.
                    If disposedValue <> 0 Then
                        Exit For
                    End If
                    ' Still False means no SendCommand accepted this response, so it is treated as
                    ' unsolicited.
                    If Not responseSolicited Then
                        Try
                            ProcessIncoming(Receiver.GetResponseData())
                        Catch ex As Exception
                            _trace.TraceEvent(TraceEventType.Error, 0, "Unhandled exception: Source {0} - Message {1}", _
                                              ex.Source, ex.Message)
                        End Try
                    End If
                End If
            Next
        End If
    End Sub


    Protected Property Timeout As Integer
        Get
            Return _timeOut
        End Get
        Set(value As Integer)
            _timeOut = value
        End Set
    End Property

    Protected Property MaxTries As Integer
        Get
            Return _maxTries
        End Get
        Set(value As Integer)
            _maxTries = value
        End Set
    End Property

    ''' <summary>
    ''' The public-facing overload ignores cancellation, so commands still run while no operation is
    ''' active.
    ''' </summary>
    Protected Function SendCommand(ByVal data() As Byte) As Byte()
        Return SendCommand(data, True)
    End Function

    ''' <summary>
    ''' reset the AutoReset handle before writing
    ''' the responseproerror() resets the processes variable to force ut 
    ''' to wait for a response for every command
    ''' put a wait for the response. timeout while waiting for response andure 
    ''' so
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Private Function SendCommand(ByVal data() As Byte, ignoreCancelled As Boolean) As Byte()
        ' Works as a request and response exchange with the polling thread. On each try it closes
        ' ProcessResponse, writes, and waits Timeout ms for ReceiveResponse. It then reads
        ' Receiver's data and lets CheckResponse decide. A rejected response goes on to
        ' ProcessIncoming and the command is sent again. Without a Receiver, one write counts as
        ' success and the result is Nothing.
        CheckDisposed()
        If data Is Nothing Then Return Nothing
        Dim commandData(data.Length - 1) As Byte
        ' A private copy means the caller changing its array cannot alter later retries.
        Array.Copy(data, commandData, data.Length)
        'reset the response auto handle
        Dim solicited = False
        Dim tries = 0
        Dim response() As Byte = Nothing
        ' Drops a response signalled before this command was written, so it cannot be taken as
        ' this command's answer.
        ReceiveResponse.Reset()
        While tries < MaxTries AndAlso Not solicited AndAlso (ignoreCancelled OrElse Not IsCancelled)
            'KEEP track of the number of times we try to send the command and get a response
            tries += 1
            ' Mono can lose a Set followed at once by this Reset, leaving the receive thread
            ' parked, so a receive thread let go by the last try is first allowed to leave.
            If ProcessResponse.WaitOne(0) Then SpinWait.SpinUntil(Function() Thread.VolatileRead(_receiverParked) = 0)
            ' Closed before writing so the polling thread parks after signalling, leaving
            ' Receiver's data intact until it is read.
            ProcessResponse.Reset()
            If Not WriteData(commandData) Then
                ' error exit we lost the ssh channel
                ProcessResponse.Set()
                Return Nothing
            End If
            'wait for the processing of the rx data
            If Receiver IsNot Nothing Then
                If ReceiveResponse.WaitOne(Timeout, False) Then
                    Try
                        'get a reference to the response data
                        response = Receiver.GetResponseData

                        ' Verify the response

                        solicited = CheckResponse(commandData, response)
                        ' Set before ProcessResponse is opened, so the released polling thread
                        ' sees the response as claimed and skips ProcessIncoming.
                        If solicited Then responseSolicited = True
                    Finally
                        ProcessResponse.Set()
                    End Try
                Else
                    'no response.timeout
                    ProcessResponse.Set()
                    ' After a timeout the gate is reopened, and the short pause comes before the
                    ' next retry.
                    Thread.Sleep(50)
                End If
            Else
                solicited = True ' dont need response to proceed reset uses this every time
            End If
        End While


        'nope default false if cancelled async operations
        If Not ignoreCancelled AndAlso IsCancelled Then
            ' A cancelled operation gets Nothing even if the last try received an unaccepted
            ' response.
            ProcessResponse.Set()
            Return Nothing
        End If

        'default false if condition where solicited was never set
        If Not solicited AndAlso tries >= MaxTries Then
            ' The gate is reopened before throwing, so the polling thread does not stay parked.
            ProcessResponse.Set()
            Throw New TimeoutException(My.Resources.SerialMaxTriesReached)

        End If

        ' The last response read, or Nothing when Receiver is Nothing.
        Return response
    End Function

    ''' <summary>
    ''' Clearing the id makes IsCancelled True, so the worker loop and Connect's port search stop at
    ''' their next check. Disconnect closes the tunnel, so a waiting SendCommand's next write fails.
    ''' It also frees the slot for a new operation.
    ''' </summary>
    Public Sub CancelAsync()
        SyncLock _operationLock
            _operationId = Nothing
        End SyncLock
        Disconnect()
    End Sub


    ''' <summary>
    ''' Decides whether a response answers the given command. True stops SendCommand's retries, and
    ''' False sends the response to ProcessIncoming.
    ''' </summary>
    Protected MustOverride Function CheckResponse(ByVal command() As Byte, ByVal response() As Byte) As Boolean

    ''' <summary>
    ''' Receives every complete response that no pending command accepted, on the polling thread.
    ''' </summary>
    Protected MustOverride Sub ProcessIncoming(ByVal response() As Byte)

    ''' <summary>
    ''' The operation slot is claimed before the null check, so a Nothing argument throws while the
    ''' slot stays taken. The work runs on a pool thread through the delegate's BeginInvoke. The
    ''' AsyncOperation created here marshals progress and completion to the caller's current
    ''' synchronization context.
    ''' </summary>
    Protected Sub PerformAsyncOperation(ByVal operation As IEthernetSshOperation)
        CheckDisposed()
        CheckOperationInProgress()
        If operation Is Nothing Then Throw New ArgumentNullException("operation")
        Dim worker As New Action(Of IEthernetSshOperation, AsyncOperation)(AddressOf PerformAsyncOperationWorker)
        worker.BeginInvoke(operation, AsyncOperationManager.CreateOperation(_operationId), AddressOf worker.EndInvoke,
                           Nothing)
    End Sub

    ''' <summary>
    ''' Connects, then sends each command the operation yields and passes the reply to
    ''' operation.ProcessResponse. The loop ends on cancellation, on a Nothing reply (channel lost),
    ''' or when the commands run out. Completion always posts, with any exception caught and the
    ''' cancellation state, and the operation is then disposed.
    ''' </summary>
    Private Sub PerformAsyncOperationWorker(ByVal operation As IEthernetSshOperation, ByVal asyncOp As AsyncOperation)
        Dim failure As Exception = Nothing
        _operation = operation
        _asyncOp = asyncOp

        If Not IsCancelled Then
            Try
                ' Built only for its status text, which becomes the first progress message.
                Dim initCommand As New OperationCommand(New Byte() {&HA, 4}, 0, "Trying to connect to Display")
                asyncOp.Post(Sub(state) operation.OnProgressChanged(CType(state, ProgressMessageEventArgs)),
                             New ProgressMessageEventArgs(initCommand.Status, asyncOp.UserSuppliedState))
                Connect(asyncOp)
                While operation.MoveNext
                    Dim command = operation.Current
                    If IsCancelled Then Exit While
                    asyncOp.Post(Sub(state) operation.OnProgressChanged(CType(state, ProgressMessageEventArgs)),
                                 New ProgressMessageEventArgs(command.Status, asyncOp.UserSuppliedState))
                    ' A 10 ms pause separates consecutive commands.
                    Thread.Sleep(10)
                    Try
                        ' ignoreCancelled is True here because cancellation is checked once per
                        ' command just above.
                        Dim response = SendCommand(command.Command, True)
                        If response Is Nothing Then Exit While
                        ' A TimeoutException whose command filter returns True is swallowed and
                        ' the next command is sent. Otherwise the outer catch records it as the
                        ' operation's failure.
                        operation.ProcessResponse(command.Command, response)
                    Catch exc As TimeoutException When command.TimeoutFilter.Invoke(exc)
                    End Try
                End While
            Catch exc As Exception
                failure = exc
            End Try
        Else
            _trace.TraceEvent(TraceEventType.Information, 0, "IsCancelled forced end")
        End If
        Thread.Sleep(50)
        ' PostOperationCompleted also ends the AsyncOperation, so nothing further can be posted
        ' through it.
        asyncOp.PostOperationCompleted(Sub(state) operation.OnCompleted(CType(state, AsyncCompletedEventArgs)),
                                       New AsyncCompletedEventArgs(failure, IsCancelled, asyncOp.UserSuppliedState))
        operation.Dispose()
    End Sub
End Class
