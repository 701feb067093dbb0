' Plugin contracts that handle target info as untyped Object values: updating, matching,
' validating and discovering targets, then mapping info to a queue name and a queue name to a
' ConfiguredPort. The metadata adds a service type and relative address to the inherited transfer
' item metadata.
Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

Public Interface ITargetInfoProvider
    Sub Update(currentInfo As Object, newInfo As Object)
    ''' <summary>
    ''' Discovery reports String progress and Target results, and uses caller callbacks to request
    ''' and finish transmissions.
    ''' </summary>
    Function Discover(parameters As TargetDiscoveryParameters, requestTransmission As Func(Of String, ITargetInfoProvider, IObservable(Of Object)), transmissionCompleted As Action(Of IObservable(Of Object))) As IProgressObservable(Of String, Target)

    Function InfoMatches(existingInfo As Object, newInfo As Object) As Boolean
    Function IsValid(info As Object) As Boolean

    Function GetQueueName(info As Object) As String
    Function CreateQueuePort(queueName As String) As ConfiguredPort
End Interface

Public Interface ITargetInfoProviderMetadata
    Inherits ITransferItemMetadata

    ReadOnly Property ServiceType As Type
    ReadOnly Property ServiceRelativeAddress As String
End Interface
