Imports System.Runtime.Serialization
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Status of one stage of a Live Data task. Input and transform events carry the address they
''' concern; display events carry none. Instances come only from the shared factory methods.
''' </summary>
<DataContract()>
Public NotInheritable Class LiveDataEventArgs
    Inherits TaskStatusEventArgs

    Private _component As SourceComponent
    Private _status As SourceComponentStatus
    Private _address As String
    Private _error As Exception
    Private _nextRunTime As DateTime?
    Private _data As String

    Private Sub New(task As Guid, component As SourceComponent, status As SourceComponentStatus, address As String)
        MyBase.New(task, True)
        _component = component
        _status = status
        _address = address
    End Sub

    <DataMember()>
    Public Property Component As SourceComponent
        Get
            Return _component
        End Get
        Private Set(value As SourceComponent)
            _component = value
        End Set
    End Property

    <DataMember()>
    Public Property Status As SourceComponentStatus
        Get
            Return _status
        End Get
        Private Set(value As SourceComponentStatus)
            _status = value
        End Set
    End Property

    <DataMember()>
    Public Property Address As String
        Get
            Return _address
        End Get
        Private Set(value As String)
            _address = value
        End Set
    End Property

    <DataMember()>
    Public Property [Error] As Exception
        Get
            Return _error
        End Get
        Private Set(value As Exception)
            _error = value
        End Set
    End Property

    ''' <summary>
    ''' Set only while waiting for the next active period.
    ''' </summary>
    <DataMember()>
    Public Property NextRunTime As DateTime?
        Get
            Return _nextRunTime
        End Get
        Private Set(value As DateTime?)
            _nextRunTime = value
        End Set
    End Property

    <DataMember()>
    Public Property Data As String
        Get
            Return _data
        End Get
        Private Set(value As String)
            _data = value
        End Set
    End Property

    Public Shared Function InputUpdating(task As Guid, address As String) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Input, SourceComponentStatus.Updating, address)
    End Function

    Public Shared Function InputSuccess(task As Guid, address As String, data As String) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Input, SourceComponentStatus.Success, address) With {._data = data}
    End Function

    Public Shared Function InputFailed(task As Guid, address As String, [error] As Exception) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Input, SourceComponentStatus.Failed, address) With {._error = [error]}
    End Function

    Public Shared Function TransformUpdating(task As Guid, address As String) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Transform, SourceComponentStatus.Updating, address)
    End Function

    Public Shared Function TransformSuccess(task As Guid, address As String, data As String) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Transform, SourceComponentStatus.Success, address) With {._data = data}
    End Function

    Public Shared Function TransformFailed(task As Guid, address As String, [error] As Exception) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Transform, SourceComponentStatus.Failed, address) With {._error = [error]}
    End Function

    Public Shared Function DisplaySuccess(task As Guid, data As String) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Display, SourceComponentStatus.Success, Nothing) With {._data = data}
    End Function

    Public Shared Function DisplayFailed(task As Guid, [error] As Exception) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Display, SourceComponentStatus.Failed, Nothing) With {._error = [error]}
    End Function

    Public Shared Function DisplayWaiting(task As Guid, nextRunTime As DateTime) As LiveDataEventArgs
        Return New LiveDataEventArgs(task, SourceComponent.Display, SourceComponentStatus.Waiting, Nothing) With {._nextRunTime = nextRunTime}
    End Function

End Class
