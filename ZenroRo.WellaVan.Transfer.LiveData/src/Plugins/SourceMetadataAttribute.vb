Imports System.ComponentModel.Composition

Namespace Plugins

''' <summary>
''' Base metadata type for Sources
''' </summary>
<MetadataAttribute, AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
Public MustInherit Class SourceMetadataAttribute
    Inherits ExportAttribute
    Private ReadOnly _name As String

    ''' <summary>
    ''' Main constructor.
    ''' </summary>
    ''' <param name="type">Type to export.</param>
    ''' <param name="name">The unique name of the source.</param>
    Protected Sub New(type As Type, name As String)
        ' VB requires MyBase.New to come first, so the export type is set before the name is
        ' checked.
        MyBase.New(type)
        ' Nothing gives ArgumentNullException, while empty or whitespace gives ArgumentException.
        If name Is Nothing Then Throw New ArgumentNullException("name")
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Name cannot be blank.", "name")

        Me._name = name
    End Sub

    ''' <summary>
    ''' The unique name of the source.
    ''' </summary>
    ''' <value>The unique name of the source.</value>
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

End Class

End Namespace
