''' <summary>State of the client's connection to the service, shown in the main window.</summary>
Public Enum ConnectionStatus
   Disconnected
   Connecting
   Connected
End Enum
