Imports System.Runtime.Serialization

''' <summary>
''' Reports whether a task is running. ToString shows only that flag, e.g. "Running: True", without
''' the task id, and the private setters leave the fields to the constructor and the data contract
''' serializer.
''' </summary>
<DataContract()>
Public Class TaskStatusEventArgs
    Inherits EventArgs

    Public Sub New(ByVal task As Guid, ByVal running As Boolean)
        _task = task
        _running = running
    End Sub

    Private _task As Guid
    <DataMember()>
    Public Property Task As Guid
        Get
            Return _task
        End Get
        Private Set(value As Guid)
            _task = value
        End Set
    End Property

    Private _running As Boolean
    <DataMember()>
    Public Property Running As Boolean
        Get
            Return _running
        End Get
        Private Set(value As Boolean)
            _running = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return "Running: " & _running.ToString
    End Function
End Class
