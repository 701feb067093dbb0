Imports System.Threading

Namespace Serial
    ''' <summary>
    ''' Receiver used with fixed length messages containing an optional header.  If a header specified, then
    ''' data is synchronized using the header, otherwise the receiver should be used with a serial port in
    ''' non-buffered mode.
    ''' </summary>
    ''' <remarks>
    ''' The <see cref="ProcessResponseByte"/> may be called with data asynchronously (The thread safety in this
    ''' class was written with asynchronous behavior in mind).
    ''' </remarks>
    Public Class HeaderFixedLengthReceiver
        Implements ISerialReceiver
        ''' <summary>
        ''' Header waits for a byte the validator accepts. Data fills the remaining slots of the
        ''' fixed-size buffer, starting at index 1.
        ''' </summary>
        Private Enum ReceiveState
            Header
            Data
        End Enum

        Private ReadOnly _lastIsChecksum As Boolean
        Private ReadOnly _headerValidator As Func(Of Byte, Boolean)
        Private state As ReceiveState
        Private dataIndex As Integer
        Private receiveData As Byte()
        Private receiveLock As Object = New Object()

        ''' <summary>
        ''' Creates a new <see cref="HeaderFixedLengthReceiver" /> instance, allowing all headers to be valid.
        ''' </summary>
        ''' <param name="length" type="System.Byte">Total number of bytes to receive.</param>
        Public Sub New(ByVal length As Byte)
            ' ValidateAll accepts every byte, so the first byte received starts a frame and
            ' framing never resynchronizes on its own.
            Me.New(length, ValidateAll(), False)
        End Sub

        ''' <summary>
        ''' Creates a new <see cref="HeaderFixedLengthReceiver" /> instance, with the specified header.
        ''' </summary>
        ''' <param name="length" type="System.Byte">Total number of bytes to receive.</param>
        ''' <param name="header" type="System.Byte">Header to begin the message with.</param>
        Public Sub New(ByVal length As Byte, ByVal header As Byte)
            Me.New(length, ValidateIsEqual(header), False)
        End Sub

        Public Sub New(ByVal length As Byte, ByVal headerValidator As Func(Of Byte, Boolean))
            Me.New(length, headerValidator, False)
        End Sub

        ''' <summary>
        ''' Creates a new <see cref="HeaderFixedLengthReceiver" /> instance, with a target length and header.
        ''' Last byte is optionally a checksum.
        ''' </summary>
        ''' <param name="length" type="System.Byte">Total number of bytes to receive.</param>
        ''' <param name="header" type="System.Byte">Header to begin the message with.</param>
        ''' <param name="lastIsChecksum" type="System.Boolean">Whether the last byte of the message is a checksum byte.</param>
        Public Sub New(ByVal length As Byte, ByVal header As Byte, ByVal lastIsChecksum As Boolean)
            Me.New(length, ValidateIsEqual(header), lastIsChecksum)
        End Sub

        Public Sub New(ByVal length As Byte, ByVal headerValidator As Func(Of Byte, Boolean), ByVal lastIsChecksum As Boolean)
            ' Slot 0 holds the header and Data always writes from index 1. A one-byte buffer would
            ' therefore overflow on the first data byte.
            If length < 2 Then
                Throw New ArgumentOutOfRangeException("length", "Packet length must be at least 2.")
            End If

            If headerValidator Is Nothing Then
                Throw New ArgumentNullException("headerValidator")
            End If

            ' The buffer holds the whole frame, header included. For example, length 8 gives
            ' indices 0 to 7, which means a header plus 7 data bytes.
            receiveData = New Byte(length - 1) {}
            _headerValidator = headerValidator
            _lastIsChecksum = lastIsChecksum
        End Sub

        ''' <summary>
        ''' Whether the last byte transmitted is a checksum byte.
        ''' </summary>
        Public ReadOnly Property LastIsChecksum() As Boolean
            Get
                Return _lastIsChecksum
            End Get
        End Property

        ''' <summary>
        ''' Property to access the header validator of the receiver.
        ''' </summary>
        Public ReadOnly Property HeaderValidator() As Func(Of Byte, Boolean)
            Get
                Return _headerValidator
            End Get
        End Property

        Private Shared Function ValidateIsEqual(ByVal header As Byte) As Func(Of Byte, Boolean)
            Return Function(item) item = header
        End Function

        Private Shared Function ValidateAll() As Func(Of Byte, Boolean)
            Return Function(item) True
        End Function

        ''' <summary>
        ''' Correctly received response
        ''' </summary>
        Public Function GetResponseData() As Byte() Implements ISerialReceiver.GetResponseData
            SyncLock receiveLock
                ' The internal buffer is reused for every frame, so callers get a copy taken under
                ' the lock. A call made mid-frame returns a mix of old and new bytes.
                Dim data As Byte() = New Byte(receiveData.Length - 1) {}

                Array.Copy(receiveData, data, receiveData.Length)

                Return data
            End SyncLock
        End Function

        ''' <summary>
        ''' Processes the given response byte.
        ''' </summary>
        ''' <param name="input"></param>
        ''' <returns>
        ''' True if message appears complete, and the data should be checked.
        ''' </returns>
        Public Function ProcessResponseByte(ByVal input As Byte) As Boolean Implements ISerialReceiver.ProcessResponseByte
            SyncLock receiveLock
                Select Case state
                    Case ReceiveState.Header
                        ' Bytes the validator rejects are dropped while searching for a header.
                        If HeaderValidator(input) Then
                            state = ReceiveState.Data
                            receiveData(0) = input
                            dataIndex = 1
                        End If

                        Exit Select
                    Case ReceiveState.Data
                        receiveData(dataIndex) = input
                        dataIndex += 1

                        ' For example, with length 5 the header fills index 0 and this fires on
                        ' the fourth byte after it, when dataIndex reaches 5.
                        If dataIndex >= receiveData.Length Then
                            ' Going back to Header happens before validation, so the next byte
                            ' starts a new header search whether or not the checksum passes.
                            state = ReceiveState.Header

                            ' Without a checksum, every complete frame reports True. A failed
                            ' checksum returns False, but its bytes stay in the buffer until the
                            ' next frame overwrites them.
                            Return Not LastIsChecksum OrElse ChecksumHelper.ValidateChecksum(receiveData)
                        End If

                        Return False
                End Select
            End SyncLock

            Return False
        End Function

        ''' <summary>
        ''' Clears the buffer to zeros and forces the next frame to begin with a fresh header match.
        ''' </summary>
        Public Sub Reset() Implements ISerialReceiver.Reset
            SyncLock receiveLock
                state = ReceiveState.Header
                dataIndex = 0

                Array.Clear(receiveData, 0, receiveData.Length)
            End SyncLock
        End Sub
    End Class
End Namespace
