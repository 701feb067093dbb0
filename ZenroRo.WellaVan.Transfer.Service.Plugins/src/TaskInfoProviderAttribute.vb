Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

''' <summary>
''' Exports an ITaskInfoProvider. The property names match ITaskInfoProviderMetadata, which MEF
''' maps by name. A provider with a ServiceType is also hosted by the service at its
''' ServiceRelativeAddress.
''' </summary>
<MetadataAttribute>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class TaskInfoProviderAttribute
    Inherits TransferItemMetadataAttribute

    ''' <summary>
    ''' A task type given alone is a burst task.
    ''' </summary>
    Public Sub New(type As String)
        Me.New(type, ScheduleType.Burst)
    End Sub

    Public Sub New(type As String, schedule As ScheduleType)
        MyBase.New(GetType(ITaskInfoProvider), type)
        _schedule = schedule
    End Sub

    Public Property IgnoreUpdateFrequency As Boolean

    Private ReadOnly _schedule As ScheduleType
    Public ReadOnly Property Schedule As ScheduleType
        Get
            Return _schedule
        End Get
    End Property

    Public Property ServiceType As Type

    Public Property ServiceRelativeAddress As String
End Class
