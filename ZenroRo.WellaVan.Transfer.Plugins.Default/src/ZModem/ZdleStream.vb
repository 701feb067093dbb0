Imports System.IO

Namespace ZModem
    ''' <summary>
    ''' Represents a stream which implements ZDLE escaping for ZModem transfers.
    ''' </summary>
    Friend MustInherit Class ZdleStream : Inherits Stream
        Private Const NoSeekErrorMessage = "This stream cannot seek."

        ''' <summary>
        ''' Shared by the encoder and the receiver so both sides agree on the escape byte.
        ''' </summary>
        Friend Const ZDLE As Byte = &H18

        Private _disposed As Boolean
        Private ReadOnly _ownsStream As Boolean
        Private ReadOnly _baseStream As Stream

        ''' <summary>
        ''' Creates a new Zdle stream.
        ''' </summary>
        ''' <param name="baseStream">The stream which is wrapped.</param>
        ''' <param name="ownsStream">True to take ownership of the stream/</param>
        Protected Sub New(baseStream As Stream, ownsStream As Boolean)
            If baseStream Is Nothing Then Throw New ArgumentNullException("baseStream")
            Me._ownsStream = ownsStream
            Me._baseStream = baseStream
        End Sub

        ''' <summary>
        ''' The base stream is disposed only when this stream owns it and only on an explicit
        ''' Dispose, never from a finalizer. Later calls skip it, and the base Dispose always runs
        ''' through Finally.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            Try
                If Not Me._disposed Then
                    If disposing AndAlso Me._ownsStream AndAlso Me._baseStream IsNot Nothing Then
                        Me._baseStream.Dispose()
                    End If
                End If
                Me._disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        ''' <summary>
        ''' Derived classes reach the wrapped stream through this property. The constructor
        ''' guarantees it is never Nothing.
        ''' </summary>
        Protected ReadOnly Property BaseStream As Stream
            Get
                Return Me._baseStream
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether the stream can seek.
        ''' </summary>
        Public NotOverridable Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets the length of the stream in bytes.
        ''' </summary>
        ''' <exception cref="NotSupportedException">This stream cannot seek.</exception>
        Public NotOverridable Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException(NoSeekErrorMessage)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the position in the stream.
        ''' </summary>
        ''' <exception cref="NotSupportedException">This stream cannot seek.</exception>
        Public NotOverridable Overrides Property Position As Long
            Get
                Throw New NotSupportedException(NoSeekErrorMessage)
            End Get
            Set(value As Long)
                Throw New NotSupportedException(NoSeekErrorMessage)
            End Set
        End Property

        ''' <summary>
        ''' Sets the position within the current stream.
        ''' </summary>
        ''' <param name="offset">A byte offset relative to the origin parameter.</param>
        ''' <param name="origin">A value of type System.IO.SeekOrigin indicating the reference point used to obtain the
        ''' new position.</param>
        ''' <exception cref="NotSupportedException">This stream cannot seek.</exception>
        Public NotOverridable Overrides Function Seek(offset As Long, origin As System.IO.SeekOrigin) As Long
            Throw New NotSupportedException(NoSeekErrorMessage)
        End Function

        ''' <summary>
        ''' Sets the length of the current stream.
        ''' </summary>
        ''' <param name="value">The desired length of the current stream in bytes.</param>
        ''' <exception cref="NotSupportedException">This stream cannot seek.</exception>
        Public NotOverridable Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException(NoSeekErrorMessage)
        End Sub
    End Class
End Namespace
