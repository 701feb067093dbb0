' ZModem command codes stored as bytes; members number from 0 in declaration order, so reordering
' them changes their values.
Namespace ZModem
Public Enum Command As Byte

    RequestInitialization
    ReceiveInitialization
    SendInitialization

    Acknowledge

    FileHeader
    SkipFile
    BadPacket
    Abort
    FinishSession

    FilePosition
    FileData
    EndOfFile

    FatalError
    FileCrc
    Challenge
    RequestComplete
    Cancel
    RequestFreeSpace

End Enum
End Namespace
