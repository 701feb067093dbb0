''' <summary>
''' Transfer modes: send only, run only, or send and then run.
''' </summary>
Friend Enum TransferKind
    Send
    [Run]
    SendAndRun
End Enum
