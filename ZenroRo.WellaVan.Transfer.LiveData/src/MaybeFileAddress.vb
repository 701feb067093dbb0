Imports System.Runtime.Serialization
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' A source address that is either one of the task's files or any other address (http://,
''' resource:// or a path on the service's machine). Immutable; a changed address is a new instance.
''' </summary>
<DataContract()>
<KnownType(GetType(MaybeFileAddress.FileAddress)), KnownType(GetType(MaybeFileAddress.OtherAddress))>
Public MustInherit Class MaybeFileAddress

    Public MustOverride ReadOnly Property IsFile As Boolean

    ''' <summary>
    ''' The location handed to the data providers. A task file is found by its name, which the
    ''' service resolves inside the task's folder.
    ''' </summary>
    Public MustOverride ReadOnly Property Address As String

    Public Shared Function FromFile(file As TaskFile) As MaybeFileAddress
        If file Is Nothing Then Throw New ArgumentNullException("file")
        Return New FileAddress(file)
    End Function

    Public Shared Function FromAddress(address As String) As MaybeFileAddress
        If address Is Nothing Then Throw New ArgumentNullException("address")
        Return New OtherAddress(address)
    End Function

    Public Overrides Function ToString() As String
        Return Address
    End Function

    <DataContract()>
    Public NotInheritable Class FileAddress
        Inherits MaybeFileAddress

        <DataMember()>
        Private _file As TaskFile

        Friend Sub New(file As TaskFile)
            _file = file
        End Sub

        Public ReadOnly Property File As TaskFile
            Get
                Return _file
            End Get
        End Property

        Public Overrides ReadOnly Property IsFile As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Address As String
            Get
                Return _file.Name
            End Get
        End Property
    End Class

    <DataContract()>
    Public NotInheritable Class OtherAddress
        Inherits MaybeFileAddress

        <DataMember()>
        Private _address As String

        Friend Sub New(address As String)
            _address = address
        End Sub

        Public Overrides ReadOnly Property IsFile As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Address As String
            Get
                Return _address
            End Get
        End Property
    End Class

End Class
