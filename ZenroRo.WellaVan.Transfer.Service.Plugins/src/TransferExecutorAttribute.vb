Imports System.ComponentModel.Composition

''' <summary>
''' Exports an ITransferExecutor for one pair of task and target types, with the
''' ITransferExecutorMetadata values. The priority defaults to 0.
''' </summary>
<MetadataAttribute>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class TransferExecutorAttribute
    Inherits ExportAttribute

    Public Sub New(taskType As String, targetType As String)
        Me.New(taskType, targetType, 0)
    End Sub

    Public Sub New(taskType As String, targetType As String, transferPriority As Integer)
        MyBase.New(GetType(ITransferExecutor))
        _taskType = taskType
        _targetType = targetType
        _transferPriority = transferPriority
    End Sub

    Private ReadOnly _taskType As String
    Public ReadOnly Property TaskType As String
        Get
            Return _taskType
        End Get
    End Property

    Private ReadOnly _targetType As String
    Public ReadOnly Property TargetType As String
        Get
            Return _targetType
        End Get
    End Property

    Private ReadOnly _transferPriority As Integer
    Public ReadOnly Property TransferPriority As Integer
        Get
            Return _transferPriority
        End Get
    End Property
End Class
