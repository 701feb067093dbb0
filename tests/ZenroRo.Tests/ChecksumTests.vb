Imports Xunit

Public Class ChecksumTests
    <Fact>
    Public Sub RulesFillAndValidate()
        ' A bank board reply: (0x91 + address + 5 + data) mod 256.
        Dim reply As Byte() = {&H91, &H20, 5, &HF0, 0}
        ChecksumHelper.FillChecksum(reply, ChecksumMode.Additive)
        Assert.Equal(CByte((&H91 + &H20 + 5 + &HF0) Mod 256), reply(4))
        Assert.True(ChecksumHelper.ValidateChecksum(reply, ChecksumMode.Sum))
        Assert.False(ChecksumHelper.ValidateChecksum(reply, ChecksumMode.Standard))

        Dim frame As Byte() = {&H91, 1, 3, 0}
        ChecksumHelper.FillChecksum(frame, ChecksumMode.Standard)
        Assert.Equal(0, frame.Sum(Function(b) CInt(b)) Mod 256)
        Assert.True(ChecksumHelper.ValidateChecksum(frame))
        Assert.Equal(&H10, ChecksumHelper.MakeChecksum(&H1F0, ChecksumMode.TwosComplement))
    End Sub
End Class
