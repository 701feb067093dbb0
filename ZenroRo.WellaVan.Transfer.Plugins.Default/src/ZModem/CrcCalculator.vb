Namespace ZModem
    ''' <summary>
    ''' Calculates a CRC checksum.
    ''' </summary>
    Friend NotInheritable Class CrcCalculator
        Private ReadOnly _width As Integer
        Private ReadOnly _polynomial As UInt32
        Private ReadOnly _reflectInput As Boolean
        Private ReadOnly _reflectOutput As Boolean
        Private ReadOnly _xorOut As UInt32
        Private _currentValue As UInt32

        ''' <summary>
        ''' Creates a new calculator.
        ''' </summary>
        ''' <param name="width">The width of the checksum in bits.</param>
        ''' <param name="polynomial">The polynomial to divide against.</param>
        ''' <param name="initalValue">The value used to initialize the calculator.</param>
        ''' <param name="reflectInput">True to reflect the input before accumulating it, false otherwise.</param>
        ''' <param name="reflectOutput">True to reflect the output before XORing it, false otherwise.</param>
        ''' <param name="xorOutput">The XOR value to apply to the output.</param>
        Private Sub New(width As Integer, polynomial As UInt32, initalValue As UInt32, reflectInput As Boolean, reflectOutput As Boolean, xorOutput As UInt32)
            Me._width = width
            Me._polynomial = polynomial
            Me._currentValue = initalValue
            Me._reflectInput = reflectInput
            Me._reflectOutput = reflectOutput
            Me._xorOut = xorOutput
        End Sub

        ''' <summary>
        ''' Creates a CRC-32 calculator.
        ''' </summary>
        Public Shared Function Crc32() As CrcCalculator
            ' Standard CRC-32 parameters: reflected input and output, with the initial value and
            ' the final XOR both all ones.
            Return New CrcCalculator(32, &H4C11DB7UI, &HFFFFFFFFUI, True, True, &HFFFFFFFFUI)
        End Function

        ''' <summary>
        ''' Creates a CRC-16/XMODEM calculator.
        ''' </summary>
        Public Shared Function Crc16() As CrcCalculator
            ' CRC-16/XMODEM: no reflection, a zero initial value and no final XOR. The receiver
            ' uses it for 16-bit header checksums.
            Return New CrcCalculator(16, &H1021UI, &H0UI, False, False, &H0UI)
        End Function

        ''' <summary>
        ''' Reflects the specified value.
        ''' </summary>
        ''' <param name="value">The input value.</param>
        ''' <param name="numberOfBits">The number of bits to reflect.</param>
        Private Shared Function Reflect(value As UInt32, numberOfBits As Integer) As UInt32
            ' Reverses the order of the low numberOfBits bits and keeps any higher bits of the
            ' input. For example, Reflect(&H01, 8) gives &H80, and Reflect(&H0003, 16) gives
            ' &HC000.
            Dim ret = value
            For i = 0 To numberOfBits - 1
                If (ret And 1UI) > 0 Then
                    value = value Or (1UI << (numberOfBits - 1 - i))
                Else
                    value = value And Not (1UI << (numberOfBits - 1 - i))
                End If
                ret >>= 1
            Next
            Return value
        End Function

        ''' <summary>
        ''' Gets the bit mask from the width.
        ''' </summary>
        Private ReadOnly Property Mask As UInt32
            Get
                ' VB uses only the low five bits of the count when shifting an Integer, so 1 << 32
                ' would give 1 and the mask would be 0. Width 32 is therefore handled separately.
                ' Width 16 gives &HFFFF.
                If Me._width = 32 Then Return &HFFFFFFFFUI
                Return CType(1 << Me._width, UInt32) - 1UI
            End Get
        End Property

        ''' <summary>
        ''' Accumulates the specified value.
        ''' </summary>
        ''' <param name="value">The value to accumulate.</param>
        Public Sub Accumulate(value As Byte)
            ' In VB a shift binds more loosely than subtraction, so this is 1 << (width − 1),
            ' which is &H8000 for CRC-16.
            Dim topBit = 1UI << Me._width - 1

            If Me._reflectInput Then value = CType(Reflect(value, 8), Byte)
            ' The input byte goes into the top eight bits of the register. Eight shift steps then
            ' divide by the polynomial, most significant bit first.
            Me._currentValue = Me._currentValue Xor (CUInt(value) << Me._width - 8)

            For i = 0 To 7
                If (Me._currentValue And topBit) > 0 Then
                    Me._currentValue = (Me._currentValue << 1) Xor Me._polynomial
                Else
                    Me._currentValue <<= 1
                End If

                ' Left shifts carry bits past the width, for example into bit 16 for CRC-16, so
                ' the register is masked back after every step.
                Me._currentValue = Me._currentValue And Me.Mask
            Next
        End Sub

        ''' <summary>
        ''' Accumulates the specified range of values in the buffer.
        ''' </summary>
        ''' <param name="buffer">The buffer of values.</param>
        ''' <param name="offset">The offset into the buffer to start at.</param>
        ''' <param name="count">The number of values to accumulate.</param>
        Public Sub Accumulate(buffer As Byte(), offset As Integer, count As Integer)
            If buffer Is Nothing Then Throw New ArgumentNullException("buffer")
            ' Offset must index an element even when count is zero, so an empty buffer is always
            ' rejected.
            If offset < 0 OrElse offset >= buffer.Length Then
                Throw New ArgumentOutOfRangeException("offset", "Offset must be non-negative and less than the length of the buffer.")
            End If
            If count < 0 Then Throw New ArgumentOutOfRangeException("count", "Count cannot be negative.")
            If offset + count > buffer.Length Then
                Throw New ArgumentException("Offset and count refer to a range outside the buffer.")
            End If

            For i = offset To offset + count - 1
                Me.Accumulate(buffer(i))
            Next
        End Sub

        ''' <summary>
        ''' Gets the current value of the calculator.
        ''' </summary>
        Public ReadOnly Property CurrentValue As UInt32
            Get
                ' Reading the value does not change the running register, so more bytes may be
                ' accumulated afterwards. Each instance holds one running checksum, so a new one
                ' is needed per message.
                If Me._reflectOutput Then
                    Return Me._xorOut Xor Reflect(Me._currentValue, Me._width)
                Else
                    Return Me._xorOut Xor Me._currentValue
                End If
            End Get
        End Property
    End Class
End Namespace
