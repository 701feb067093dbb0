Namespace Services
    ''' <summary>
    ''' Base of the event sources of an IItemManager; each derived contract declares its own
    ''' Subscribe and Unsubscribe.
    ''' </summary>
    Public Interface IItemEventSource
    End Interface
End Namespace
