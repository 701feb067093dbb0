' Queries one IP address and port for a display by sending a single IP-info command, and turns
' each parsed reply into an Ethernet Target. FindDisplays joins two streams: progress messages
' raised through the ProgressChanged event, and search results from FindDisplayAtPort.
' PerformAsyncOperation wraps a DisplaySearchOperation in an observable and hands it to the
' inherited overload that runs it. The operation works as an enumerator of commands and sets the
' owner's Port and Timeout as it goes. It parses each response into a ProgressDataSshNet value and
' completes the output observer when the base transceiver reports completion. Nothing is sent
' until the target stream is subscribed.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Reactive
Imports System.Reactive.Concurrency
Imports System.Reactive.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.Serial
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports System.Reactive.Disposables

Namespace Targets
    ''' <summary>
    ''' Searches for displays on the SSH.NET Network and sends commands to attach to the
    ''' SSH.NET Display
    ''' </summary>
    Friend NotInheritable Class SshNetDiscovery
        Inherits EthernetSshDisplayTransceiver

        ''' <summary>
        ''' Source for tracing messages
        ''' </summary>
        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")


        ''' <summary>
        ''' Port to send/receive messages on
        ''' </summary>
        ''' <remarks></remarks>
        Private ReadOnly _ipPort As Integer
        ''' <summary>
        ''' The address and network are kept so that every search builds its progress data from the
        ''' values given to the constructor.
        ''' </summary>
        Private ReadOnly _ipAddress As String
        Private ReadOnly _network As SshNetwork
        ''' <summary>
        ''' Creates a new instance of the <see cref="SshNetDiscovery"/> class.
        ''' </summary>
        ''' <param name="Network">The Network being searched for displays.</param>
        ''' <param name="IpAddress">The IP address to be searched.</param>
        ''' <param name="Port">The Port to be searched.</param>
        Public Sub New(Network As SshNetwork, IpAddress As String, Port As Integer)
            MyBase.New(IpAddress, Port, True)
            _ipAddress = IpAddress
            _ipPort = Port
            _network = Network
        End Sub

        ''' <summary>
        ''' Searches the SSH.NET Network for displays on the specified port.
        ''' </summary>
        ''' <returns>An enumeration of 1 or more targets</returns>
        Public Function FindDisplays(fastSearch As Boolean) As IProgressObservable(Of String, Target)
            ' FromEventPattern attaches the handler only while a subscriber is listening, so
            ' progress raised before subscription is not seen on this stream.
            Dim messages = Observable.FromEventPattern(Of ProgressMessageEventArgs)(Sub(handler) AddHandler ProgressChanged, handler, Sub(handler) RemoveHandler ProgressChanged, handler).Select(Function(pmea) pmea.EventArgs.Message)
            ' Each reply parsed by the search operation becomes one Target; a search with no valid
            ' reply yields no targets.
            Dim targets = FindDisplayAtPort(_network, _ipAddress, _ipPort).Select(Function(data) BuildTarget(_network, data))
            Return ProgressObservable.Create(messages, targets)
        End Function

        ''' <summary>
        ''' Shared by PerformAsyncOperation and the nested operation, so every progress message is
        ''' traced at Verbose level and also raised to subscribers.
        ''' </summary>
        Private Sub OnProgressChanged(e As ProgressMessageEventArgs)
            _trace.TraceEvent(TraceEventType.Verbose, 0, e.Message)
            RaiseEvent ProgressChanged(Me, e)
        End Sub

        Public Event ProgressChanged As EventHandler(Of ProgressMessageEventArgs)

        ''' <summary>
        ''' Builds the display target.
        ''' </summary>
        ''' <param name="network">The network.</param>
        ''' <param name="data">The data.</param>
        ''' <returns>Target.</returns>
        Private Function BuildTarget(network As SshNetwork, data As ProgressDataSshNet) As Target
            ' Address takes the rotary switch value parsed from the display's reply, and IpAddr
            ' takes the address the display reported rather than the one queried.
            Return New Target("Ethernet", New SshNetTargetInfo() With {
                .SshNetwork = network,
                .IpAddr = data.IpAddr,
                .MacAddr = data.MacAddr,
                .Port = data.Port,
                .Address = data.RotAddress})
        End Function

        ''' <summary>
        ''' Each subscription starts a new operation. The wrapping observer records when the
        ''' operation ends, so that disposing a finished subscription does not call CancelAsync.
        ''' </summary>
        Private Overloads Function PerformAsyncOperation(Of T)(factory As Func(Of IObserver(Of T), IEthernetSshOperation)) As IObservable(Of T)
            Return Observable.Create(Of T)(Function(obs As IObserver(Of T))
                                              ' Stays True until the operation reports an error or
                                              ' completion through the wrapping observer.
                                              Dim needToCancel As Boolean = True
                                              Dim newObserver = Observer.Create(Of T)(AddressOf obs.OnNext, Sub(ex As Exception)
                                                                                                                needToCancel = False
                                                                                                                obs.OnError(ex)
                                                                                                            End Sub, Sub()
                                                                                                                         needToCancel = False
                                                                                                                         obs.OnCompleted()
                                                                                                                     End Sub)
                                              Try
                                                  Dim msg As String = String.Concat("Querying IPAddress: ",
                                                                                    Me._ipAddress, " port:", Me._ipPort.ToString())
                                                  ' The "Querying IPAddress" message is raised before
                                                  ' the operation starts, so a subscriber to
                                                  ' ProgressChanged sees it even if starting then
                                                  ' fails.
                                                  OnProgressChanged(New ProgressMessageEventArgs((New OperationStatus(SerialFlags.Alert, msg)), _ipPort))
                                                  ' The factory receives the wrapping observer rather
                                                  ' than obs, so terminal calls from the operation
                                                  ' also clear needToCancel.
                                                  PerformAsyncOperation(factory(newObserver))
                                              Catch ex As UnauthorizedAccessException
                                                  newObserver.OnCompleted()
                                              Catch ioe As IOException
                                                  newObserver.OnCompleted()
                                              End Try


                                              ' Disposal cancels only while the operation is still
                                              ' running, and it clears the flag so repeated
                                              ' disposals cancel at most once.
                                              Return Disposable.Create(Sub()
                                                                           If needToCancel Then
                                                                               needToCancel = False
                                                                               CancelAsync()
                                                                           End If
                                                                       End Sub)
                                          End Function)
        End Function

        ''' <summary>
        ''' Connects to the SSH.Net network at the specified IP address and port.
        ''' </summary>
        ''' <param name="network"></param>
        ''' <param name="ipAddress"></param>
        ''' <param name="findport"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FindDisplayAtPort(network As SshNetwork, ipAddress As String, findport As Integer) As IObservable(Of ProgressDataSshNet)
            ' Seeds progress data with the network name, queried address and port; MAC and rotary
            ' address stay empty until a reply fills them.
            Return FindDisplayAtPort(network, findport, New ProgressDataSshNet(network.Name, ipAddress, findport))
        End Function

        ''' <summary>
        ''' Connects to the SSH.Net network at the specified port.
        ''' </summary>
        ''' <param name="network">The network containing the display</param>
        ''' <param name="findport"></param>
        ''' <param name="progress">A ProgressDataSSH_NET object to receive progress information</param>
        ''' <returns>A list of newly found displays</returns>
        ''' <remarks></remarks>
        Private Function FindDisplayAtPort(network As SshNetwork, findport As Integer, progress As ProgressDataSshNet) As IObservable(Of ProgressDataSshNet)
            ' The factory defers construction until subscription, so every subscriber gets a fresh
            ' operation whose address counter starts at zero.
            Return PerformAsyncOperation(Function(obs As IObserver(Of ProgressDataSshNet)) _
                                            New DisplaySearchOperation(Me, findport, progress, obs))
        End Function


#Region "Operation"

        ''' <summary>
        ''' Supplies the commands to send through MoveNext and Current, and receives responses and
        ''' completion back from the base transceiver.
        ''' </summary>
        Private NotInheritable Class DisplaySearchOperation
            Implements IEthernetSshOperation

            Private ReadOnly _owner As SshNetDiscovery
            Private ReadOnly _maxAddress As Byte
            Private ReadOnly _progress As ProgressDataSshNet
            Private ReadOnly _output As IObserver(Of ProgressDataSshNet)
            Private _ipPort As Integer
            Private _current As OperationCommand
            Private _currentAddress As Byte

            Public Sub New(owner As SshNetDiscovery, ipPort As Integer, progress As ProgressDataSshNet, output As IObserver(Of ProgressDataSshNet))
                _owner = owner
                ' With a maximum of 1, enumeration yields exactly one command, for address 1,
                ' which is inside the 1 to 16 range the command builder accepts.
                _maxAddress = 1
                _ipPort = ipPort
                _progress = progress
                _output = output

                ' Changes the shared owner's port at construction, before any command is sent.
                _owner.Port = _ipPort
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub

            Public ReadOnly Property Current As OperationCommand Implements IEnumerator(Of OperationCommand).Current
                Get
                    Return _current
                End Get
            End Property

            Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property

            ''' <summary>
            ''' First call: the address goes from 0 to 1, a GetIPInfo command is built for it, the
            ''' owner's Timeout takes that command's timeout, and True is returned. Second call: 1
            ''' &gt;= 1, so False ends the enumeration.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If _currentAddress >= _maxAddress Then
                    Return False
                End If

                _currentAddress += CByte(1)
                Dim cmd As CommandData = (New SshNetDisplayCommandBuilder(_currentAddress)).GetIPInfoCmd()
                _owner.Timeout = cmd.Timeout
                ' In FormatMessage, {1} is the IP address and {3} the port, so the message names
                ' where the display was queried.
                _current = New OperationCommand(cmd.Data, 100, _progress.WithAddress(_currentAddress).FormatMessage("Display Found at {1} {3}."),
                                Function(ex As TimeoutException) True)
                Return True
            End Function

            ''' <summary>
            ''' Resetting to 0 makes the next MoveNext produce address 1 again.
            ''' </summary>
            Public Sub Reset() Implements IEnumerator.Reset
                _currentAddress = 0
            End Sub

            ''' <summary>
            ''' Always completes the output normally; an error is only reported as a progress
            ''' message, followed by a four-second pause on the calling thread before completion.
            ''' </summary>
            Public Sub OnCompleted(e As AsyncCompletedEventArgs) Implements IEthernetSshOperation.OnCompleted
                _owner.CancelAsync()

                If e.Error IsNot Nothing Then
                    OnProgressChanged(New ProgressMessageEventArgs(New OperationStatus(SerialFlags.Alert, e.Error.Message), _ipPort))
                    System.Threading.Thread.Sleep(4000)
                End If
                _output.OnCompleted()
            End Sub

            Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements IProgress(Of ProgressMessageEventArgs).OnProgressChanged
                _owner.OnProgressChanged(e)
            End Sub

            Public Sub ProcessResponse(command As Byte(), response As Byte()) Implements IEthernetSshOperation.ProcessResponse
                'Need to split this based upon the return info
                'First value is the rotary switch position
                'Second is the MAC address
                'Third is the Display IP Address
                If response Is Nothing OrElse response.Length < 11 Then
                    ' Replies shorter than 11 bytes cannot hold the 10 leading bytes plus the
                    ' final byte, so they are ignored.
                    Return
                End If
                ' Decodes the bytes between the first 10 and the last one. For example, a 30-byte
                ' reply gives 19 characters, taken from indexes 10 through 28.
                Dim infodata As String() = System.Text.Encoding.ASCII.GetString(response, 10, response.Length - 11).Split(";"c)
                ' Replies with fewer than three fields are dropped; fields after the third are
                ' ignored.
                If infodata.Length < 3 Then
                    Return
                End If
                Dim rotSwitch As Integer
                ' If parsing fails, rotSwitch stays 0 and the reply is still reported.
                Integer.TryParse(infodata(0), rotSwitch)
                Dim macAddress As String = infodata(1)
                Dim displayIpAddress As String = infodata(2)
                ' One result is emitted per valid reply, with the display-reported IP address
                ' replacing the queried one.
                _output.OnNext(_progress.WithAddInfo(rotSwitch, macAddress, displayIpAddress))
            End Sub
        End Class

