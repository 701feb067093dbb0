''' <summary>
''' The stages a source goes through, from fetching its input to displaying it.
''' </summary>
Public Enum SourceComponent
    Input
    Transform
    Display
End Enum

''' <summary>
''' Per-stage status. Unknown is the last member, not the default (0).
''' </summary>
Public Enum SourceComponentStatus
    Waiting
    Updating
    Success
    Failed
    Unknown
    ' Names the client's status display uses for the same stages.
    Running = Success
    Loading = Updating
    Undefined = Waiting
End Enum
