Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

''' <summary>
''' Exports a factory method that builds the ITaskExecutor of a sustained task of one type.
''' </summary>
<MetadataAttribute>
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class TaskExecutorAttribute
    Inherits TransferItemMetadataAttribute

    Public Sub New(type As String)
        MyBase.New(GetType(Func(Of SustainedTask, Func(Of TaskFile, String), ITaskExecutor)), type)
    End Sub
End Class
