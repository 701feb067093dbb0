Imports ZenroRo.Reactive.Rx
Imports ZenroRo.Extensions
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Runtime.CompilerServices

Namespace Communication
''' <summary>
''' Wrapper class which allows storage of different packetizer types in the same class
''' </summary>
Public MustInherit Class Packetizer
	''' <summary>
	''' Private, so only the nested classes can derive. FromList and FromAccumulate are the only
	''' ways to obtain an instance.
	''' </summary>
	Private Sub New()

	End Sub
	Friend MustOverride Function Packetize(source As IObservable(Of Byte)) As IObservable(Of Byte())

	Private NotInheritable Class ListPacketizer
		Inherits Packetizer
		Public Sub New(packetizer As IPacketizer)
			_packetizer = packetizer
		End Sub

		Private ReadOnly _packetizer As IPacketizer

		Friend Overrides Function Packetize(source As IObservable(Of Byte)) As IObservable(Of Byte())
			' A packetizer that also implements IPreprocessingPacketizer is fed its preprocessed
			' stream instead of the raw bytes.
			Dim preprocessor = TryCast(_packetizer, IPreprocessingPacketizer)
			Dim packets As IObservable(Of IList(Of Byte))
			If preprocessor IsNot Nothing Then
				Dim split = preprocessor.Preprocess(source).Split()
				packets = split.Item1.Packetize(AddressOf _packetizer.IsPacketStart, AddressOf _packetizer.PacketState, split.Item2)
			Else
				packets = source.Packetize(AddressOf _packetizer.IsPacketStart, AddressOf _packetizer.PacketState)
			End If

			' Each packet is copied into its own array.
			Return packets.Select(Function(l) l.ToArray())
		End Function
	End Class

	Private NotInheritable Class AccumulatePacketizer(Of TPacket)
		Inherits Packetizer
		Public Sub New(packetizer As IAccumulatingPacketizer(Of TPacket))
			_packetizer = packetizer
		End Sub

		Private ReadOnly _packetizer As IAccumulatingPacketizer(Of TPacket)

		Friend Overrides Function Packetize(source As IObservable(Of Byte)) As IObservable(Of Byte())
			' Accumulate builds up the packet state byte by byte, and GetPacketData turns a closed
			' packet into bytes.
			Return source.Packetize(Of TPacket)(AddressOf _packetizer.IsPacketStart, AddressOf _packetizer.Accumulate, AddressOf _packetizer.PacketState) _
			   .Select(AddressOf _packetizer.GetPacketData)
		End Function
	End Class

	''' <summary>
	''' Wraps a simple packetizer to become a full packetizer
	''' </summary>
	''' <param name="packetizer">The simple packetizer to wrap</param>
	Public Shared Function FromList(packetizer As IPacketizer) As Packetizer
		If packetizer Is Nothing Then Throw New ArgumentNullException("packetizer")

		Return New ListPacketizer(packetizer)
	End Function

	''' <summary>
	''' Wraps an accumulating packetizer to become a full packetizer
	''' </summary>
	''' <typeparam name="TPacket">The type which accumulates the packet</typeparam>
	''' <param name="packetizer">The accumulating packetizer to wrap</param>
	''' <returns>The wrapped packetizer</returns>
	Public Shared Function FromAccumulate(Of TPacket)(packetizer As IAccumulatingPacketizer(Of TPacket)) As Packetizer
		If packetizer Is Nothing Then Throw New ArgumentNullException("packetizer")

		Return New AccumulatePacketizer(Of TPacket)(packetizer)
	End Function
End Class
End Namespace