#End Region

#Region "ProgressData"

        ''' <summary>
        ''' Each With function returns a modified copy, so one seed value can be shared safely by
        ''' every message built from it.
        ''' </summary>
        Private Structure ProgressDataSshNet

            ''' <summary>
            ''' This constructor leaves the IP address Nothing until a copy sets it.
            ''' </summary>
            Public Sub New(networkName As String, portNumber As Integer)
                _netName = networkName
                _port = portNumber
            End Sub

            Public Sub New(networkName As String, ipAddress As String, portNumber As Integer)
                _netName = networkName
                _port = portNumber
                _ipAddr = ipAddress
            End Sub

#Region "Properties"

            Private ReadOnly _netName As String

            Public ReadOnly Property NetName As String
                Get
                    Return _netName
                End Get
            End Property

            Private _ipAddr As String

            Public ReadOnly Property IpAddr As String
                Get
                    Return _ipAddr
                End Get
            End Property

            Private _macAddr As String

            Public ReadOnly Property MacAddr As String
                Get
                    Return _macAddr
                End Get
            End Property

            Private _port As Integer

            Public ReadOnly Property Port As Integer
                Get
                    Return _port
                End Get
            End Property


            Private _rotAddress As Integer

            Public ReadOnly Property RotAddress As Integer
                Get
                    Return _rotAddress
                End Get
            End Property
#End Region

#Region "Public functions"

            ''' <summary>
            ''' Placeholders: {0} network name, {1} IP address, {2} MAC address, {3} port, {4}
            ''' rotary address. Invariant culture keeps number formatting the same across locales.
            ''' </summary>
            Public Function FormatMessage(format As String) As String
                Return String.Format(System.Globalization.CultureInfo.InvariantCulture, format, _netName, _ipAddr, _macAddr, _port, _rotAddress)
            End Function

            Public Function WithChannel(newChannel As Byte) As ProgressDataSshNet
                Return New ProgressDataSshNet(_netName, _port) With {._ipAddr = Me._ipAddr, ._macAddr = Me._macAddr,
                    ._rotAddress = Me._rotAddress}
            End Function

            ''' <summary>
            ''' Copies every field and replaces only the rotary address; MoveNext uses it to put the
            ''' queried address into the message.
            ''' </summary>
            Public Function WithAddress(newAddress As Integer) As ProgressDataSshNet
                Return New ProgressDataSshNet(_netName, _port) With {._ipAddr = Me._ipAddr, ._macAddr = Me._macAddr,
                    ._rotAddress = newAddress}
            End Function

            ''' <summary>
            ''' Keeps the network name and port, and replaces IP, MAC and rotary address with the
            ''' values parsed from a reply.
            ''' </summary>
            Public Function WithAddInfo(rotSwitch As Integer, macAddress As String, displayIpAddress As String) As ProgressDataSshNet
                Return New ProgressDataSshNet(_netName, displayIpAddress, _port) With {._rotAddress = rotSwitch,
                                                                                        ._macAddr = macAddress}
            End Function

#End Region
        End Structure

#End Region
    End Class
End Namespace
