' Builds five-byte bank-board command frames: header 0x91, a command code, length 5, one byte
' packing the zero-based bank and channel, and a checksum filled in by ChecksumHelper. Each public
' builder validates its arguments before converting them to zero-based values.
Namespace Targets

Public Module BankBoardCommand

    Private Const Header As Byte = &H91
    Public Const HubBank As Byte = &H11

    Private Enum Command As Byte
        CloseMux = &H0
        OpenChannel = &H10
        OpenTimeTemp = &H20
        OpenHallChannel = &H30
    End Enum

    Private Sub ValidateBankChannel(bank As Byte, channel As Byte)
        ' AndAlso binds tighter than OrElse, so this reads bank < 1 OrElse (bank > 9 AndAlso bank
        ' <> HubBank). Banks 1 to 9 and 0x11 pass.
        If bank < 1 OrElse bank > 9 AndAlso bank <> HubBank Then
            Throw New ArgumentOutOfRangeException("bank", "Bank must be from 1 to 9 or HubBank.")
        End If
        If channel < 1 OrElse channel > 9 Then
            Throw New ArgumentOutOfRangeException("channel", "Channel must be from 1 to 9.")
        End If
    End Sub

    Private Function GetBytes(command As Command, bank As Byte, channel As Byte) As Byte()
        ' The address byte is (bank - 1) << 3 Or (channel - 1). For bank 2, channel 3 that is (1
        ' << 3) Or 2 = 0x0A, and HubBank gives 16 << 3 = 0x80. The last byte is a zero placeholder
        ' until the checksum is filled.
        Dim result = New Byte() {Header, command, &H5, (bank << 3) Or channel, &H0}
        ChecksumHelper.FillChecksum(result, ChecksumMode.Additive)
        Return result
    End Function

    Public Function CloseMux(bank As Byte) As Byte()
        ' Channel 1 is passed only to satisfy validation. The frame's channel bits are 0.
        ValidateBankChannel(bank, 1)
        Return GetBytes(Command.CloseMux, bank - 1, 0)
    End Function

    Public Function OpenChannel(bank As Byte, channel As Byte) As Byte()
        ValidateBankChannel(bank, channel)
        ' Channel 9 is sent as the separate hall-channel command rather than as OpenChannel with
        ' channel bits 8.
        If channel = 9 Then
            Return OpenHallChannel(bank)
        Else
            Return GetBytes(Command.OpenChannel, bank - 1, channel - 1)
        End If
    End Function

    Public Function OpenTimeTemp(bank As Byte) As Byte()
        ValidateBankChannel(bank, 1)
        Return GetBytes(Command.OpenTimeTemp, bank - 1, 0)
    End Function

    Public Function OpenHallChannel(bank As Byte) As Byte()
        ValidateBankChannel(bank, 1)
        Return GetBytes(Command.OpenHallChannel, bank - 1, 0)
    End Function

End Module

End Namespace
