Imports System.ComponentModel.Composition

Namespace Plugins

    ''' <summary>
    ''' Allows the use of data providers for generating data values; intended for use with in-memory core data
    ''' execution so that different protocols (e.g., file reader, sftp, etc.) can be plugged in.
    ''' </summary>
    <MetadataAttribute>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public MustInherit Class DataExportAttribute
        Inherits ExportAttribute

        Private ReadOnly _pattern As String

        ''' <summary>
        ''' Only the derived attributes fix the contract type. The pattern is required.
        ''' </summary>
        Protected Sub New(type As Type, pattern As String)
            MyBase.New(type)
            If pattern Is Nothing Then Throw New ArgumentNullException("pattern")
            ' Nothing gives ArgumentNullException; an empty or whitespace-only pattern gives
            ' ArgumentException.
            If String.IsNullOrWhiteSpace(pattern) Then Throw New ArgumentException("Pattern cannot be blank.", "pattern")
            _pattern = pattern
        End Sub

        ''' <summary>
        ''' Exposed as MEF metadata; the shown providers give regular-expression patterns such as
        ''' "^https?://".
        ''' </summary>
        Public ReadOnly Property Pattern As String
            Get
                Return _pattern
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Exports a plugin provider type.
    ''' </summary>
    <MetadataAttribute>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public NotInheritable Class DataProviderAttribute
        Inherits DataExportAttribute

        ''' <summary>
        ''' Exports under the IDataProvider contract.
        ''' </summary>
        Public Sub New(pattern As String)
            MyBase.New(GetType(IDataProvider), pattern)
        End Sub

    End Class

    ''' <summary>
    ''' Exports a plugin transform type.
    ''' </summary>
    <MetadataAttribute>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public NotInheritable Class DataTransformAttribute
        Inherits DataExportAttribute

        ''' <summary>
        ''' Exports under the IDataTransform contract.
        ''' </summary>
        Public Sub New(pattern As String)
            MyBase.New(GetType(IDataTransform), pattern)
        End Sub

    End Class

End Namespace
