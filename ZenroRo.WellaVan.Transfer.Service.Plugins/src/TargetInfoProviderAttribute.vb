Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

''' <summary>
''' Exports an ITargetInfoProvider with the ITargetInfoProviderMetadata values.
''' </summary>
<MetadataAttribute>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class TargetInfoProviderAttribute
    Inherits TransferItemMetadataAttribute

    Public Sub New(type As String)
        MyBase.New(GetType(ITargetInfoProvider), type)
    End Sub

    Public Property ServiceType As Type

    Public Property ServiceRelativeAddress As String
End Class
