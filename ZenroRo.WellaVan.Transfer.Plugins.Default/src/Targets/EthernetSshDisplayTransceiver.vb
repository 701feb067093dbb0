' Specializes the SSH Ethernet transceiver for display targets by installing an EpiDisplayReceiver
' and a ten-try limit. It overrides the hooks that judge replies to commands and that handle data
' arriving on its own. A reply is matched to its command by comparing fixed header bytes, and a
' status byte outside the accepted pair is raised as SerialCommandFailedException. A serializable
' InvalidChannelException carries a bank and channel number through serialization.
Imports System.Runtime.Serialization
Imports ZenroRo.Extensions

Namespace Targets
    Public MustInherit Class EthernetSshDisplayTransceiver
        Inherits EthernetSshTransceiver

        Private _allowInvalidChannel As Boolean
        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")

        ''' <summary>
        ''' Both constructors set the same receiver and try count after the base constructor runs,
        ''' so a change to one must be mirrored in the other.
        ''' </summary>
        Protected Sub New(ipAddress As String, port As Integer, handleReceive As Boolean)
            MyBase.New(ipAddress, port, handleReceive)
            Receiver = New EpiDisplayReceiver
            MaxTries = 10
        End Sub

        Public Sub New(sNetwork As SshNetwork, sTarget As SshNetTargetInfo, handleReceive As Boolean)
            MyBase.New(sNetwork, sTarget, handleReceive, True)

            Receiver = New EpiDisplayReceiver
            MaxTries = 10
        End Sub

        Public Property AllowInvalidChannel() As Boolean
            Get
                Return _allowInvalidChannel
            End Get
            Set(ByVal value As Boolean)
                _allowInvalidChannel = value
            End Set
        End Property

        ''' <summary>
        ''' OperationTimeout and OperationMaxTries expose the base Timeout and MaxTries under public
        ''' names; setting OperationMaxTries after construction replaces the default of ten.
        ''' </summary>
        Public Property OperationTimeout As Integer
            Get
                Return Timeout
            End Get
            Set(value As Integer)
                Timeout = value
            End Set
        End Property

        Public Property OperationMaxTries As Integer
            Get
                Return MaxTries
            End Get
            Set(value As Integer)
                MaxTries = value
            End Set
        End Property

        Protected Overrides Function CheckResponse(command As Byte(), response As Byte()) As Boolean
            Return CheckDisplayResponse(command, response)
        End Function

        ''' <summary>
        ''' Unsolicited data is only logged as a hex warning; nothing is raised or returned.
        ''' </summary>
        Protected Overrides Sub ProcessIncoming(response As Byte())
            _trace.TraceEvent(TraceEventType.Warning, 0, "Unexpected EthernetDisplayTransceiver data received: " & response.ToHexString())
        End Sub

        ''' <summary>
        ''' False means the reply doesn't match this command, while an unaccepted status throws
        ''' instead. The command needs at least 8 bytes and the response at least 10, or indexing
        ''' throws IndexOutOfRangeException.
        ''' </summary>
        Private Shared Function CheckDisplayResponse(command As Byte(), response As Byte()) As Boolean
            If command(6) <> response(6) Then
                Return False
            ElseIf response(7) <> 18 OrElse response(8) <> command(7) Then
                Return False
            Else
                Select Case response(9)
                    Case 50, 51
                        Return True
                    Case Else
                        ' Response byte 5 goes in as the first argument. The text is the ASCII of
                        ' the bytes from index 7 up to the last byte, which is excluded; for a
                        ' 12-byte response that is indices 7 to 10.
                        Throw New SerialCommandFailedException(response(5), System.Text.Encoding.ASCII.GetString(response, 7, response.Length - 8))
                End Select
            End If
        End Function
    End Class

    <Serializable>
    Public NotInheritable Class InvalidChannelException
        Inherits Exception

        Private Const DefaultMessage As String = "Invalid channel opened."

        Private ReadOnly _bank As Integer
        Private ReadOnly _channel As Integer

        Public Sub New(bank As Integer, channel As Integer)
            Me.New(bank, channel, DefaultMessage)
        End Sub

        Public Sub New(bank As Integer, channel As Integer, innerException As Exception)
            Me.New(bank, channel, DefaultMessage, innerException)
        End Sub

        Public Sub New(bank As Integer, channel As Integer, message As String)
            MyBase.New(message)
            _bank = bank
            _channel = channel
        End Sub

        Public Sub New(bank As Integer, channel As Integer, message As String, innerException As Exception)
            MyBase.New(message, innerException)
            _bank = bank
            _channel = channel
        End Sub

        ''' <summary>
        ''' Reads back what GetObjectData stored, so the "Bank" and "Channel" keys must stay
        ''' identical in both methods.
        ''' </summary>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
            _bank = info.GetInt32("Bank")
            _channel = info.GetInt32("Channel")
        End Sub

        Public ReadOnly Property Bank As Integer
            Get
                Return _bank
            End Get
        End Property

        Public ReadOnly Property Channel As Integer
            Get
                Return _channel
            End Get
        End Property

        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
            info.AddValue("Bank", _bank)
            info.AddValue("Channel", _channel)
        End Sub
    End Class
End Namespace
