' Adapts a SerialPort to IProtocolIO: open, close and status queries pass through to the port and
' rethrow any failure as ProtocolOperationException with the original as inner exception, while
' writes go straight to the port. Incoming data becomes an observable of single bytes by hooking
' the port's DataReceived event, reading everything available at each notification and flattening
' it. Port name and baud rate are settable properties that forward to the port.
Imports System.IO.Ports
Imports System.Reactive
Imports System.Reactive.Linq

Namespace Communication

    ''' <summary>The IProtocolIO implementation for serial ports.</summary>
    ''' <remarks><para>This implementation supports operations of open, close and send. Differently, the receiving of data is performed passively with the <c>DataReceived</c> event that is available as an observable collection.</para></remarks>
    Public NotInheritable Class SerialPortIO
        Implements IProtocolIO

        Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

        Private ReadOnly _port As New SerialPort()
        Private ReadOnly _portDataReceived As IObservable(Of Byte)

#Region "Costructors"

        Public Sub New()
            Me.New(New SerialPort())
        End Sub

        Public Sub New(port As SerialPort)
            If port Is Nothing Then Throw New ArgumentNullException("port")

            _port = port
            ' Each subscription attaches its own handler to DataReceived and detaches it when
            ' disposed; only character notifications are kept, so Eof notifications are dropped,
            ' and each kept one reads the available bytes and emits them one by one in order.
            _portDataReceived = Observable _
                                    .FromEventPattern(Of SerialDataReceivedEventHandler, SerialDataReceivedEventArgs)( _
                                         Sub(h) AddHandler _port.DataReceived, h, _
                                         Sub(h) RemoveHandler _port.DataReceived, h) _
                                    .Where(Function(se) se.EventArgs.EventType = SerialData.Chars) _
                                    .SelectMany(Function(se) ReadPortBytes(), Function(se, b) b)

        End Sub

        ' IDisposable
        Protected Sub Dispose(disposing As Boolean)
            ' Guarded by disposedValue, so a second call does nothing; the port is disposed only
            ' when called with disposing True.
            If Not Me.disposedValue Then
                If disposing Then
                    If _port IsNot Nothing Then _port.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
            Dispose(True)
        End Sub

#End Region

        Public Property Port As String
            Get
                Return _port.PortName
            End Get
            Set(value As String)
                _port.PortName = value
            End Set
        End Property

        Public Property BaudRate As Integer
            Get
                Return _port.BaudRate
            End Get
            Set(value As Integer)
                _port.BaudRate = value
            End Set
        End Property

        Public ReadOnly Property IsOpen As Boolean Implements IProtocolIO.IsOpen
            Get
                Try
                    Return _port.IsOpen
                Catch ex As Exception
                    Throw New ProtocolOperationException("Could not query the serial port status.", ex)
                End Try
            End Get
        End Property

        Public Sub Open() Implements IProtocolIO.Open
            Try
                _port.Open()
            Catch ex As Exception
                Throw New ProtocolOperationException("Could not open the serial port.", ex)
            End Try
        End Sub

        Public Sub Close() Implements IProtocolIO.Close
            Try
                _port.Close()
            Catch ex As Exception
                Throw New ProtocolOperationException("Could not close the serial port.", ex)
            End Try
        End Sub

        Public ReadOnly Property DataReceived As IObservable(Of Byte) Implements IProtocolIO.DataReceived
            Get
                Return _portDataReceived
            End Get
        End Property

        Public Sub Write(buffer() As Byte) Implements IProtocolIO.Write
            _port.Write(buffer, 0, buffer.Length)
        End Sub

#Region "Port reader"

        Private Function ReadPortBytes() As Byte()
            ' Sized to the bytes buffered at this moment, but Read may return fewer; for example 8
            ' buffered and 5 read yields a 5-byte copy, so no unfilled zero bytes are emitted.
            Dim buffer(_port.BytesToRead - 1) As Byte
            Dim count = _port.Read(buffer, 0, buffer.Length)

            ' When the read fills the whole buffer it is returned as is, with no copy.
            If count = buffer.Length Then Return buffer

            Dim trimmed(count - 1) As Byte
            Array.Copy(buffer, trimmed, trimmed.Length)

            Return trimmed
        End Function

#End Region

    End Class

End Namespace
