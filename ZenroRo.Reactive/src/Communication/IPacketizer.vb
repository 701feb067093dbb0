Namespace Communication

    ''' <summary>Provides methods to detect packets in a data buffer.</summary>
    Public Interface IPacketizer

        ''' <summary>Decides whether the specified value is the start of a packet.</summary>
        ''' <param name="value">The value to evaluate.</param>
        ''' <returns><c>True</c> if the value is a start of a packet; otherwise, <c>False</c>.</returns>
        Function IsPacketStart(value As Byte) As Boolean

        ''' <summary>Computes the state of the packet in the buffer.</summary>
        ''' <param name="buffer">The buffer to evaluate.</param>
        ''' <returns>The state of the packets in the buffer.</returns>
        ''' <remarks><para>Implementors should only consider complete all valid packets, but the interface does not force special handling based on the return of the current method. In fact, poorly and validly formed packets must be considered complete cause their bytes are not buffered forever.</para></remarks>
        Function PacketState(buffer As IList(Of Byte)) As WindowState

    End Interface

End Namespace
