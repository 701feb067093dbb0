Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.IO.Ports
Imports System.Reactive.Linq
Imports System.Text
Imports System.Threading
Imports ZenroRo.Serial
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Targets

    ''' <summary>
    ''' The service's test of a serial target: round after round the target's hub and bank channels
    ''' are opened and the display is asked for its status and current parameters. The packets of
    ''' each link are counted, and the counts are reported after every round until the test is
    ''' stopped.
    ''' </summary>
    <Export(GetType(ITargetTester))>
    <ExportMetadata("Type", SerialTargetInfo.TargetTypeName)>
    Public NotInheritable Class SerialTargetTester
        Implements ITargetTester

        Public Function Execute(targetInfo As Object, port As Object) As IObservable(Of TestStatusEventArgs) Implements ITargetTester.Execute
            Dim info = DirectCast(targetInfo, SerialTargetInfo)
            Dim serialPort = DirectCast(port, SerialPort)
            Return Observable.Create(Of TestStatusEventArgs)(
                Function(observer As IObserver(Of TestStatusEventArgs))
                    Dim transceiver As New TestTransceiver(serialPort)
                    transceiver.Start(New TestOperation(transceiver, info, observer))
                    Return transceiver
                End Function)
        End Function

        Private NotInheritable Class TestTransceiver
            Inherits SerialDisplayTransceiver

            Public Sub New(port As SerialPort)
                MyBase.New(port)
                AddHandler DirectCast(Receiver, BankBoardReceiver).BadDataReceived, Sub(sender, e) RaiseEvent BadPacket(Me, EventArgs.Empty)
            End Sub

            Public Event BadPacket As EventHandler

            Public Sub Start(operation As ISerialOperation)
                PerformAsyncOperation(operation)
            End Sub
        End Class

        Private NotInheritable Class TestOperation
            Inherits LinkTest
            Implements ISerialOperation

            Private ReadOnly _target As SerialTargetInfo

            Public Sub New(owner As TestTransceiver, target As SerialTargetInfo, observer As IObserver(Of TestStatusEventArgs))
                MyBase.New(observer)
                _target = target
                AddHandler owner.BadPacket, Sub(sender, e) CountBadPacket()
            End Sub

            Protected Overrides Function CreateRound() As IEnumerable(Of Tuple(Of Byte(), Integer))
                Dim round As New List(Of Tuple(Of Byte(), Integer))
                Dim hub = _target.Network IsNot Nothing AndAlso _target.Network.IsHub
                If hub Then round.Add(Tuple.Create(BankBoardCommand.OpenChannel(BankBoardCommand.HubBank, CByte(_target.Bank)), HubLink))
                If _target.Bank <> 0 Then round.Add(Tuple.Create(BankBoardCommand.OpenChannel(CByte(If(hub, 1, _target.Bank)), CByte(_target.Channel)), BankLink))
                Dim builder As New SerialDisplayCommandBuilder(CByte(_target.Address))
                round.Add(Tuple.Create(builder.RequestStatus(), DisplayLink))
                round.Add(Tuple.Create(builder.GetCurrentParams(), DisplayLink))
                Return round
            End Function

            Protected Overrides Function CreateStatus(message As String) As TestStatusEventArgs
                Return New SerialTestStatusEventArgs(message, Counts(HubLink), Counts(BankLink), Counts(DisplayLink), Executable, Collection)
            End Function

            Public Sub ProcessResponse(command() As Byte, response() As Byte) Implements ISerialOperation.ProcessResponse
                ' Display replies carry their text from byte 7 to the checksum.
                CountResponse(command.Length > 5 AndAlso command(4) = CommandByte.GetParams, response, 7)
            End Sub

            Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements ISerialOperation.OnProgressChanged
            End Sub

            Public Sub OnCompleted(e As AsyncCompletedEventArgs) Implements ISerialOperation.OnCompleted
                Complete(e)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' The service's test of an Ethernet target: after the SSH connection (whose steps are reported
    ''' as they happen) the display is asked, round after round, for its status, current parameters
    ''' and IP information.
    ''' </summary>
    <Export(GetType(ITargetTester))>
    <ExportMetadata("Type", SshNetTargetInfo.TargetTypeName)>
    Public NotInheritable Class SshNetTargetTester
        Implements ITargetTester

        Public Function Execute(targetInfo As Object, port As Object) As IObservable(Of TestStatusEventArgs) Implements ITargetTester.Execute
            Dim info = DirectCast(targetInfo, SshNetTargetInfo)
            Dim network = DirectCast(port, SshNetwork)
            Return Observable.Create(Of TestStatusEventArgs)(
                Function(observer As IObserver(Of TestStatusEventArgs))
                    Dim transceiver As New TestTransceiver(network, info)
                    AddHandler transceiver.TestStatusReceived, Sub(sender, e) observer.OnNext(e)
                    transceiver.Start(New TestOperation(transceiver, info, observer))
                    Return transceiver
                End Function)
        End Function

        Private NotInheritable Class TestTransceiver
            Inherits EthernetSshDisplayTransceiver

            Public Sub New(network As SshNetwork, target As SshNetTargetInfo)
                MyBase.New(network, target, True)
                AddHandler Receiver.BadDataReceived, Sub(sender, e) RaiseEvent BadPacket(Me, EventArgs.Empty)
            End Sub

            Public Event BadPacket As EventHandler

            Public Sub Start(operation As IEthernetSshOperation)
                PerformAsyncOperation(operation)
            End Sub
        End Class

        Private NotInheritable Class TestOperation
            Inherits LinkTest
            Implements IEthernetSshOperation

            Private ReadOnly _target As SshNetTargetInfo
            Private _ipInfo As String

            Public Sub New(owner As TestTransceiver, target As SshNetTargetInfo, observer As IObserver(Of TestStatusEventArgs))
                MyBase.New(observer)
                _target = target
                AddHandler owner.BadPacket, Sub(sender, e) CountBadPacket()
            End Sub

            Protected Overrides Function CreateRound() As IEnumerable(Of Tuple(Of Byte(), Integer))
                Dim builder As New SshNetDisplayCommandBuilder(CByte(_target.Address))
                Return {Tuple.Create(builder.RequestStatus(), DisplayLink),
                        Tuple.Create(builder.GetCurrentParams(), DisplayLink),
                        Tuple.Create(builder.GetIPInfo(), DisplayLink)}
            End Function

            Protected Overrides Function CreateStatus(message As String) As TestStatusEventArgs
                Return New SshNetTestStatusEventArgs(message, Counts(HubLink), Counts(BankLink), Counts(DisplayLink), Executable, Collection, _ipInfo)
            End Function

            Public Sub ProcessResponse(command() As Byte, response() As Byte) Implements IEthernetSshOperation.ProcessResponse
                ' Display replies carry their text from byte 10 to the checksum.
                CountResponse(command(7) = CommandByte.GetParams, response, 10)
                If command(7) = &HA Then _ipInfo = Encoding.ASCII.GetString(response, 10, response.Length - 11)
            End Sub

            Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements IProgress(Of ProgressMessageEventArgs).OnProgressChanged
            End Sub

            Public Sub OnCompleted(e As AsyncCompletedEventArgs) Implements IEthernetSshOperation.OnCompleted
                Complete(e)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' The rounds of a target test: each command of a round belongs to one link, whose packets are
    ''' counted as sent, answered (good), garbled (bad) or unanswered (missed).
    ''' </summary>
    Friend MustInherit Class LinkTest
        Implements IEnumerator(Of OperationCommand)

        Protected Const HubLink As Integer = 0
        Protected Const BankLink As Integer = 1
        Protected Const DisplayLink As Integer = 2
        Private Const RoundPause As Integer = 1000

        Private ReadOnly _observer As IObserver(Of TestStatusEventArgs)
        Private ReadOnly _counts(2) As PacketCounts
        Private _round As IEnumerator(Of Tuple(Of Byte(), Integer))
        Private _current As OperationCommand
        Private _link As Integer
        Private _rounds As Integer

        Protected Sub New(observer As IObserver(Of TestStatusEventArgs))
            _observer = observer
        End Sub

        Protected ReadOnly Property Counts(link As Integer) As PacketCounts
            Get
                Return _counts(link)
            End Get
        End Property

        Protected Property Executable As String
        Protected Property Collection As String

        Protected MustOverride Function CreateRound() As IEnumerable(Of Tuple(Of Byte(), Integer))
        Protected MustOverride Function CreateStatus(message As String) As TestStatusEventArgs

        Public ReadOnly Property Current As OperationCommand Implements IEnumerator(Of OperationCommand).Current
            Get
                Return _current
            End Get
        End Property

        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return _current
            End Get
        End Property

        ''' <summary>
        ''' Never ends by itself: the test runs until the transceiver is cancelled or disposed.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _round Is Nothing OrElse Not _round.MoveNext() Then
                If _round IsNot Nothing Then
                    _rounds += 1
                    _observer.OnNext(CreateStatus(String.Format(Globalization.CultureInfo.InvariantCulture, "Test round {0} done.", _rounds)))
                    Thread.Sleep(RoundPause)
                End If
                _round = CreateRound().GetEnumerator()
                _round.MoveNext()
            End If
            Dim link = _round.Current.Item2
            _link = link
            _counts(link).Sent += 1
            _current = New OperationCommand(_round.Current.Item1, 0, "Testing",
                                            Function(ex)
                                                _counts(link).Missed += 1
                                                Return True
                                            End Function)
            Return True
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _round = Nothing
        End Sub

        Protected Sub CountBadPacket()
            _counts(_link).Bad += 1
        End Sub

        ''' <summary>
        ''' A reply to the current parameters holds "executable;configuration".
        ''' </summary>
        Protected Sub CountResponse(isParams As Boolean, response As Byte(), textStart As Integer)
            _counts(_link).Good += 1
            If isParams Then
                Dim parts = Encoding.ASCII.GetString(response, textStart, response.Length - textStart - 1).Split(";"c)
                Executable = parts(0)
                If parts.Length > 1 Then Collection = parts(1)
            End If
        End Sub

        Protected Sub Complete(e As AsyncCompletedEventArgs)
            If e.Error IsNot Nothing Then
                _observer.OnError(e.Error)
            Else
                _observer.OnCompleted()
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
