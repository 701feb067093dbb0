Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.ServiceModel
Imports System.Threading
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Provides the interface to manage log file data transfer.
''' </summary>
<ServiceBehavior(IncludeExceptionDetailInFaults:=True, InstanceContextMode:=InstanceContextMode.Single)>
Friend NotInheritable Class LogManager
    Implements IServiceLogManager
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service")
    Private ReadOnly _directory As String
    Private ReadOnly _serializer As IManagerSerializer
    Private ReadOnly _tasks As ITaskManager
    Private ReadOnly _targets As ITargetManager

    Public Sub New(directory As String, serializer As IManagerSerializer, tasks As ITaskManager, targets As ITargetManager)
        If directory Is Nothing Then
            Throw New ArgumentNullException("directory")
        End If
        If String.IsNullOrWhiteSpace(directory) Then
            Throw New ArgumentException("Log directory cannot be blank.", "directory")
        End If
        If serializer Is Nothing Then
            Throw New ArgumentNullException("serializer")
        End If
        If tasks Is Nothing Then
            Throw New ArgumentNullException("tasks")
        End If
        If targets Is Nothing Then
            Throw New ArgumentNullException("targets")
        End If

        Me._directory = directory
        Me._serializer = serializer
        Me._tasks = tasks
        Me._targets = targets
    End Sub

    ''' <summary>
    ''' Deletes all but the newest stored log files to reduce storage usage on devices.
    ''' </summary>
    Public Sub DeleteLogs() Implements IServiceLogManager.DeleteLogs
        If Not Directory.Exists(Me._directory) Then
            Return
        End If

        _trace.TraceEvent(TraceEventType.Information, 0, "Deleting logs")

        ' Keeps the two most recently written .log files and deletes the rest; with five logs
        ' present, the three oldest go.
        For Each logInfo In Directory.GetFiles(Me._directory, "*.log").Select(Function(name) New FileInfo(name)).OrderByDescending(Function(info) info.LastWriteTime).Skip(2)
            ' Locked or protected files are skipped silently, so one failure does not stop the
            ' remaining deletions.
            Try
                File.Delete(logInfo.FullName)
            Catch ex As UnauthorizedAccessException

            Catch iex As IOException

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Gets data for a specific log file.
    ''' </summary>
    ''' <param name="name">Name of log file to get.</param>
    ''' <returns>Log file data.</returns>
    Public Function GetLogData(name As String) As Stream Implements IServiceLogManager.GetLogData
        Dim path = GetLogPath(name)
        If Not File.Exists(path) Then
            Return Nothing
        End If
        ' FileShare.ReadWrite lets the log be read while a writer still has it open. The caller
        ' owns and must close the returned stream.
        Return New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
    End Function

    ''' <summary>
    ''' Gets the names of log files present in the managed directory.
    ''' </summary>
    ''' <returns>Names of available log files.</returns>
    Public Function GetLogNames() As String() Implements IServiceLogManager.GetLogNames
        If Not Directory.Exists(Me._directory) Then
            Return New String() {}
        End If

        ' Names come back without the extension, which is the form GetLogData takes; ".log" is
        ' added again there.
        Return Directory.GetFiles(Me._directory, "*.log").Select(Function(fullName) Path.GetFileNameWithoutExtension(fullName)).ToArray()
    End Function

    ''' <summary>
    ''' Gets the transfer target data from the service.
    ''' </summary>
    ''' <returns>Raw XML data serialized from service instance.</returns>
    Public Function GetTargetData() As Stream Implements IServiceLogManager.GetTargetData
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Exporting target data")
        Dim data = New MemoryStream()
        Me._serializer.Export(Me._targets, data)
        ' Rewound so the caller reads from the start of the exported data.
        data.Seek(0, SeekOrigin.Begin)
        Return data
    End Function

    ''' <summary>
    ''' Gets the transfer task data from the service.
    ''' </summary>
    ''' <returns>Raw XML data serialized from service instance.</returns>
    Public Function GetTaskData() As Stream Implements IServiceLogManager.GetTaskData
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Exporting task data")
        Dim data = New MemoryStream()
        Me._serializer.Export(Me._tasks, data)
        data.Seek(0, SeekOrigin.Begin)
        Return data
    End Function

    ''' <summary>
    ''' Updates transfer task data in the service.
    ''' </summary>
    ''' <param name="data">Serialized task configuration.</param>
    Public Sub ImportTasks(data As Stream) Implements IServiceLogManager.ImportTasks
        Me.ImportData(data, DataImportOptions.Tasks)
    End Sub

    ''' <summary>
    ''' Updates transfer target data in the service.
    ''' </summary>
    ''' <param name="data">Serialized target configuration.</param>
    Public Sub ImportTargets(data As Stream) Implements IServiceLogManager.ImportTargets
        Me.ImportData(data, DataImportOptions.Targets)
    End Sub

    ''' <summary>
    ''' Updates all service data.
    ''' </summary>
    ''' <param name="data">Serialized service configuration.</param>
    Public Sub ImportData(data As Stream) Implements IServiceLogManager.ImportData
        Me.ImportData(data, DataImportOptions.All)
    End Sub

    Private Sub ImportData(data As Stream, options As DataImportOptions)
        If data Is Nothing Then
            Throw New ArgumentNullException("data")
        End If

        'protect stream for processing
        _trace.TraceEvent(TraceEventType.Information, 0, "Data import requested")
        ' The archive is read more than once, for validation and then for extraction, and ZipFile
        ' needs a seekable stream, so the caller's stream is copied to memory and closed at once.
        Dim dataCopy = New MemoryStream()
        data.CopyTo(dataCopy)
        dataCopy.Seek(0, SeekOrigin.Begin)
        data.Close()
        _trace.TraceEvent(TraceEventType.Information, 0, "Import data copied")

        ' A targets-only import writes just the fixed file targets.xml, so entry paths need
        ' checking only for the other modes.
        If options <> DataImportOptions.Targets Then
            ValidateEntryPaths(dataCopy, Me._directory)
        End If

        'Notify clients data import has begun. Data in manager is seemingly intact
        'at this point and still available.
        Me.OnImportingData()

        _trace.TraceEvent(TraceEventType.Verbose, 0, "Import data read, {0} bytes", dataCopy.Length)

        Dim extractor = New FastZip()
        extractor.RestoreAttributesOnExtract = True
        extractor.RestoreDateTimeOnExtract = True
        Select Case options
            Case DataImportOptions.Tasks
                'Extract imported tasks to temporary directory to avoid destroying
                'any new tasks which may have been added while import is in progress.
                Using temporary = New TemporaryDirectory()
                    ValidateEntryPaths(dataCopy, temporary.Directory)
                    ' The lambda is the overwrite confirmation, consulted only when a file already
                    ' exists in the fresh temporary directory; it declines to overwrite
                    ' targets.xml. The last argument leaves dataCopy open.
                    extractor.ExtractZip(dataCopy, temporary.Directory, FastZip.Overwrite.Prompt, Function(fileName) Not String.Equals(Path.GetFileName(fileName), "targets.xml", StringComparison.OrdinalIgnoreCase), ".", ".*", True, False)

                    'remove any existing tasks
                    Dim taskDirectory = Path.Combine(Me._directory, "Tasks")
                    If Not Directory.Exists(taskDirectory) Then
                        Directory.CreateDirectory(taskDirectory)
                    End If

                    Dim importedTaskDirectory = Path.Combine(temporary.Directory, "Tasks")

                    Dim tasksFileName = Path.Combine(Me._directory, "tasks.xml")
                    Dim currentTasks = If(File.Exists(tasksFileName), XElement.Load(tasksFileName), New XElement("Tasks"))
                    ' A current Task without a parsable Id throws here, before tasks.xml is
                    ' rewritten.
                    Dim usedTaskIds = New HashSet(Of Guid)(currentTasks.Elements("Task").Select(Function(t) Guid.Parse(t.<Id>.Value)))

                    'update any imported task with duplicated Id to new Id
                    Dim importedTasks = XElement.Load(Path.Combine(temporary.Directory, "tasks.xml")).Elements("Task").ToList()
                    For Each importedTask In importedTasks
                        Dim idElement = importedTask.Element("Id")
                        Dim taskId = Guid.Parse(idElement.Value)
                        If usedTaskIds.Contains(taskId) Then
                            'assign new identifier for imported task and move any associated logs to be consistent with id
                            Dim newId As Guid
                            ' Repeats until the new id clashes with no current task.
                            Do
                                newId = Guid.NewGuid()
                            Loop While usedTaskIds.Contains(newId)
                            ' The log folder path is taken from the old id before the element
                            ' value is overwritten below.
                            Dim oldDirectory = Path.Combine(importedTaskDirectory, idElement.Value)

                            idElement.Value = newId.ToString()
                            If Directory.Exists(oldDirectory) Then
                                ' The folder is renamed so the Tasks subfolder still matches the
                                ' task's new id.
                                Directory.Move(oldDirectory, Path.Combine(importedTaskDirectory, newId.ToString()))
                            End If
                        End If

                        'Targets were stripped from imported file
                        importedTask.Element("Targets").RemoveAll()
                    Next

                    'update the task configuration file
                    currentTasks.Add(importedTasks)
                    ' The imported tasks are appended to the current ones; existing tasks are
                    ' never replaced.
                    currentTasks.Save(tasksFileName)

                    'Add empty targets file if none exists. These will be updated
                    'in a different operation.
                    Dim targetsFile = Path.Combine(Me._directory, "targets.xml")
                    If Not File.Exists(targetsFile) Then
                        Dim targetData = New XElement("Targets")
                        targetData.Save(targetsFile)
                    End If

                    'update task log files
                    If Directory.Exists(importedTaskDirectory) Then
                        For Each importedDirectory In Directory.GetDirectories(importedTaskDirectory)
                            ' Directory.Move throws IOException if a folder with that id already
                            ' exists in the task directory, and tasks.xml has already been saved
                            ' by then.
                            Directory.Move(importedDirectory, Path.Combine(taskDirectory, Path.GetFileName(importedDirectory)))
                        Next
                    End If
                End Using
            Case DataImportOptions.Targets
                'only care about target data, so just copy that over
                Using input = New ZipInputStream(dataCopy)
                    ' Only an entry named exactly targets.xml, case ignored, at the archive root
                    ' is used. Without one, the current targets file is left as it is.
                    Dim entry = input.GetNextEntry()
                    While (entry IsNot Nothing)
                        If String.Equals(entry.Name, "targets.xml", StringComparison.OrdinalIgnoreCase) Then
                            ' FileMode.Create truncates the current targets file before the entry
                            ' is copied over it.
                            Using output = New FileStream(Path.Combine(Me._directory, "targets.xml"), FileMode.Create, FileAccess.Write, FileShare.None)
                                input.CopyTo(output)
                                ' Stops at the first matching entry, so later duplicates are
                                ' ignored.
                                Exit While
                            End Using
                        End If

                        input.CloseEntry()
                        entry = input.GetNextEntry()
                    End While
                End Using
                'Add empty tasks file if none exists, so the targets load with it.
                Dim tasksFile = Path.Combine(Me._directory, "tasks.xml")
                If Not File.Exists(tasksFile) Then
                    Dim taskData = New XElement("Tasks")
                    taskData.Save(tasksFile)
                End If
            Case DataImportOptions.All
                'extract all data as-is, overwriting any current data
                extractor.ExtractZip(dataCopy, Me._directory, FastZip.Overwrite.Always, Nothing, ".", ".*", True, False)
        End Select
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Import extraction complete")

        'Notify clients data import has completed. Data has been replaced and
        'is now stable.
        Me.OnDataImported()
    End Sub

    ''' <summary>
    ''' Provides a hack to strip out all Targets references in a Tasks file.
    ''' </summary>
    Public Shared Function TransformTasksFile(node As XNode) As Object
        ' Rebuilds the tree recursively and empties every element named Targets at any depth. For
        ' example, <Task><Id/><Targets><T/></Targets></Task> becomes <Task><Id/><Targets/></Task>.
        ' Nodes that are not elements, such as text, pass through unchanged.
        Dim element = TryCast(node, XElement)
        If element Is Nothing Then
            Return node
        ElseIf String.Equals(element.Name.LocalName, "Targets", StringComparison.Ordinal) Then
            ' The replacement has no namespace and no attributes, whatever the original carried.
            Return New XElement("Targets")
        End If

        Return New XElement(element.Name, element.Attributes(), element.Nodes().Select(AddressOf TransformTasksFile))
    End Function

    ''' <summary>
    ''' Exports all transfer service data from the service.
    ''' </summary>
    ''' <returns>Service data configuration.</returns>
    Public Function ExportData() As Stream Implements IServiceLogManager.ExportData
        Dim data = New MemoryStream()
        Using zip = New ZipOutputStream(data)
            ' Disposing the zip stream writes the archive's central directory but leaves data
            ' open, so it can be rewound and returned.
            zip.IsStreamOwner = False
            ' These root entry names are the ones the import modes look for.
            PutNextEntry(zip, "targets.xml", Me.GetTargetData())
            PutNextEntry(zip, "tasks.xml", Me.GetTaskData())

            For Each task In Me._tasks.GetItems()
                ' Only folders of currently managed tasks are exported, and only their top-level
                ' files. Subfolders are not included.
                Dim taskDirectory = Path.Combine(Me._directory, "Tasks", task.Id.ToString())
                If Not Directory.Exists(taskDirectory) Then
                    Continue For
                End If

                For Each fileName In Directory.GetFiles(taskDirectory)
                    Using source = File.OpenRead(fileName)
                        Dim entry = New ZipEntry(Path.Combine("Tasks", task.Id.ToString(), Path.GetFileName(fileName)))
                        ' The file time is kept so that RestoreDateTimeOnExtract can restore it on
                        ' import.
                        entry.DateTime = File.GetLastWriteTime(fileName)
                        zip.PutNextEntry(entry)
                        source.CopyTo(zip)
                        zip.CloseEntry()
                    End Using
                Next
            Next
        End Using
        data.Seek(0, SeekOrigin.Begin)
        Return data
    End Function

    ''' <summary>
    ''' Restarts the service.
    ''' </summary>
    Public Sub RestartService() Implements IServiceLogManager.RestartService
        _trace.TraceEvent(TraceEventType.Warning, 0, "Restarting service")
        RaiseEvent ImportingData(Me, EventArgs.Empty)
        ' The service is a single WCF instance with the default single concurrency, so this
        ' ten-second pause also holds back every other call to it.
        Thread.Sleep(10000)
        RaiseEvent DataImported(Me, EventArgs.Empty)
    End Sub

    Private Sub OnImportingData()
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Preparing for data import")
        RaiseEvent ImportingData(Me, EventArgs.Empty)
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Data import preparation complete")
    End Sub

    ''' <summary>
    ''' Notifies subscribers the service is preparing to import data. Any
    ''' subsequent processing taking place on incoming data will be delayed
    ''' until the import completes.
    ''' </summary>
    Public Event ImportingData As EventHandler

    Private Sub OnDataImported()
        _trace.TraceEvent(TraceEventType.Information, 0, "Data import completed")
        RaiseEvent DataImported(Me, EventArgs.Empty)
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Data import completion signalled")
    End Sub

    ''' <summary>
    ''' Notifies subscribers a service data update has completed. Any processing
    ''' delayed by a call to <see cref="E:ImportingData"/>
    ''' can be resumed at this time.
    ''' </summary>
    Public Event DataImported As EventHandler

    Private Function GetLogPath(name As String) As String
        If name Is Nothing Then
            Throw New ArgumentNullException("name")
        ElseIf String.IsNullOrWhiteSpace(name) Then
            Throw New ArgumentException("Log name cannot be blank.", "name")
        End If

        ' Any folder and extension in name are dropped, so "sub\a.txt" resolves to "a.log"
        ' directly in the log directory.
        Return Path.Combine(Me._directory, Path.GetFileNameWithoutExtension(name) + ".log")
    End Function

    Private Shared Sub ValidateEntryPaths(data As Stream, targetDirectory As String)
        ' A single trailing separator is appended so the prefix check cannot match a sibling
        ' folder. With base C:\Logs\, an entry resolving to C:\LogsOld\x is rejected. An entry
        ' such as "..\x" or an absolute path elsewhere also throws.
        Dim basePath = Path.GetFullPath(targetDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar
        Using zip = New ZipFile(data)
            ' The stream is kept open and rewound below, so extraction can read the same data
            ' afterwards.
            zip.IsStreamOwner = False
            For Each entry As ZipEntry In zip
                Dim entryPath = Path.GetFullPath(Path.Combine(basePath, entry.Name))
                If Not entryPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("Archive entry path is outside the target directory.")
                End If
            Next
        End Using
        data.Seek(0, SeekOrigin.Begin)
    End Sub

    Private Shared Sub PutNextEntry(zip As ZipOutputStream, name As String, data As Stream)
        zip.PutNextEntry(New ZipEntry(name))
        ' The copy starts at the current position, which is why the export methods rewind their
        ' streams.
        data.CopyTo(zip)
        zip.CloseEntry()
    End Sub

    Private NotInheritable Class TemporaryDirectory
        Implements IDisposable

        Private ReadOnly _directory As String

        Public Sub New()
            ' A random name under the temp path. Dispose deletes the folder with everything still
            ' left in it.
            Dim tempDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            System.IO.Directory.CreateDirectory(tempDirectory)
            Me._directory = tempDirectory
        End Sub

        Public ReadOnly Property Directory As String
            Get
                Return Me._directory
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If System.IO.Directory.Exists(Me._directory) Then
                System.IO.Directory.Delete(Me._directory, True)
            End If
        End Sub
    End Class
End Class
