' Plugin contracts for task info handled as untyped Object values: Create builds a new info
' object, and Update takes the current and the new info. Provider metadata carries
' update-frequency, schedule and service settings, while serializer metadata repeats only the
' first two.
Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

Public Interface ITaskInfoProvider
    Function Create() As Object
    Sub Update(currentInfo As Object, newInfo As Object)
End Interface

Public Interface ITaskInfoProviderMetadata
    Inherits ITransferItemMetadata

    ReadOnly Property IgnoreUpdateFrequency As Boolean
    ReadOnly Property Schedule As ScheduleType
    ReadOnly Property ServiceType As Type
    ReadOnly Property ServiceRelativeAddress As String
End Interface

Public Interface ITaskInfoSerializerMetadata
    Inherits ITransferItemMetadata

    ReadOnly Property IgnoreUpdateFrequency As Boolean
    ReadOnly Property Schedule As ScheduleType
End Interface
