''' <summary>
''' Exposes a single SaveDataChanged event with the standard EventHandler signature.
''' </summary>
Public Interface INotifySaveDataChanged
    Event SaveDataChanged As EventHandler
End Interface
