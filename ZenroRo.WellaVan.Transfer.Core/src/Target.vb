' Defines a transfer target that passes its type, info and optional id to the base item, and adds
' an IsGenerated flag that raises change notification.
Imports System.Runtime.Serialization

''' <summary>Represents a Target that can receive <see cref="Content"/>.</summary>
<DataContract(), KnownType(GetType(TargetGroup))> _
Public Class Target
    Inherits TransferItem

    Public Sub New(ByVal type As String, ByVal info As Object)
        MyBase.New(type, info)
    End Sub
    Public Sub New(ByVal type As String, ByVal info As Object, ByVal id As Guid)
        MyBase.New(type, info, id)
    End Sub
    Private _isGenerated As Boolean
    ''' <summary>
    ''' This flag is left out of the data contract, so it reads False after deserialization.
    ''' </summary>
    <IgnoreDataMember()> _
    Public Property IsGenerated() As Boolean
        Get
            Return Me._isGenerated
        End Get
        Set(ByVal value As Boolean)
            ' Only real changes raise PropertyChanged.
            If value <> Me._isGenerated Then
                Me._isGenerated = value
                OnPropertyChanged("IsGenerated")
            End If
        End Set
    End Property
End Class
