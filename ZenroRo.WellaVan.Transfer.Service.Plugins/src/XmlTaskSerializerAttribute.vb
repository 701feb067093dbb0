' Class attribute whose public properties MEF reads as export metadata, describing a Task XML
' serializer by type string. Schedule is fixed by the constructor, IgnoreUpdateFrequency is an
' optional named setting, and both names match ITaskInfoSerializerMetadata.
Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

<MetadataAttribute>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class XmlTaskSerializerAttribute
    Inherits TransferItemMetadataAttribute

    ''' <summary>
    ''' A task type given alone is a burst task.
    ''' </summary>
    Public Sub New(type As String)
        Me.New(type, ScheduleType.Burst)
    End Sub

    Public Sub New(type As String, schedule As ScheduleType)
        ' The contract type passed to the base is always IXmlItemSerializer(Of Task), so this
        ' attribute describes only task serializers.
        MyBase.New(GetType(IXmlItemSerializer(Of Task)), type)
        _schedule = schedule
    End Sub

    ''' <summary>
    ''' Stays False unless it is given as a named argument, for example IgnoreUpdateFrequency:=True.
    ''' </summary>
    Private _ignoreUpdateFrequency As Boolean
    Public Property IgnoreUpdateFrequency As Boolean
        Get
            Return _ignoreUpdateFrequency
        End Get
        Set(value As Boolean)
            _ignoreUpdateFrequency = value
        End Set
    End Property

    Private ReadOnly _schedule As ScheduleType
    Public ReadOnly Property Schedule As ScheduleType
        Get
            Return _schedule
        End Get
    End Property
End Class
