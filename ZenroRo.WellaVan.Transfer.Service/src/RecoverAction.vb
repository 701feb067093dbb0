''' <summary>
''' Recovery actions to choose from: do nothing, restart, reboot, or run a command.
''' </summary>
Public Enum RecoverAction
    None
    Restart
    Reboot
    RunCommand
End Enum
