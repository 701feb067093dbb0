Option Strict On
Imports System.Globalization
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.Serial
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Reactive.Disposables
Imports System.Reactive.Subjects
Imports System.Diagnostics

Namespace Targets

    ''' <summary>
    ''' Every nested operation calls back into this instance for CancelAsync, progress reporting,
    ''' Timeout and port access, so they all share one transceiver and one port.
    ''' </summary>
    Friend NotInheritable Class SerialDiscovery
        Inherits SerialDisplayTransceiver

        ''' <summary>
        ''' Same SerialPort handed to the base class; kept so MultiRateOperation can close it,
        ''' change BaudRate and reopen it between attempts.
        ''' </summary>
        Private ReadOnly _port As IO.Ports.SerialPort
        ''' <summary>
        ''' Shared by all instances; OnProgressChanged writes every progress message to it at
        ''' Verbose level.
        ''' </summary>
        Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")

        Public Sub New(port As IO.Ports.SerialPort)
            MyBase.New(port)
            _port = port
        End Sub


        ''' <summary>
        ''' Returns a cold observable, so nothing is sent until it is subscribed. With fastSearch,
        ''' only bank 1 is queried, at every allowed baud rate, and searched if a board answers;
        ''' otherwise banks 1 to 8 are queried, then addresses reachable without a bank, then the
        ''' hub bank through ConcatIfEmpty.
        ''' </summary>
        Public Function FindDisplays(fastSearch As Boolean) As IProgressObservable(Of String, Target)


            ' Turns ProgressChanged into a stream of message strings; the handler is attached per
            ' subscription and removed when that subscription ends.
            Dim progress = Observable.FromEventPattern(Of ProgressMessageEventArgs)(Sub(h) AddHandler ProgressChanged, h, Sub(h) RemoveHandler ProgressChanged, h) _
                .Select(Function(pmea) pmea.EventArgs.Message)




            If fastSearch Then

                ' The network is built when bank b arrives, so it records the baud rate
                ' MultiRateOperation left the port at, which is the rate that got an answer.
                Dim targets = From b In QueryBank(1, True) _
                                    Let network = New SerialNetwork(PortName, BaudRate) _
                                    From data In SearchBank(b) _
                                    Select BuildTarget(network, data)


                Return ProgressObservable.Create(Of String, Target)(progress, targets)
            Else

                ' Stays True until the first target passes the Do at the end; the deferred steps
                ' below read it when they are subscribed to decide whether every baud rate must be
                ' tried again. QueryBanks receives a copy, so its own changes do not reach this
                ' variable.
                Dim foundBanks = True
                ' QueryBanks yields one lazy query per bank and Concat subscribes to them one
                ' after another, so each bank is queried only after the previous bank's search has
                ' finished. Example: if bank 2 is the first to answer, bank 1 was tried at every
                ' rate, bank 2 stops at the answering rate, and banks 3 to 8 are tried only at
                ' that rate.
                Dim targets As IObservable(Of Target) = (From bs In QueryBanks((From i In Enumerable.Range(1, 8) _
                                                                               Select CByte(i)), foundBanks) _
                                                              Select From b In bs _
                                                                     Let network = New SerialNetwork(PortName, BaudRate) _
                                                                     From data In SearchBank(b) _
                                                                     Select BuildTarget(network, data)).Concat()

                ' Assigned when the channel search is created, which happens after the port's rate
                ' is set for that attempt, so BuildTarget tags each result with the rate in
                ' effect.
                Dim outsideNetwork As SerialNetwork = Nothing
                ' Polls addresses 1 to 16 directly on the port, reported as bank 0, without
                ' opening a mux channel first. Defer postpones the choice until the bank searches
                ' are done: if nothing has been found yet, every allowed rate is tried; otherwise
                ' only the current one.
                Dim searchOutsideHubs = Observable.Defer(Function() PerformAsyncOperation(Of ProgressData)(Function(obs)
                                                                                                           If foundBanks Then
                                                                                                               Return New MultiRateOperation(Of ProgressData)(Me, Function(innerobs)
                                                                                                                                                                      outsideNetwork = New SerialNetwork(PortName, BaudRate)
                                                                                                                                                                      Return New ChannelSearchOperation(Me, False, New ProgressData(PortName, 0), innerobs)
                                                                                                                                                                  End Function, obs)
                                                                                                           Else
                                                                                                               ' Built before the operation starts, at the rate the
                                                                                                               ' port already has from the bank queries.
                                                                                                               outsideNetwork = New SerialNetwork(PortName, BaudRate)
                                                                                                               Return New ChannelSearchOperation(Me, False, New ProgressData(PortName, 0), obs)
                                                                                                           End If
                                                                                                       End Function).Select(Function(data) BuildTarget(outsideNetwork, data)))
                ' Also deferred, so the hub bank is queried at every rate only if nothing has been
                ' found by then. For a hub that answers, the network is named after the port plus
                ' "Hub" and flagged IsHub, and HubSearchOperation walks its channels.
                Dim searchForHubs = Observable.Defer(Function() QueryBank(BankBoardCommand.HubBank, foundBanks).SelectMany(Function(bank)
                                                                                                      Dim hubNetwork = New SerialNetwork(PortName & "Hub", PortName, BaudRate) With {.IsHub = True}
                                                                                                      Return PerformAsyncOperation(Of ProgressData)(Function(obs) New HubSearchOperation(Me, New ProgressData(PortName, bank), obs)).Select(Function(data) BuildTarget(hubNetwork, data))
                                                                                                  End Function))

                Dim combined = targets.Concat(searchOutsideHubs).ConcatIfEmpty(searchForHubs)

                ' The Do clears foundBanks on the first target, before the later deferred steps
                ' subscribe, which is how they learn that baud rates need not be retried.
                Return ProgressObservable.Create(Of String, Target)(progress, combined.Do(Sub(v) foundBanks = False))
            End If

        End Function


        ''' <summary>
        ''' Carries every message from the nested operations; FindDisplays subscribes to it to build
        ''' its progress stream.
        ''' </summary>
        Public Event ProgressChanged As EventHandler(Of ProgressMessageEventArgs)

        ''' <summary>
        ''' Single funnel for progress from every operation: the message is traced first, then the
        ''' event is raised.
        ''' </summary>
        Private Sub OnProgressChanged(e As ProgressMessageEventArgs)
            _trace.TraceEvent(TraceEventType.Verbose, 0, e.Message)
            RaiseEvent ProgressChanged(Me, e)
        End Sub


        ''' <summary>
        ''' Copies bank, channel and address from the result into a serial target bound to the given
        ''' network; for hub results Bank holds the hub channel number (see HubSearchOperation).
        ''' </summary>
        Private Shared Function BuildTarget(network As SerialNetwork, data As ProgressData) As Target
            Return New Target("Serial", New SerialTargetInfo With {.Network = network, .Bank = data.Bank, .Channel = data.Channel, .Address = data.Address})
        End Function

        ''' <summary>
        ''' Describes a search position. Within this file its fields are only set at creation, and
        ''' WithChannel and WithAddress return modified copies so a parent's data stays intact when
        ''' a child derives from it. FormatMessage placeholders are {0} port, {1} bank, {2} channel,
        ''' {3} address.
        ''' </summary>
        Private Structure ProgressData
            Private ReadOnly _portName As String

            Public Sub New(portName As String, bank As Byte)
                _portName = portName
                _bank = bank
            End Sub

            Public ReadOnly Property PortName As String
                Get
                    Return _portName
                End Get
            End Property


            Private ReadOnly _bank As Byte
            Public ReadOnly Property Bank As Byte
                Get
                    Return _bank
                End Get
            End Property

            ''' <summary>
            ''' Not ReadOnly so the object initializers in WithChannel and WithAddress can set it;
            ''' the public constructor leaves it at 0.
            ''' </summary>
            Private _channel As Byte
            Public ReadOnly Property Channel As Byte
                Get
                    Return _channel
                End Get
            End Property


            ''' <summary>
            ''' Same as _channel: set only through WithAddress and 0 otherwise.
            ''' </summary>
            Private _address As Byte
            Public ReadOnly Property Address As Byte
                Get
                    Return _address
                End Get
            End Property


            ''' <summary>
            ''' Example: port COM1, bank 2, channel 3, address 4 with "Querying {0} bank {1} channel
            ''' {2} address {3}." gives "Querying COM1 bank 2 channel 3 address 4.".
            ''' </summary>
            Public Function FormatMessage(format As String) As String
                Return String.Format(CultureInfo.InvariantCulture, format, _portName, _bank, _channel, _address)
            End Function

            Public Function WithChannel(newChannel As Byte) As ProgressData
                Return New ProgressData(_portName, _bank) With {._channel = newChannel, ._address = _address}
            End Function

            Public Function WithAddress(newAddress As Byte) As ProgressData
                Return New ProgressData(_portName, _bank) With {._channel = _channel, ._address = newAddress}
            End Function

        End Structure

#Region "IObservable"

        ''' <summary>
        ''' Performs an OperationCommand-related task that generates a series of results from the port and 
        ''' yields these results as a finite sequence to observers.
        ''' </summary>
        ''' <typeparam name="T">The type of result generated by the operation.</typeparam>
        ''' <param name="factory">A function that, given the IObserver of the task, creates a SerialOperation for the task.</param>
        Private Overloads Function PerformAsyncOperation(Of T)(factory As Func(Of IObserver(Of T), ISerialOperation)) As IObservable(Of T)
            ' Each subscription builds a new operation through factory and starts it, so
            ' subscribing twice sends the commands twice.
            Return Observable.Create(Of T)(
                    Function(obs)
                        ' Tracks whether this subscription's operation is still live; it is
                        ' cleared on completion or error so that later disposal cancels nothing.
                        Dim isRunning As Boolean
                        ' This wrapper, not obs, is passed to the factory, so termination coming
                        ' from the operation also clears isRunning.
                        Dim wrappedObs = Observer.Create(Of T)(AddressOf obs.OnNext,
                                                 Sub(ex)
                                                     isRunning = False
                                                     obs.OnError(ex)
                                                 End Sub,
                                                 Sub()
                                                     isRunning = False
                                                     obs.OnCompleted()
                                                 End Sub)
                        Try
                            ' Set before starting so that a completion raised synchronously during
                            ' the start call is recorded and not overwritten.
                            isRunning = True
                            Me.PerformAsyncOperation(factory(wrappedObs))
                            'Apparently there is a race condition where if this sub is generating a lot of stuff
                            'through an event, it can cause an unauthorized access exception to be thrown.

                        Catch ex As UnauthorizedAccessException
                            ' Port access failures end the sequence as completed rather than as an
                            ' error, so a chained Concat moves on to the next step.
                            wrappedObs.OnCompleted()

                        Catch ex As IO.IOException
                            wrappedObs.OnCompleted()

                        End Try
                        ' Unsubscribing while the operation is still running cancels it on the
                        ' transceiver; after completion or error it does nothing.
                        Return Disposable.Create(Sub()
                                                     If isRunning Then
                                                         isRunning = False
                                                         CancelAsync()
                                                     End If
                                                 End Sub)
                    End Function)
        End Function

#End Region

#Region "Query For Boards"

        ''' <summary>
        ''' Performs an operation at each allowed baud rate in turn.  Once a result has been found, 
        ''' discovery halts; otherwise, discovery continues until all baud rates have been tried.
        ''' </summary>
        Private NotInheritable Class MultiRateOperation(Of T)
            Implements ISerialOperation

            Private _disposed As Boolean
            Private ReadOnly _owner As SerialDiscovery
            Private ReadOnly _operationFactory As Func(Of IObserver(Of T), ISerialOperation)
            ''' <summary>
            ''' Shared sink for every inner operation across all rates; it updates the flags below
            ''' and forwards results to the caller's observer.
            ''' </summary>
            Private ReadOnly _results As New Subject(Of T)
            ''' <summary>
            ''' Set by the first subscriber on any result; MoveNext stops trying further rates once
            ''' it is True.
            ''' </summary>
            Private _foundResult As Boolean
            ''' <summary>
            ''' Set when _results completes; Reset refuses to run afterwards.
            ''' </summary>
            Private _hasCompleted As Boolean
            Private _currentOperation As ISerialOperation
            ''' <summary>
            ''' Index into SerialNetwork.AllowedBaudRates of the next rate to try; it is bumped as
            ''' soon as a rate is applied, so after a success it points one past the rate in use.
            ''' </summary>
            Private _currentBaudIndex As Integer

            ''' <summary>
            ''' Creates a new discovery operation that attempts the operation at each valid baud rate.
            ''' </summary>
            ''' <param name="owner">The serial port used to perform the operation.</param>
            ''' <param name="factory">A function that creates a simple operation to perform.</param>
            ''' <param name="output">The observer to which results are to be delivered.</param>
            Public Sub New(owner As SerialDiscovery, factory As Func(Of IObserver(Of T), ISerialOperation), output As IObserver(Of T))
                _owner = owner
                _operationFactory = factory

                ' Subscribed before output so the flags are already set when the caller's observer
                ' sees a value or a completion.
                _results.Subscribe(Sub(v) _foundResult = True, _
                                   Sub() _hasCompleted = True)
                _results.Subscribe(output)
            End Sub

            ''' <summary>
            ''' Disposes only the current inner operation; the port and the subject are left alone.
            ''' </summary>
            Private Sub Dispose(disposing As Boolean)
                If Not _disposed Then
                    If disposing AndAlso _currentOperation IsNot Nothing Then
                        _currentOperation.Dispose()
                    End If
                End If
                _disposed = True
            End Sub


            Public Sub Dispose() Implements IDisposable.Dispose
                Me.Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            ''' <summary>
            ''' Valid only after MoveNext has returned True, since it reads the inner operation's
            ''' Current.
            ''' </summary>
            Public ReadOnly Property Current As OperationCommand Implements IEnumerator(Of OperationCommand).Current
                Get
                    If _disposed Then Throw New ObjectDisposedException("MultiRateOperation")

                    Return _currentOperation.Current
                End Get
            End Property

            Private ReadOnly Property CurrentAsObject As Object Implements IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property

            ''' <summary>
            ''' Example with three allowed rates and no answer: the first call applies rate 0 and
            ''' runs its inner operation's commands, then rate 1, then rate 2, and returns False
            ''' once the third inner operation is exhausted. If a result arrives at rate 1, it
            ''' returns False after the inner operation at rate 1 ends, and the port stays at rate
            ''' 1.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If _disposed Then Throw New ObjectDisposedException("MultiRateOperation")

                ' Fast exit once every rate has been tried and no inner operation is active.
                If _currentOperation Is Nothing AndAlso _currentBaudIndex >= SerialNetwork.AllowedBaudRates.Count Then
                    Return False
                End If

                While True
                    ' While the inner operation still has commands, the rate stays unchanged.
                    If _currentOperation IsNot Nothing AndAlso _currentOperation.MoveNext() Then
                        Return True
                    End If
                    If _currentOperation IsNot Nothing Then
                        _currentOperation.Dispose()
                        _currentOperation = Nothing
                    End If

                    ' Checked only after the inner operation is done, so an operation that found
                    ' something still finishes its remaining commands before the search stops.
                    If _foundResult OrElse _currentBaudIndex >= SerialNetwork.AllowedBaudRates.Count Then
                        Return False
                    End If

                    'Apparently there is a race condition where the underlying transceiver hasn't cleaned up, 
                    'so trying to switch back and forth between baud rates overwhelms the transceiver with data 
                    'and it crashes.  We know that the comm issues are not in the drivers because I could load 
                    'canterm.vi (newer) into labview, set the baud rate to 115200, exit, then load WellaVanTest.exe
                    'into IsolateV4 and everything worked until I clicked the search button.

                    _owner._port.Close()
                    _owner._port.BaudRate = SerialNetwork.AllowedBaudRates(_currentBaudIndex)
                    _currentBaudIndex += 1

                    ' Each new rate costs this one-second wait, so a full pass with no answer
                    ' takes at least one second per allowed rate.
                    System.Threading.Thread.Sleep(1000)
                    _owner._port.Open()
                    ' The new inner operation writes into the shared _results, so results from
                    ' every rate reach the same observer.
                    _currentOperation = _operationFactory.Invoke(_results)
                End While

                'This code should never be reached.
                Return False
            End Function

            ''' <summary>
            ''' Starts a fresh inner operation at whatever rate the port currently has, and restarts
            ''' the rate list from its first entry for when that operation runs out.
            ''' </summary>
            Public Sub Reset() Implements IEnumerator.Reset
                If _disposed Then Throw New ObjectDisposedException("MultiRateOperation")
                If _hasCompleted Then Throw New InvalidOperationException("The enumerator cannot be reset because it has reached a completed state.")

                _foundResult = False
                _currentBaudIndex = 0
                If _currentOperation IsNot Nothing Then
                    _currentOperation.Dispose()
                End If

                _currentOperation = _operationFactory.Invoke(_results)
            End Sub

            ''' <summary>
            ''' Inner operations never get OnCompleted; completion goes straight to _results, and an
            ''' error or a cancellation also ends as a normal completion without passing on the
            ''' exception. CancelAsync is issued only when the run ended without completion, error
            ''' or cancellation.
            ''' </summary>
            Public Sub OnCompleted(e As System.ComponentModel.AsyncCompletedEventArgs) Implements ISerialOperation.OnCompleted
                If Not (_hasCompleted OrElse e.Error IsNot Nothing OrElse e.Cancelled) Then
                    _owner.CancelAsync()
                End If
                _results.OnCompleted()
            End Sub

            Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements ISerialOperation.OnProgressChanged
                _owner.OnProgressChanged(e)
            End Sub

            ''' <summary>
            ''' Responses go only to the inner operation for the current rate; while switching rates
            ''' there is none, and they are dropped.
            ''' </summary>
            Public Sub ProcessResponse(command() As [Byte], response() As [Byte]) Implements ISerialOperation.ProcessResponse
                If _currentOperation IsNot Nothing Then
                    _currentOperation.ProcessResponse(command, response)
                End If
            End Sub


        End Class

        ''' <summary>
        ''' Sends one CloseMux command for a bank and reports through _result whether a board
        ''' answered: True on a five-byte response, otherwise False when the run completes.
        ''' QueryBank keeps only the True values.
        ''' </summary>
        Private NotInheritable Class BankBoardQueryOperation
            Implements ISerialOperation

            ' The device that owns this operation.
            Private ReadOnly _owner As SerialDiscovery

            ' The observer to which each result is output.
            Private ReadOnly _result As IObserver(Of Boolean)

            ' The bank to which to open the mux channel.
            ' Band number is dangerous as is in this operation.
            Private ReadOnly _bank As Integer

            ' Set to true when a response is received from the port.
            ' It is possible that there are multi-rate buses that respond
            ' to all baud rates.  Because of this, the board detection routine
            ' should look for the first success and not read at all of the baud
            ' rates.  Writing becomes the issue - which board should we write to?
            '
            ' We need to test this with a multi rate cable, but do not have
            ' multi rate cables available to test right now.  If a multi rate
            ' cable is ever found, this will need to be addressed.
            Private _foundBoard As Boolean

            ' Indicates the command currently being executed.
            Private _currentCommand As OperationCommand


            Public Sub New(owner As SerialDiscovery, result As IObserver(Of Boolean), bank As Byte)
                If owner Is Nothing Then Throw New ArgumentNullException("owner")
                If result Is Nothing Then Throw New ArgumentNullException("result")
                _owner = owner
                _result = result
                _bank = bank

            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub

            Public ReadOnly Property Current As OperationCommand Implements IEnumerator(Of OperationCommand).Current
                Get
                    Return _currentCommand
                End Get
            End Property

            Private ReadOnly Property CurrentAsObject As Object Implements IEnumerator.Current
                Get
                    Return Me.Current 'Cast to object
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' Yields its single command once; a second call, or any call after a board was
                ' found, ends the sequence until Reset.
                If _currentCommand IsNot Nothing OrElse _foundBoard Then
                    Return False
                End If

                ' The format arguments are port, baud rate, bank, so {2} is the bank and {1} the
                ' rate. The error handler returns True for every exception.
                _currentCommand = New OperationCommand(BankBoardCommand.CloseMux(CByte(_bank)), 100, String.Format(CultureInfo.InvariantCulture, "Checking {0} bank {2} at {1}", New Object() {_owner.PortName, _owner.BaudRate, _bank}), Function(ex) True)

                Return True
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                _currentCommand = Nothing
            End Sub

            ''' <summary>
            ''' When a board answered, ProcessResponse has already emitted and completed, so nothing
            ''' is sent twice. Inside MultiRateOperation this method is not called, so only True
            ''' results come out there.
            ''' </summary>
            Public Sub OnCompleted(e As System.ComponentModel.AsyncCompletedEventArgs) Implements ISerialOperation.OnCompleted
                If Not _foundBoard Then
                    _owner.CancelAsync()
                    _result.OnNext(False)
                    _result.OnCompleted()
                End If
            End Sub

            Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements ISerialOperation.OnProgressChanged
                _owner.OnProgressChanged(e)
            End Sub

            Public Sub ProcessResponse(command() As [Byte], response() As [Byte]) Implements ISerialOperation.ProcessResponse
                'Expecting 00[bank#] 11110001 [stop_bit_count]

                If response IsNot Nothing AndAlso response.Length = 5 Then
                    ' Set before cancelling so that MoveNext and OnCompleted both see the board as
                    ' found.
                    _foundBoard = True
                    _owner.CancelAsync()
                    _result.OnNext(True)
                    _result.OnCompleted()
                End If
            End Sub

        End Class

#End Region

#Region "Query For Hubs"



        ''' <summary>
        ''' Emits bank once if a board answers and completes empty otherwise. With tryAllBaudRates,
        ''' the query is repeated at each allowed rate until one answers, and the port is left at
        ''' that rate.
        ''' </summary>
        Private Function QueryBank(bank As Byte, tryAllBaudRates As Boolean) As IObservable(Of Byte)
            Return PerformAsyncOperation(Of Boolean)(Function(obs)
                                                         If (tryAllBaudRates) Then
                                                             Return New MultiRateOperation(Of Boolean)(Me, Function(innerobs) New BankBoardQueryOperation(Me, innerobs, bank), obs)
                                                         Else
                                                             Return New BankBoardQueryOperation(Me, obs, bank)
                                                         End If
                                                     End Function).Where(Function(exists) exists).Select(Function(exists) bank)
        End Function

        Private Function QueryBanks(banks As IEnumerable(Of Byte), tryAllBaudRates As Boolean) As IEnumerable(Of IObservable(Of Byte))
            ' The Do changes the captured parameter, not the caller's variable; because Select is
            ' lazy, queries created after the first found bank use only the current rate.
            Return banks.Select(Function(b) QueryBank(b, tryAllBaudRates).Do(Sub(v) tryAllBaudRates = False))
        End Function


