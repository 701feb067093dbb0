Namespace Communication
''' <summary>
''' Communication status report for the connection events ( open, close ).
''' </summary>
Public Enum ProtocolOperationStatus
    ''' <summary>
    ''' First member is 0, so an unassigned status reads Opening.
    ''' </summary>
    Opening
    Opened
    Closing
End Enum
End Namespace
