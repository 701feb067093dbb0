Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.Configuration
Imports System.IO
Imports System.ServiceProcess

''' <summary>
''' Composes the service and its plug-ins and runs it as a service.
''' </summary>
Friend Module Program

    ''' <summary>
    ''' The service's own folder inside Example Devices under the application data folder: its
    ''' settings, targets and tasks, the task files (in Tasks) and the logs.
    ''' </summary>
    Friend ReadOnly Property UserDirectory As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Example Devices", "WellaVan Transfer")
        End Get
    End Property

    ''' <summary>
    ''' Catalogs the service exe and the plug-in assemblies beside it, and adds the values the parts
    ''' import. The LogManager imports data into UserDirectory (tasks.xml, targets.xml) and task
    ''' files into its Tasks folder, so the serializer and the task file managers use the same.
    ''' </summary>
    Friend Function CreateContainer(serviceBaseAddress As String) As CompositionContainer
        Dim exe = GetType(Program).Assembly
        Dim catalog As New AggregateCatalog(New AssemblyCatalog(exe), New DirectoryCatalog(Path.GetDirectoryName(exe.Location), "ZenroRo.*.dll"))
        Dim container As New CompositionContainer(catalog)
        Dim batch As New CompositionBatch()
        batch.AddExportedValue(ConfigurationValues.ServiceBaseAddress, serviceBaseAddress)
        batch.AddExportedValue(ConfigurationValues.SerializationDirectory, UserDirectory)
        batch.AddExportedValue("TaskFileBaseDirectory", Path.Combine(UserDirectory, "Tasks"))
        container.Compose(batch)
        Return container
    End Function

    Sub Main()
        Using container = CreateContainer(ConfigurationManager.AppSettings(ConfigurationValues.ServiceBaseAddress))
            Using host As New WinServiceHost(SerializationOptions.All)
                container.ComposeParts(host.Service)
                ServiceBase.Run(host)
            End Using
        End Using
    End Sub
End Module
