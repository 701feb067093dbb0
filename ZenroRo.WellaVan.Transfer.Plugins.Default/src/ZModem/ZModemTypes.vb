Namespace ZModem

    ''' <summary>
    ''' Header formats. The format letter follows a ZDLE, whose escape the receiver undoes by clearing
    ''' bit 6, so 'A' (ZBIN) arrives as 1, 'B' (ZHEX) as 2 and 'C' (ZBIN32) as 3.
    ''' </summary>
    Friend Enum HeaderFormat As Byte
        Binary16 = &H1
        Hex16 = &H2
        Binary32 = &H3
    End Enum

    ''' <summary>
    ''' The ZDLE sequences that end a data subpacket; they are read unescaped.
    ''' </summary>
    Friend Enum BlockContinuation As Byte
        ' ZCRCE: end of frame, header follows.
        EndOfFrame = &H68
        ' ZCRCG: frame continues, no reply.
        [Continue] = &H69
        ' ZCRCQ: frame continues, ZACK expected.
        ContinueAck = &H6A
        ' ZCRCW: end of frame, ZACK expected.
        WaitAck = &H6B
    End Enum

    Friend Enum ZdleEncoding
        ' ZDLE, DLE, XON and XOFF, also with bit 7 set.
        Standard
        ' As Standard, plus every other control character (the receiver's ESCCTL flag).
        AllControlCharacters
    End Enum

    ''' <summary>
    ''' The file management option (ZF1) sent with each ZFILE header.
    ''' </summary>
    Friend Enum FileManagement As Byte
        ' ZMCRC: transfer if the file's CRC or length does not match.
        Match = 2
    End Enum

End Namespace
