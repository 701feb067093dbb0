Imports System.Reactive.Linq
Imports Xunit
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication

Public Class PacketizerTests
    Private Shared Function Packets(p As IPacketizer, ParamArray data As Byte()) As Byte()()
        Return data.ToObservable().Packetize(AddressOf p.IsPacketStart, AddressOf p.PacketState) _
                   .Select(Function(l) l.ToArray()).ToArray().Wait()
    End Function

    <Fact>
    Public Sub HeaderFixedLengthDropsNoiseAndBadChecksums()
        ' Noise, a good packet, one whose checksum fails, another good one.
        Dim p As New HeaderFixedLengthPacketizer(Function(v) v = &HAA, 4, True) With {.ChecksumMode = ChecksumMode.Sum}
        Dim res = Packets(p, 1, 2, &HAA, 1, 2, &HAD, &HAA, 1, 2, 0, &HAA, 0, 0, &HAA)
        Assert.Equal({New Byte() {&HAA, 1, 2, &HAD}, New Byte() {&HAA, 0, 0, &HAA}}, res)
    End Sub

    <Fact>
    Public Sub HeaderLengthChecksumAbortsOnLengthOrChecksum()
        ' Length 9 is above the maximum of 5, the second frame's checksum is wrong.
        Dim p As New HeaderLengthChecksumPacketizer(&H7E, 2, 5)
        Dim res = Packets(p, 9, &H7E, 9, 1, &H7E, 2, 5, 0, &H7E, 3, 1, 2, &H84)
        Assert.Equal({New Byte() {&H7E, 3, 1, 2, &H84}}, res)
    End Sub
End Class