#End Region


#Region "Search Bank and Hub"

        ''' <summary>
        ''' Both overloads search with fastSearch True, so each channel of a directly attached bank
        ''' is polled only at address 1.
        ''' </summary>
        Private Function SearchBank(bankNumber As Byte) As IObservable(Of ProgressData)
            Return SearchBank(bankNumber, New ProgressData(PortName, bankNumber))
        End Function

        Private Function SearchBank(bankNumber As Byte, progress As ProgressData) As IObservable(Of ProgressData)
            Return PerformAsyncOperation(Of ProgressData)(Function(obs) New BankSearchOperation(Me, True, bankNumber, progress, obs))
        End Function

        ''' <summary>
        ''' Opens hub channels 1 to 9 in turn, runs a bank search of bank 1 on each that polls
        ''' addresses 1 to 16 with channel errors suppressed, then closes the hub's mux. Found
        ''' addresses go straight to the shared output.
        ''' </summary>
        Private NotInheritable Class HubSearchOperation
            Implements ISerialOperation

            Private _disposed As Boolean
            Private ReadOnly _owner As SerialDiscovery
            Private ReadOnly _progress As ProgressData
            Private ReadOnly _output As IObserver(Of ProgressData)

            Private _current As OperationCommand


            Private _currentChannel As Byte
            Private Const MaxChannel As Byte = 9
            Private _currentChannelSearch As BankSearchOperation

            Public Sub New(owner As SerialDiscovery, progress As ProgressData, output As IObserver(Of ProgressData))
                _owner = owner
                _progress = progress
                _output = output
            End Sub

            Private Sub Dispose(disposing As Boolean)
                If Not _disposed Then
                    If disposing AndAlso _currentChannelSearch IsNot Nothing Then
                        _currentChannelSearch.Dispose()
                    End If
                End If
                _disposed = True
            End Sub


            Public Sub Dispose() Implements IDisposable.Dispose
                Me.Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            Public ReadOnly Property Current As OperationCommand Implements System.Collections.Generic.IEnumerator(Of OperationCommand).Current
                Get
                    Return Me._current
                End Get
            End Property

            Private ReadOnly Property AsCurrent() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property


            ''' <summary>
            ''' Command order for each channel: OpenChannel on the hub bank, then all commands of
            ''' the inner bank search. After channel 9's inner search there is one CloseMux, and the
            ''' call after that returns False.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                'At the end of the hub search process we turn the mux off.
                If _currentChannel >= MaxChannel AndAlso _currentChannelSearch Is Nothing Then
                    Return False
                End If

                If _currentChannelSearch IsNot Nothing Then
                    If _currentChannelSearch.MoveNext() Then
                        _current = _currentChannelSearch.Current
                        Return True
                    Else
                        _currentChannelSearch.Dispose()
                        _currentChannelSearch = Nothing

                        If _currentChannel >= MaxChannel Then
                            _current = New OperationCommand(BankBoardCommand.CloseMux(_progress.Bank), 100, _progress.FormatMessage("Closing {0} hub."))
                            Return True
                        End If
                    End If
                End If

                _currentChannel += CByte(1)


                ' Progress is 100 * channel \ 10 in integer math, e.g. channel 3 gives 30 and
                ' channel 9 gives 90; the closing command reports 100.
                _current = New OperationCommand(BankBoardCommand.OpenChannel(BankBoardCommand.HubBank, _currentChannel), 100 * _currentChannel \ (MaxChannel + 1), _progress.WithChannel(_currentChannel).FormatMessage("Opening {0} hub channel {2}."))
                ' The hub channel goes into the bank slot of the progress data, so targets found
                ' here carry the hub channel as their Bank while the inner search itself addresses
                ' bank 1.
                _currentChannelSearch = New BankSearchOperation(_owner, False, 1, New ProgressData(_progress.PortName, _currentChannel), _output)
                ' A channel that fails to open flags the inner search to stop at its next step,
                ' and the hub then moves on to the next channel.
                _currentChannelSearch.SuppressChannelErrors = True

                Return True

            End Function

            ''' <summary>
            ''' Restarts the channel walk; _current keeps the last command until MoveNext replaces
            ''' it.
            ''' </summary>
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _currentChannel = 0
                If _currentChannelSearch IsNot Nothing Then
                    _currentChannelSearch.Dispose()
                    _currentChannelSearch = Nothing
                End If
            End Sub


            ''' <summary>
            ''' Called when the whole hub run ends; the inner bank and channel searches never get
            ''' OnCompleted, so this is the only completion of output.
            ''' </summary>
            Public Sub OnCompleted(e As System.ComponentModel.AsyncCompletedEventArgs) Implements ISerialOperation.OnCompleted
                _owner.CancelAsync()
                _output.OnCompleted()
            End Sub

            Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements ISerialOperation.OnProgressChanged
                _owner.OnProgressChanged(e)
            End Sub

            Public Sub ProcessResponse(command() As [Byte], response() As [Byte]) Implements ISerialOperation.ProcessResponse
                ' Every five-byte response is handled here and never reaches the inner search;
                ' only responses of other lengths are passed down.
                If response.Length = 5 Then
                    'If this is a "confirm x" response...
                    If response(1) = &HF1 Then
                        ' Forcing MaxChannel skips the remaining channels, but the mux is still
                        ' closed after the current inner search finishes.
                        _currentChannel = MaxChannel
                    End If

                ElseIf _currentChannelSearch IsNot Nothing Then
                    _currentChannelSearch.ProcessResponse(command, response)
                End If
            End Sub


        End Class

        ''' <summary>
        ''' Opens channels 1 to 9 of one bank, runs a channel search on each, then closes the bank's
        ''' mux, the same pattern HubSearchOperation uses one level up.
        ''' </summary>
        Private NotInheritable Class BankSearchOperation
            Implements ISerialOperation

            Private _disposed As Boolean
            Private ReadOnly _owner As SerialDiscovery
            Private ReadOnly _fastSearch As Boolean
            Private ReadOnly _bank As Byte
            Private ReadOnly _progress As ProgressData
            Private ReadOnly _output As IObserver(Of ProgressData)

            Private _current As OperationCommand


            Private _currentChannel As Byte
            Private Const MaxChannel As Byte = 9
            Private _currentChannelSearch As ChannelSearchOperation
            ''' <summary>
            ''' Set by the OpenChannel error handler when SuppressChannelErrors is on; once set,
            ''' MoveNext ends the search at once, skipping the remaining channels, the current
            ''' channel search and the CloseMux.
            ''' </summary>
            Private _channelErrorFound As Boolean

            Public Sub New(owner As SerialDiscovery, fastSearch As Boolean, bank As Byte, progress As ProgressData, output As IObserver(Of ProgressData))
                _owner = owner
                _fastSearch = fastSearch
                _bank = bank
                _progress = progress
                _output = output
            End Sub


            Private Sub Dispose(disposing As Boolean)
                If Not _disposed Then
                    If disposing AndAlso _currentChannelSearch IsNot Nothing Then
                        _currentChannelSearch.Dispose()
                    End If
                End If
                _disposed = True
            End Sub


            Public Sub Dispose() Implements IDisposable.Dispose
                Me.Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            ''' <summary>
            ''' Read by the OpenChannel error handler only when a command fails, so setting it after
            ''' construction but before the run is enough.
            ''' </summary>
            Public Property SuppressChannelErrors As Boolean

            Public ReadOnly Property Current As OperationCommand Implements System.Collections.Generic.IEnumerator(Of OperationCommand).Current
                Get
                    Return Me._current
                End Get
            End Property

            Private ReadOnly Property AsCurrent() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property


            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                'At the end of the hub search process we turn the mux off.
                If _channelErrorFound OrElse (_currentChannel >= MaxChannel AndAlso _currentChannelSearch Is Nothing) Then
                    Return False
                End If

                If _currentChannelSearch IsNot Nothing Then
                    If _currentChannelSearch.MoveNext() Then
                        _current = _currentChannelSearch.Current
                        Return True
                    Else
                        _currentChannelSearch.Dispose()
                        _currentChannelSearch = Nothing

                        If _currentChannel >= MaxChannel Then
                            _current = New OperationCommand(BankBoardCommand.CloseMux(_bank), 100, _progress.FormatMessage("Closing {0} bank {1}."))
                            Return True
                        End If
                    End If
                End If

                _currentChannel += CByte(1)

                Dim channelProgress = _progress.WithChannel(_currentChannel)
                ' Progress is 100 * channel \ 10, e.g. 10 for channel 1. The handler returns False
                ' unless SuppressChannelErrors is on, in which case it flags the error and returns
                ' True.
                _current = New OperationCommand(BankBoardCommand.OpenChannel(_bank, _currentChannel), 100 * _currentChannel \ (MaxChannel + 1), channelProgress.FormatMessage("Opening {0} bank {1} channel {2}."), Function(ex)
                                                                                                                                                                                       If SuppressChannelErrors Then
                                                                                                                                                                                           _channelErrorFound = True
                                                                                                                                                                                           Return True
                                                                                                                                                                                       End If
                                                                                                                                                                                       Return False
                                                                                                                                                                                   End Function)
                ' Each channel gets its own ChannelSearchOperation sharing the output; with
                ' _fastSearch True it polls address 1 only, otherwise addresses 1 to 16.
                _currentChannelSearch = New ChannelSearchOperation(_owner, _fastSearch, channelProgress, _output)

                Return True

            End Function


            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _channelErrorFound = False
                _currentChannel = 0
                If _currentChannelSearch IsNot Nothing Then
                    _currentChannelSearch.Dispose()
                    _currentChannelSearch = Nothing
                End If
            End Sub


            ''' <summary>
            ''' Completes output when the bank search runs as a top-level operation; nested inside a
            ''' hub search, this is not called.
            ''' </summary>
            Public Sub OnCompleted(e As System.ComponentModel.AsyncCompletedEventArgs) Implements ISerialOperation.OnCompleted
                _owner.CancelAsync()
                _output.OnCompleted()
            End Sub

            Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements ISerialOperation.OnProgressChanged
                _owner.OnProgressChanged(e)
            End Sub

            Public Sub ProcessResponse(command() As [Byte], response() As [Byte]) Implements ISerialOperation.ProcessResponse
                ' Nested in HubSearchOperation, five-byte responses are caught by the hub first,
                ' so this branch acts only for a top-level bank search.
                If response.Length = 5 Then
                    'If this is a "confirm x" response...
                    If response(1) = &HF1 Then
                        ' Forcing MaxChannel ends the channel loop after the current channel
                        ' search, then the bank is closed.
                        _currentChannel = MaxChannel
                    End If

                ElseIf _currentChannelSearch IsNot Nothing Then
                    _currentChannelSearch.ProcessResponse(command, response)
                End If
            End Sub


        End Class

        ''' <summary>
        ''' Polls consecutive display addresses on the path currently open and emits a ProgressData
        ''' for each address that answers the poll.
        ''' </summary>
        Private NotInheritable Class ChannelSearchOperation
            Implements ISerialOperation

            Private ReadOnly _owner As SerialDiscovery
            Private ReadOnly _maxAddress As Byte
            Private ReadOnly _progress As ProgressData
            Private ReadOnly _output As IObserver(Of ProgressData)

            Private _current As OperationCommand

            Private _currentAddress As Byte

            Public Sub New(owner As SerialDiscovery, fastSearch As Boolean, progress As ProgressData, output As IObserver(Of ProgressData))
                _owner = owner

                ' fastSearch limits the poll to address 1; otherwise addresses 1 to 16 are polled.
                If fastSearch Then
                    _maxAddress = 1
                Else
                    _maxAddress = 16
                End If

                _progress = progress
                _output = output
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub


            Public ReadOnly Property Current As OperationCommand Implements System.Collections.Generic.IEnumerator(Of OperationCommand).Current
                Get
                    Return Me._current
                End Get
            End Property

            Private ReadOnly Property AsCurrent() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' After the last address the sequence ends; Reset sets the address back to 0 so
                ' polling restarts at 1.
                If _currentAddress >= _maxAddress Then
                    Return False
                End If

                _currentAddress += CByte(1)
                Dim builder = New SerialDisplayCommandBuilder(_currentAddress) 'We can use a single builder because we're performing one command at a time.
                Dim statusCommand = builder.ResetStatus()
                ' Sets the shared transceiver's timeout to the poll command's timeout before the
                ' command is handed out, so the wait applies to this poll; it stays set for the
                ' commands that follow.
                _owner.Timeout = statusCommand.Timeout
                ' Progress is 100 * (address - 1) \ max: with 16 addresses, address 5 gives 25 and
                ' address 16 gives 93; with a single address it is 0.
                _current = New OperationCommand(statusCommand.Data, 100 * (_currentAddress - 1) \ _maxAddress, _progress.WithAddress(_currentAddress).FormatMessage("Querying {0} bank {1} channel {2} address {3}."), Function(ex) True)

                Return True
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _currentAddress = 0
            End Sub

            Public Sub OnCompleted(e As System.ComponentModel.AsyncCompletedEventArgs) Implements ISerialOperation.OnCompleted
                _owner.CancelAsync()
                _output.OnCompleted()
            End Sub

            Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements ISerialOperation.OnProgressChanged
                _owner.OnProgressChanged(e)
            End Sub

            ''' <summary>
            ''' Only a response matching both bytes produces a result; any other response is
            ''' ignored, so an address that does not answer yields nothing.
            ''' </summary>
            Public Sub ProcessResponse(command() As [Byte], response() As [Byte]) Implements ISerialOperation.ProcessResponse
                'Was this a poll for a "status" command?
                If command(4) = &H1A AndAlso response(4) = &H12 Then
                    ' The answer is attributed to _currentAddress, which matches because only one
                    ' command is outstanding at a time.
                    _output.OnNext(_progress.WithAddress(_currentAddress))
                End If
            End Sub

        End Class

#End Region

    End Class

End Namespace
