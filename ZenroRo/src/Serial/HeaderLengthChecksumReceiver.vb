Imports System.Threading

Namespace Serial
    ''' <summary>
    ''' A configurable receiver that can support different sized messages and checksums, and can be synchronized by header.
    ''' If a header isn't specified, the data is not synchronized, and the receiver should be used in non-buffered mode
    ''' with the serial port.
    ''' </summary>
    ''' <remarks>
    ''' The <see cref="ProcessResponseByte"/> may be called with data asynchronously (The thread safety in this
    ''' class was written with asynchronous behavior in mind).
    ''' </remarks>
    Public Class HeaderLengthChecksumReceiver
        Implements ISerialReceiver

        ''' <summary>
        ''' Bytes move through Header, Length, Data and Checksum in that order. Data is skipped when
        ''' the declared length is 1.
        ''' </summary>
        Private Enum ReceiveState
            Header
            Length
            Data
            Checksum
        End Enum

        Private ReadOnly _minLength As Byte
        Private ReadOnly _maxLength As Byte
        Private ReadOnly _headerValidator As Func(Of Byte, Boolean)
        ''' <summary>
        ''' This field is not ReadOnly. The mode read when the checksum byte arrives is the one
        ''' applied to that frame.
        ''' </summary>
        Private _checksumMode As ChecksumMode
        Private state As ReceiveState
        Private receiveIndex As Integer
        Private receiveData As Byte()
        Private receiveLock As Object = New Object()
        Private header As Byte

        Public Sub New()
            ' Limits of 0 to 255 accept every nonzero length byte.
            Me.New(0, 255, ValidateAll())
        End Sub

        Public Sub New(ByVal header As Byte)
            Me.New(0, 255, ValidateIsEqual(header))
        End Sub

        Public Sub New(ByVal minLength As Byte, ByVal maxLength As Byte)
            Me.New(minLength, maxLength, ValidateAll())
        End Sub

        Public Sub New(ByVal minLength As Byte, ByVal maxLength As Byte, ByVal header As Byte)
            Me.New(minLength, maxLength, ValidateIsEqual(header))
        End Sub

        Public Sub New(ByVal minLength As Byte, ByVal maxLength As Byte, ByVal headerValidator As Func(Of Byte, Boolean))
            ' Equal limits are allowed and pin the frame to a single declared length.
            If minLength > maxLength Then
                Throw New ArgumentException("Minumum length must be less than or equal to maximum length.")
            End If

            If headerValidator Is Nothing Then
                Throw New ArgumentNullException("headerValidator")
            End If

            _minLength = minLength
            _maxLength = maxLength
            _headerValidator = headerValidator
        End Sub

        ''' <summary>
        ''' Minimum valid length.
        ''' </summary>
        Public ReadOnly Property MinLength() As Byte
            Get
                Return _minLength
            End Get
        End Property

        ''' <summary>
        ''' Maximum valid length.
        ''' </summary>
        Public ReadOnly Property MaxLength() As Byte
            Get
                Return _maxLength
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

        ''' <summary>
        ''' Current checksum mode.
        ''' </summary>
        Public Property ChecksumMode() As ChecksumMode
            Get
                Return _checksumMode
            End Get
            Set(ByVal value As ChecksumMode)
                _checksumMode = value
            End Set
        End Property

        Private Shared Function ValidateIsEqual(ByVal header As Byte) As Func(Of Byte, Boolean)
            Return Function(item) item = header
        End Function

        Private Shared Function ValidateAll() As Func(Of Byte, Boolean)
            Return Function(item) True
        End Function

        ''' <summary>
        ''' Latest received response
        ''' </summary>
        Public Function GetResponseData() As Byte() Implements ISerialReceiver.GetResponseData
            SyncLock receiveLock
                ' Before the first length byte arrives, and after Reset, there is no buffer, so an
                ' empty array is returned.
                If receiveData Is Nothing Then
                    Return New Byte() {}
                End If

                Dim data As Byte() = New Byte(receiveData.Length - 1) {}

                Array.Copy(receiveData, data, data.Length)

                Return data
            End SyncLock
        End Function

        ''' <summary>
        ''' Processes the given response byte.
        ''' </summary>
        ''' <param name="input"></param>
        ''' <returns>
        ''' True if message appears complete, and the data should be considered for validity.
        ''' </returns>
        Public Function ProcessResponseByte(ByVal input As Byte) As Boolean Implements ISerialReceiver.ProcessResponseByte
            SyncLock receiveLock
                Select Case state
                    Case ReceiveState.Header
                        If HeaderValidator(input) Then
                            state = ReceiveState.Length
                            header = input
                        End If

                        Exit Select
                    Case ReceiveState.Length
                        ' A length outside the limits abandons this header. The rejected length
                        ' byte is not retried as a header; the search resumes with the next byte.
                        If input >= MinLength AndAlso input <= MaxLength AndAlso input > 0 Then
                            ' Special case a response is just a header and a checksum, so skip data
                            If input = 1 Then
                                state = ReceiveState.Checksum
                                ' Header, length, checksum
                                receiveData = {header, input, 0}

                                Exit Select
                                ' Normal checksum case
                            Else
                                state = ReceiveState.Data
                                ' Header, length, data, checksum
                                receiveData = New Byte(input + 1) {}
                                receiveData(0) = header
                                receiveData(1) = input
                                receiveIndex = 2
                            End If
                        Else
                            state = ReceiveState.Header
                        End If

                        Exit Select
                    Case ReceiveState.Data
                        receiveData(receiveIndex) = input
                        receiveIndex += 1

                        ' Data stops one slot short of the end so the checksum gets the last slot.
                        ' For length 4 this happens after index 4 is written, when receiveIndex
                        ' becomes 5.
                        If receiveIndex >= receiveData.Length - 1 Then
                            state = ReceiveState.Checksum
                        End If

                        Exit Select
                    Case ReceiveState.Checksum
                        receiveData(receiveData.Length - 1) = input
                        state = ReceiveState.Header

                        ' State has already returned to Header, so a bad checksum just drops the
                        ' frame and searching continues. The buffer keeps the failed frame until
                        ' the next length byte replaces it.
                        Return ChecksumHelper.ValidateChecksum(receiveData, _checksumMode)
                End Select
            End SyncLock

            Return False
        End Function

        ''' <summary>
        ''' Dropping the buffer makes GetResponseData return an empty array until a new frame's
        ''' length byte arrives.
        ''' </summary>
        Public Sub Reset() Implements ISerialReceiver.Reset
            SyncLock receiveLock
                state = ReceiveState.Header
                header = 0
                receiveIndex = 0
                receiveData = Nothing
            End SyncLock
        End Sub
    End Class
End Namespace
