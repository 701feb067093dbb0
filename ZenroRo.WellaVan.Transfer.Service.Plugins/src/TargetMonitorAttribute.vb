Imports System.ComponentModel.Composition

''' <summary>
''' Exports an ITargetMonitor with the ITargetMonitorMetadata values.
''' </summary>
<MetadataAttribute>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class TargetMonitorAttribute
    Inherits ExportAttribute

    Public Sub New(targetType As String, notificationType As String)
        MyBase.New(GetType(ITargetMonitor))
        _targetType = targetType
        _notificationType = notificationType
    End Sub

    Private ReadOnly _targetType As String
    Public ReadOnly Property TargetType As String
        Get
            Return _targetType
        End Get
    End Property

    Private ReadOnly _notificationType As String
    Public ReadOnly Property NotificationType As String
        Get
            Return _notificationType
        End Get
    End Property
End Class
