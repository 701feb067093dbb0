Namespace ZModem
    ''' <summary>
    ''' Represents a stream which encodes ZModem control characters using ZDLE escaping.
    ''' </summary>
    Friend NotInheritable Class ZdleEncodingStream : Inherits ZdleStream
        Private Const NoReadErrorMessage = "This stream cannot be read."

        Private ReadOnly _encoding As ZdleEncoding
        ''' <summary>
        ''' These bytes are escaped in every encoding mode. &amp;H18 is ZDLE itself, so an escape
        ''' byte in the data can never be taken for the start of an escape.
        ''' </summary>
        Private Shared ReadOnly _requiredEncodingValues As Byte() = {&H10, &H11, &H13, ZDLE, &H90, &H91, &H93}

        ''' <summary>
        ''' Creates a new encoding stream.
        ''' </summary>
        ''' <param name="baseStream">The stream which data is written to.</param>
        ''' <param name="encoding">The encoding to use.</param>
        ''' <param name="ownsStream">True to take ownership of the base stream.</param>
        Public Sub New(baseStream As System.IO.Stream, encoding As ZdleEncoding, ownsStream As Boolean)
            ' The base constructor rejects Nothing before CanWrite is read here.
            MyBase.New(baseStream, ownsStream)

            If Not baseStream.CanWrite Then
                Throw New ArgumentException("Base stream must be able to write.", "baseStream")
            End If

            Me._encoding = encoding
        End Sub

        ''' <summary>
        ''' Gets a value indicating whether the stream can read.
        ''' </summary>
        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether the stream can write.
        ''' </summary>
        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Clears all buffers for this stream and causes any buffered data to be written to the underlying device.
        ''' </summary>
        Public Overrides Sub Flush()
            BaseStream.Flush()
        End Sub

        ''' <summary>
        ''' Reads a sequence of bytes from the current stream and advances the position within the stream by the number
        ''' of bytes read.
        ''' </summary>
        ''' <param name="buffer">
        ''' An array of bytes. When this method returns, the buffer contains the specified byte array with the values
        ''' between offset and (offset + count - 1) replaced by the bytes read from the current source.
        ''' </param>
        ''' <param name="offset">
        ''' The zero-based byte offset in buffer at which to begin storing the data read from the current stream.
        ''' </param>
        ''' <param name="count">The maximum number of bytes to be read from the current stream.</param>
        ''' <exception cref="NotSupportedException">This stream cannot read.</exception>
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Throw New NotSupportedException(NoReadErrorMessage)
        End Function

        ''' <summary>
        ''' Writes a sequence of bytes to the current stream and advances the current position within this stream by the
        ''' number of bytes written.
        ''' </summary>
        ''' <param name="buffer">An array of bytes. This method copies count bytes from buffer to the current stream.</param>
        ''' <param name="offset">The zero-based byte offset in buffer at which to begin copying bytes to the current
        ''' stream.</param>
        ''' <param name="count">The number of bytes to write.</param>
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            If buffer Is Nothing Then Throw New ArgumentNullException("buffer")
            ' An offset equal to the buffer length is accepted when count is zero.
            If offset < 0 OrElse offset > buffer.Length Then
                Throw New ArgumentOutOfRangeException("offset", "Offset must be non-negative and not greater than the length of the buffer.")
            End If
            If count < 0 Then Throw New ArgumentOutOfRangeException("count", "Count cannot be negative.")
            If offset + count > buffer.Length Then
                Throw New ArgumentException("Offset and count refer to a range outside the buffer.")
            End If

            ' The capacity is only a starting size. Escaping can make the output up to twice count
            ' bytes. For example, &H41 &H18 &H42 becomes &H41 &H18 &H58 &H42.
            Dim data As New List(Of Byte)(buffer.Length)
            For i = 0 To count - 1
                Dim value = buffer(offset + i)
                If TryZdleEscape(value) Then data.Add(ZDLE)
                data.Add(value)
            Next

            ' The whole escaped range goes out in one write, so an escape byte is never separated
            ' from the byte it prefixes.
            BaseStream.Write(data.ToArray(), 0, data.Count)
        End Sub

        ''' <summary>
        ''' Indicates whether the specified value should be ZDLE escaped.
        ''' </summary>
        ''' <param name="value">The value to escape.</param>
        Private Function ShouldZdleEscape(value As Byte) As Boolean
            ' AndAlso binds more tightly than OrElse. A byte is escaped if it is in the required
            ' list, or, with AllControlCharacters, if bits 5 and 6 are both clear (&H00–&H1F and
            ' &H80–&H9F) and it is neither CR nor LF. &H8D and &H8A are still escaped.
            Return Array.IndexOf(_requiredEncodingValues, value) >= 0 OrElse
                   Me._encoding = ZdleEncoding.AllControlCharacters AndAlso
                   ((value And &H60) = 0 AndAlso value <> &HD AndAlso value <> &HA)
        End Function

        ''' <summary>
        ''' Attempts to ZDLE escape the specified value.
        ''' </summary>
        ''' <param name="value">The value to try to escape.</param>
        Private Function TryZdleEscape(ByRef value As Byte) As Boolean
            If Not Me.ShouldZdleEscape(value) Then Return False

            ' Setting bit 6 marks the escaped form, and the receiver clears it again with And
            ' &HBF. For example, &H11 is sent as ZDLE followed by &H51.
            value = value Or CByte(&H40)
            Return True
        End Function
    End Class
End Namespace
