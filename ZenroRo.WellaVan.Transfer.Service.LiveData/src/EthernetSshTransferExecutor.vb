' Sends a Live Data task's display content to an SSH/Ethernet display target. ExecuteSpecific
' wraps a LiveDataTransceiver in Observable.Using, so the transceiver is disposed when the
' returned sequence ends or the subscriber unsubscribes. Send parses the task's DisplayData as XML
' and turns each LineN element into packets through the command builder. A stateless display
' operation sends the packets and reports progress to the subscriber.
Imports System.Globalization
Imports System.Reactive.Linq
Imports System.Xml
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Extensions
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.Serial

''' <summary>
''' Handles the execution of Live Data networks (Ethernet/SSH).
''' </summary>
<TransferExecutor("Live Data", "Ethernet", 10)>
Public NotInheritable Class EthernetSshTransferExecutor
    Inherits TransferExecutor(Of LiveDataTaskInfo, SshNetTargetInfo, SshNetwork)

    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Transfer.LiveData")

    Private NotInheritable Class LiveDataTransceiver
        Inherits EthernetSshDisplayTransceiver

        Private ReadOnly _target As SshNetTargetInfo

        Public Sub New(ByVal port As SshNetwork, ByVal target As SshNetTargetInfo)
            MyBase.New(port, target, True)
            _target = target
        End Sub

        Public Function Send(ByVal taskInfo As LiveDataTaskInfo) As IObservable(Of TargetProgressEventArgs)
            If taskInfo Is Nothing Then
                Throw New ArgumentNullException("taskInfo")
            ElseIf String.IsNullOrWhiteSpace(taskInfo.DisplayData) Then
                _trace.TraceEvent(TraceEventType.Warning, 0, "No display data found from Live Data task.")
                ' Blank display data is not an error: the sequence completes at once and nothing
                ' is sent.
                Return Observable.Empty(Of TargetProgressEventArgs)()
            End If

            Dim data As XElement

            Try
                data = XElement.Parse(taskInfo.DisplayData)
            Catch xmlExc As XmlException
                _trace.TraceEvent(TraceEventType.[Error], 0, "An error ocurred while parsing the Live Data.")
                ' The parse failure is delivered to subscribers as an OnError rather than thrown
                ' from Send.
                Return Observable.Throw(Of TargetProgressEventArgs)(xmlExc)
            End Try

            _trace.TraceEvent(TraceEventType.Information, 0, "Found {0} lines for task.", data.Elements.Count)

            Dim commandBuilder = New SshNetDisplayCommandBuilder(CType(_target.Address, Byte))

            '   We want all the elements between 1 and 18 inclusive, with the exception of 9.
            '   If we blank number 9 then apparently the devices has no idea what to do, so we 
            '   force it to come after 8.
            Dim allPackets = From lineNumber In Enumerable.Range(1, 18).Where(Function(l) l <> 9).EndWith(9)
                             Let elem = data.Element("Line" & lineNumber.ToString(CultureInfo.InvariantCulture))
                             Where lineNumber = 9 OrElse elem IsNot Nothing
                             Let packets = commandBuilder.LiveData(CType(lineNumber, Byte), GetElementString(elem)).ToList

            ' Flattens the packets of every line into one ordered list, keeping each packet's
            ' zero-based index within its line and that line's packet count for the progress
            ' message.
            Dim packetList = allPackets.SelectMany(Function(p) p.packets.Select(Function(packet, packetIndex) New With {
                                .LineNumber = p.lineNumber,
                                .PacketNumber = packetIndex,
                                .PacketCount = p.packets.Count,
                                .Packet = packet
                              })).ToList

            ' Progress is 100 * i \ total with integer division, so it counts up from zero and
            ' never reaches 100. For example, four packets report 0, 25, 50 and 75.
            Dim commandList = packetList.Select(Function(p, i) New OperationCommand(p.Packet, (100 * i \ packetList.Count), String.Format(CultureInfo.InvariantCulture, "Sending line {0} packet {1} of {2}.", p.LineNumber, p.PacketNumber + 1, p.PacketCount))).ToList

            Return Observable.Create(Of TargetProgressEventArgs)(Function(observer)
                                                                     Dim mainToken = New System.Reactive.Disposables.CancellationDisposable()
                                                                     ' Timeout is set on the transceiver at each
                                                                     ' subscription, before the operation is created and
                                                                     ' started.
                                                                     Timeout = 1500
                                                                     Dim packetOperation = New StatelessEthernetSshDisplayOperation(_target, Me, mainToken.Token, observer, commandList)

                                                                     PerformAsyncOperation(packetOperation)
                                                                     ' Disposing the subscription cancels the token
                                                                     ' handed to the operation and disposes the
                                                                     ' operation, which stops any further packets.
                                                                     Return New System.Reactive.Disposables.CompositeDisposable(mainToken, packetOperation)
                                                                 End Function)
        End Function

        Private Shared Function GetElementString(ByVal element As XElement) As String
            If element Is Nothing Then Return String.Empty

            Using reader = element.CreateReader
                reader.MoveToContent()
                Return reader.ReadInnerXml
            End Using
        End Function
    End Class

    Protected Overrides Function ExecuteSpecific(ByVal taskInfo As LiveDataTaskInfo, ByVal targetInfo As SshNetTargetInfo, ByVal targetPort As SshNetwork, ByVal fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
        _trace.TraceEvent(TraceEventType.Information, 0, "Requesting execution of {0} to {1} {2}.{3}.{4}", taskInfo.Collection.Name, targetInfo.IpAddr, targetInfo.MacAddr, targetInfo.Port, targetInfo.Address)
        ' Observable.Using creates the transceiver only on subscription and disposes it when the
        ' sequence terminates or is unsubscribed.
        Return Observable.Using(Function() New LiveDataTransceiver(targetPort, targetInfo),
                                Function(transceiver) transceiver.Send(taskInfo))
    End Function
End Class
