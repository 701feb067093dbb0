' Builds executors for sustained live-data tasks. The container supplies the imported data
' providers and the transform factory once, at construction. Each Create call validates its
' arguments, wraps the caller's file-name resolver in a file-based provider, and passes a provider
' factory made from that provider and the imported ones, plus the shared transform factory, to a
' new executor.
Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins
Imports ZenroRo.WellaVan.Transfer.LiveData.Providers
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Public NotInheritable Class TaskExecutorFactory

    <ImportingConstructor()>
    Public Sub New(<ImportMany> providers As IEnumerable(Of Lazy(Of IDataProvider, IDataExportMetadata)) _
                   , <Import> transforms As DataFactories.DataTransformFactory)

        If providers Is Nothing Then
            Throw New ArgumentNullException("providers")
        End If
        If transforms Is Nothing Then
            Throw New ArgumentNullException("transforms")
        End If

        _providers = providers
        _transforms = transforms

    End Sub


    <TaskExecutorAttribute("Live Data")>
    Public Function Create(task As SustainedTask, fileNameResolver As Func(Of TaskFile, String)) As ITaskExecutor

        ' The null check runs first so the later branches can safely read task.Schedule and
        ' task.Info.
        If task Is Nothing Then
            Throw New ArgumentNullException("task")

        ElseIf Not TypeOf task.Schedule Is SustainedSchedule Then
            Throw New ArgumentException("Invalid schedule type", "task")

        ElseIf Not TypeOf task.Info Is LiveDataTaskInfo Then
            Throw New ArgumentException("Invalid info type", "task")

        ElseIf fileNameResolver Is Nothing Then
            Throw New ArgumentNullException("fileNameResolver")
        End If

        ' The file provider works with plain names, so each name is wrapped in a TaskFile before
        ' it reaches the resolver.
        Dim fileProvider As New FileDataProvider(Function(s) fileNameResolver(New TaskFile() With {.Name = s}))

        Return New TaskExecutor(task, New DataFactories.DataProviderFactory(fileProvider, _providers), _transforms)
    End Function


    Private ReadOnly _providers As IEnumerable(Of Lazy(Of IDataProvider, IDataExportMetadata))

    Private ReadOnly _transforms As DataFactories.DataTransformFactory

End Class
