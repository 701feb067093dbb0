' Adapts a Socket to IProtocolIO, creating a fresh socket from the supplied factory on every Open
' and connecting it to the configured endpoint. Received data flows through a BehaviorSubject
' holding the current socket's byte stream; DataReceived switches to whichever stream is latest,
' so a subscriber taken before Open, or across reopenings, receives from the newest connection.
' Failures of open, close and status queries surface as ProtocolOperationException.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Reactive.Subjects

Namespace Communication

    ''' <summary>The IProtocolIO implementation for sockets.</summary>
    ''' <remarks><para>This class has not been actually tested. Surely still need fixes. Pay attention.</para></remarks>
    Public Class SocketIO
        Implements IProtocolIO

        Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

        Private ReadOnly _socketFactory As Func(Of Socket)
        Private _socket As Socket
        Private _endPoint As EndPoint

        ''' <summary>
        ''' Starts with a never-ending stream, so subscribers that arrive before the first Open get
        ''' neither data nor completion.
        ''' </summary>
        Private ReadOnly _socketDataReceived As New BehaviorSubject(Of IObservable(Of Byte))(Observable.Never(Of Byte)())

#Region "Costructors"

        ''' <summary>
        ''' Leaves the endpoint unset; it must be assigned through EndPoint before Open, since
        ''' connecting with no endpoint fails and is reported as an open failure.
        ''' </summary>
        Public Sub New(socketFactory As Func(Of Socket))
            If socketFactory Is Nothing Then Throw New ArgumentNullException("socketFactory")

            _socketFactory = socketFactory
        End Sub

        Public Sub New(socketFactory As Func(Of Socket), endPoint As EndPoint)
            Me.New(socketFactory)
            If endPoint Is Nothing Then Throw New ArgumentNullException("endPoint")

            _endPoint = endPoint
        End Sub

        ' IDisposable
        Protected Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _socket IsNot Nothing Then _socket.Dispose()
                    If _socketDataReceived IsNot Nothing Then _socketDataReceived.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

        Public Property EndPoint As EndPoint
            Get
                Return _endPoint
            End Get
            Set(value As EndPoint)
                If value Is Nothing Then Throw New ArgumentNullException("value")

                _endPoint = value
            End Set
        End Property

        Public ReadOnly Property IsOpen As Boolean Implements IProtocolIO.IsOpen
            Get
                ' No socket exists before the first Open or after Close, which reads as closed.
                If _socket Is Nothing Then Return False

                Try
                    Return _socket.Connected
                Catch ex As Exception
                    Throw New ProtocolOperationException("Could not query the socket status.", ex)
                End Try
            End Get
        End Property

        Public Sub Open() Implements IProtocolIO.Open
            ' Any previous socket is disposed first, so reopening never keeps two sockets alive.
            If _socket IsNot Nothing Then _socket.Dispose()
            Try
                _socket = _socketFactory()
                _socket.Connect(_endPoint)
                ' Publishing the new stream makes every DataReceived subscriber switch to this
                ' socket; each received buffer is flattened into single bytes.
                _socketDataReceived.OnNext(_socket.ReceiveUntilCompleted(SocketFlags.None).SelectMany(Function(buffer) buffer, Function(buffer, b) b))
            Catch ex As Exception
                Throw New ProtocolOperationException("Could not open the socket.", ex)
            End Try
        End Sub

        Public Sub Close() Implements IProtocolIO.Close
            Try
                _socket.Shutdown(SocketShutdown.Both)
                _socket.Disconnect(False)
            Catch ex As Exception
                Throw New ProtocolOperationException("Could not close the socket.", ex)
            End Try

            ' Disposal and reset run only after shutdown and disconnect succeed; if either throws,
            ' the socket stays assigned and IsOpen keeps querying it.
            _socket.Dispose()
            _socket = Nothing
        End Sub

        Public ReadOnly Property DataReceived As IObservable(Of Byte) Implements IProtocolIO.DataReceived
            Get
                Return _socketDataReceived.Switch()
            End Get
        End Property

        Public Sub Write(buffer() As Byte) Implements IProtocolIO.Write
            _socket.Send(buffer)
        End Sub

    End Class

End Namespace
