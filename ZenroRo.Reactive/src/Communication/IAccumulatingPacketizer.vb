Namespace Communication

    ''' <summary>Provides methods to detect packets in a data stream.</summary>
    ''' <remarks>This interface is deprecated. Implement <see cref="IPreprocessingPacketizer" /> instead.</remarks>
    Public Interface IAccumulatingPacketizer(Of TPacket)

        ''' <summary>Decides whether the specified value is the start of a packet.</summary>
        ''' <param name="value">The value to evaluate.</param>
        ''' <returns><c>True</c> if the value is a start of a packet; otherwise, <c>False</c>.</returns>
        Function IsPacketStart(value As Byte) As Boolean

        ''' <summary>Adds the specified value to a packet and returns the new packet state.</summary>
        ''' <param name="packet">The accumulator for packet bytes.</param>
        ''' <param name="value">The value that must be added to the accumulator.</param>
        ''' <returns>The packet state with the new value applied.</returns>
        Function Accumulate(packet As TPacket, value As Byte) As TPacket

        ''' <summary>Gets the state of the specified packet.</summary>
        ''' <param name="packet">The accumulator for packet bytes.</param>
        ''' <returns>The state of the packet.</returns>
        ''' <remarks><para>Implementors should only consider complete all valid packets, but the interface does not force special handling based on the return of the current method. In fact, poorly and validly formed packets must be considered complete cause their bytes are not buffered forever.</para></remarks>
        Function PacketState(packet As TPacket) As WindowState

        ''' <summary>Gets the data of a packet.</summary>
        ''' <param name="packet">The packet.</param>
        ''' <returns>The bytes of the packet.</returns>
        ''' <remarks>This method must produce the complete packet bytes regardless of any custom character replacement.</remarks>
        Function GetPacketData(packet As TPacket) As Byte()

    End Interface

End Namespace
