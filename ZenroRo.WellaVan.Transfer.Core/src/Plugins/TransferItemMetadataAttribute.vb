Imports System.ComponentModel.Composition

Namespace Plugins
    ''' <summary>
    ''' Exports a plug-in under a contract with the transfer item type it serves as metadata, which
    ''' MEF maps onto ITransferItemMetadata.Type by name.
    ''' </summary>
    <MetadataAttribute>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, AllowMultiple:=False, Inherited:=False)>
    Public MustInherit Class TransferItemMetadataAttribute
        Inherits ExportAttribute

        Protected Sub New(contractType As Type, type As String)
            MyBase.New(contractType)
            If type Is Nothing Then Throw New ArgumentNullException("type")
            _type = type
        End Sub

        Private ReadOnly _type As String
        Public ReadOnly Property Type As String
            Get
                Return _type
            End Get
        End Property
    End Class
End Namespace
