Imports ZenroRo.Reactive.Rx
Imports ZenroRo.Extensions

Namespace Communication
''' <summary>
''' Packetizes incoming data according to the following rules:
''' <list type="bullet">
''' <item>Data arrives in packets which each start with a specific, known header byte. 
''' A packet cannot contain this byte anywhere but as the start of a new packet.</item>
''' <item>Each packet contains its length as the second byte.
''' This length is that of the whole message, not counting the length itself nor the header byte.</item>
''' <item>Each packet ends with a checksum.</item>
''' <item>Data is transmitted without any control flow, acknowledgments, or other retransmission.</item>
''' </list>
''' </summary>
Public NotInheritable Class HeaderLengthChecksumPacketizer
	Implements IPacketizer

	Public Sub New(header As Byte)
		Me.New(MakeIsEqualValidator(header))
	End Sub

	Public Sub New(header As Byte, minLength As Byte, maxLength As Byte)
		Me.New(MakeIsEqualValidator(header), minLength, maxLength)
	End Sub

	Public Sub New(headerValidator As Func(Of Byte, Boolean))
		' The defaults accept any length from 1 to 255.
		Me.New(headerValidator, 1, Byte.MaxValue)
	End Sub

	Public Sub New(headerValidator As Func(Of Byte, Boolean), minLength As Byte, maxLength As Byte)
		If headerValidator Is Nothing Then Throw New ArgumentNullException("headerValidator")
		If minLength > maxLength Then
			Throw New ArgumentException("Minimum length cannot be greater than maximum length.")
		End If

		' The length includes the checksum byte, so a packet cannot be shorter than 1.
		If minLength < 1 Then
			Throw New ArgumentException("Minimum length must be at least 1.")
		End If

		_headerValidator = headerValidator
		_minLength = minLength
		_maxLength = maxLength
	End Sub

	Public Function IsPacketStart(value As Byte) As Boolean Implements IPacketizer.IsPacketStart
		Return _headerValidator(value)
	End Function

	Public Function PacketState(buffer As System.Collections.Generic.IList(Of Byte)) As WindowState Implements IPacketizer.PacketState
		' This expects the buffer to hold at least the header and the length byte.
		Dim length As Byte = buffer(1)
		' The length is validated as soon as it arrives, so an impossible length aborts the packet
		' without waiting for more bytes.
		If buffer.Count = 2 Then
			If length < _minLength OrElse length > _maxLength Then
				Return WindowState.Aborted
			End If
		ElseIf buffer.Count = length + 2 Then
			If ChecksumHelper.ValidateChecksum(buffer, _checksumMode) Then
				Return WindowState.Closed
			Else
				Return WindowState.Aborted
			End If
		End If

		' Not enough bytes yet, so keep collecting.
		Return WindowState.Opened
	End Function

	Public Property ChecksumMode As ChecksumMode
		Get
			Return _checksumMode
		End Get
		Set(value As ChecksumMode)
			_checksumMode = value
		End Set
	End Property


	Private Shared Function MakeIsEqualValidator(header As Byte) As Func(Of Byte, Boolean)
		Return Function(v) v = header
	End Function

	Private ReadOnly _headerValidator As Func(Of Byte, Boolean)
	Private ReadOnly _minLength As Byte
	Private ReadOnly _maxLength As Byte
	''' <summary>
	''' Sum is used unless ChecksumMode is set.
	''' </summary>
	Private _checksumMode As ChecksumMode = ChecksumMode.Sum
End Class
End Namespace
