''' <summary>
''' Health of one link (hub, bank or display) in a display test, worked out by the test status
''' displays from the packet counts over their last readings.
''' </summary>
Public Enum LinkStatus
    Good
    Bad
    Broken
End Enum
