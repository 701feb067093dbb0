' Stores the task manager, the target manager and the service settings as XML files in one
' directory, and loads them back at startup. Serialize writes the settings first, then targets,
' then tasks, and after each main file is written it is copied over its backup file. Deserialize
' reads the settings on a best-effort basis, then loads targets before tasks. When a main file
' fails to load it falls back to the backup file, and if that also fails it archives the main
' files. Type-specific payloads go to MEF-imported serializers chosen by each item's type string.
' Schedules and recurrences are built here, and the nested RecurrenceSerializer turns recurrences
' into elements and back.
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq.Expressions
Imports System.Globalization
Imports System.Reflection
Imports System.Xml.Linq
Imports System.Windows.Media
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.ComponentModel.Composition

''' <summary>
''' Handles serialization of manager contents to a standard set of file names.
''' </summary>
<Export(GetType(IManagerSerializer))>
Friend NotInheritable Class XmlManagerSerializer
    Implements IManagerSerializer

    ''' <summary>
    ''' A single shared trace source for all instances; every failure path below is logged here and
    ''' then either swallowed or rethrown, as each method decides.
    ''' </summary>
    Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service")

    ''' <summary>
    ''' The main and backup file names are each joined to _directory, so every file this class reads
    ''' or writes sits in one folder.
    ''' </summary>
    Private Const SettingsFileName As String = "settings.xml"
    Private Const TaskFileName As String = "tasks.xml"
    Private Const BackupTaskFileName As String = "tasks.backup.xml"
    Private Const TargetFileName As String = "targets.xml"
    Private Const BackupTargetFileName As String = "targets.backup.xml"

    ''' <summary>
    ''' Holds the directory used by this instance to store its files.
    ''' </summary>
    Private ReadOnly _directory As String

    ''' <summary>
    ''' The imports are Lazy, so a plugin serializer is only created when .Value is first read; the
    ''' metadata supplies the type string used for matching, and for tasks also the schedule kind.
    ''' </summary>
    Private ReadOnly _taskSerializers As IEnumerable(Of Lazy(Of IXmlItemSerializer(Of Task), ITaskInfoSerializerMetadata))
    Private ReadOnly _targetSerializers As IEnumerable(Of Lazy(Of IXmlItemSerializer(Of Target), ITransferItemMetadata))
    ''' <summary>
    ''' Every configurable owns one child element of the settings file, found by its ElementName.
    ''' </summary>
    Private ReadOnly _configurables As IEnumerable(Of Lazy(Of IXmlConfigurable))

    ''' <summary>
    ''' Creates a new instance of this class which will serialize to and deserialize files from the given directory; if no directory is given, then use our
    ''' default location.
    ''' </summary>
    ''' <param name="directory"></param>
    ''' <param name="taskSerializers">Serializers used to handle <see cref="SustainedTask"/> data.</param>
    ''' <param name="targetSerializers">Serializers used to handle <see cref="Target"/> data.</param>
    <ImportingConstructor>
    Public Sub New(<Import("SerializationDirectory", AllowDefault:=True)> directory As String,
                   <ImportMany()> taskSerializers As IEnumerable(Of Lazy(Of IXmlItemSerializer(Of Task), ITaskInfoSerializerMetadata)),
                   <ImportMany()> targetSerializers As IEnumerable(Of Lazy(Of IXmlItemSerializer(Of Target), ITransferItemMetadata)),
                   <ImportMany()> configurables As IEnumerable(Of Lazy(Of IXmlConfigurable)))
        ' Default to app data folder if none is given.
        If String.IsNullOrWhiteSpace(directory) Then _directory = Program.UserDirectory Else _directory = directory
        ' This runs before the existence check below, so a missing directory is normally created
        ' first; if creation or migration fails, EnsureFilesExist rethrows and the constructor
        ' fails.
        EnsureFilesExist()

        _trace.TraceEvent(TraceEventType.Verbose, 0, "Serializing files to {0}.", _directory)
        ' This is reached only after EnsureFilesExist returned without error, so the exception
        ' covers a directory that still cannot be seen after creation.
        If Not IO.Directory.Exists(_directory) Then Throw New ArgumentException("Serialization directory does not exist.", NameOf(directory))

        _taskSerializers = taskSerializers
        _targetSerializers = targetSerializers
        _configurables = configurables
    End Sub

    ''' <summary>
    ''' Ensures the existence of the directory and movement of legacy files to it.
    ''' </summary>
    Private Sub EnsureFilesExist()
        Try
            If Not Directory.Exists(_directory) Then
                _trace.TraceEvent(TraceEventType.Information, 0, "Creating app data directory.")
                Directory.CreateDirectory(_directory)
            End If

            'Moves any targets/tasks from the old location to the new one.
            Dim exeFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            Dim legacyTaskFileLocation = Path.Combine(exeFolder, TaskFileName)
            Dim legacyTargetFileLocation = Path.Combine(exeFolder, TargetFileName)
            Dim newTaskFileLocation = Path.Combine(_directory, TaskFileName)
            Dim newTargetFileLocation = Path.Combine(_directory, TargetFileName)

            ' Migration needs both main files to be absent and both legacy files to be present, so
            ' a half-migrated folder is never overwritten and a lone legacy file is ignored.
            If Not File.Exists(newTaskFileLocation) AndAlso Not File.Exists(newTargetFileLocation) AndAlso
               File.Exists(legacyTaskFileLocation) AndAlso File.Exists(legacyTargetFileLocation) Then
                _trace.TraceEvent(TraceEventType.Information, 0, "Copying converted task files to app data directory.")
                ' The legacy files are copied, not moved; the guard above keeps File.Copy from
                ' hitting an existing destination.
                File.Copy(legacyTaskFileLocation, newTaskFileLocation)
                File.Copy(legacyTargetFileLocation, newTargetFileLocation)
            End If
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Error, 0, "Task files could not be copied to app data directory.{0}{1}", Environment.NewLine, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Uses MEF to locate the best-matched <see cref="Task"/> serializer for the given type (<see cref="SustainedTask"/> or <see cref="BurstTask"/>)
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns>The located serializer; otherwise, <c>Nothing</c>, if no matches were found.</returns>
    Private Function GetTaskSerializer(type As String) As Lazy(Of IXmlItemSerializer(Of Task), ITaskInfoSerializerMetadata)
        ' Matching is ordinal and case-sensitive on Metadata.Type, and the first match in import
        ' order wins. The Lazy wrapper is returned, not its value, because DeserializeTasks needs
        ' the Schedule and IgnoreUpdateFrequency metadata.
        Dim serializer As Lazy(Of IXmlItemSerializer(Of Task), ITaskInfoSerializerMetadata) =
                _taskSerializers.FirstOrDefault(Function(p) String.Equals(p.Metadata.Type, type, StringComparison.Ordinal))
        If serializer Is Nothing Then _trace.TraceEvent(TraceEventType.Warning, 0, "No serializer found for task of type {0}.", type)
        Return serializer
    End Function

    ''' <summary>
    ''' Uses MEF to locate the best-matched <see cref="Target"/> serializer for the given type.
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns>The located serializer; otherwise, <c>Nothing</c>, if no matches were found.</returns>
    Private Function GetTargetSerializer(type As String) As IXmlItemSerializer(Of Target)
        ' Only the matching candidate's Value is forced, so target plugins of other types are not
        ' created here.
        Dim serializer As IXmlItemSerializer(Of Target) = (From p In _targetSerializers
                                                           Where String.Equals(p.Metadata.Type, type, StringComparison.Ordinal)
                                                           Select p.Value).FirstOrDefault
        If serializer Is Nothing Then _trace.TraceEvent(TraceEventType.Warning, 0, "No serializer found for target of type {0}.", type)
        Return serializer
    End Function

    ''' <summary>
    ''' Uses MEF to locate the best matched target data serializer for the given element name.
    ''' </summary>
    ''' <param name="elementName"></param>
    ''' <returns>The located serializer; otherwise, <c>Nothing</c>, if no matches were found.</returns>
    Private Function GetTargetDataSerializer(elementName As String) As IXmlDataSerializer
        ' Unlike the two lookups above, this forces every target serializer's Value and keeps
        ' those that also implement IXmlDataSerializer, matching on ElementName rather than
        ' metadata. Returns Nothing with no log when none match, and the caller then skips the
        ' element.
        Return (From p In _targetSerializers.Select(Function(t) t.Value).OfType(Of IXmlDataSerializer)()
                Where String.Equals(p.ElementName, elementName, StringComparison.Ordinal)).FirstOrDefault
    End Function

    ''' <summary>
    ''' Creates a copy of the current data files to backup when bad data is detected while deserializing.
    ''' </summary>
    Private Sub BackupInvalidFiles()
        ' Each failure gets its own UTC-timestamped folder under BadData, at one-second
        ' resolution, so earlier archives are not overwritten unless two failures fall in the same
        ' second.
        Dim backupPath As String = Path.Combine(_directory, "BadData", DateTime.UtcNow.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture))
        Try
            If Not Directory.Exists(backupPath) Then
                Directory.CreateDirectory(backupPath)
            End If
        Catch e As Exception
            _trace.TraceEvent(TraceEventType.Error, 0, "Could not create a directory for bad data files.{0}{1}", Environment.NewLine, e)
            Return
        End Try

        Try
            ' Only the main files are archived, not the .backup copies; copy errors are logged and
            ' swallowed, so Deserialize still returns normally with empty managers.
            File.Copy(Path.Combine(_directory, TargetFileName), Path.Combine(backupPath, TargetFileName))
            File.Copy(Path.Combine(_directory, TaskFileName), Path.Combine(backupPath, TaskFileName))
            _trace.TraceEvent(TraceEventType.Warning, 0, "Created backup of bad data files; running without data.")
        Catch e As Exception
            _trace.TraceEvent(TraceEventType.Error, 0, "Could not copy bad data files.{0}{1}", Environment.NewLine, e)
        End Try
    End Sub

    ''' <summary>
    ''' Deserialize the contents into the given manager.
    ''' </summary>
    ''' <param name="tasks"></param>
    ''' <param name="targets"></param>
    Public Sub Deserialize(tasks As ITaskManager, targets As ITargetManager) Implements IManagerSerializer.Deserialize

        ' Load the settings if it exists.
        Dim settingsFilePath As String = Path.Combine(_directory, SettingsFileName)
        ' A missing settings file is skipped silently, and configurables then keep whatever state
        ' they were created with.
        If File.Exists(settingsFilePath) Then
            Try
                ' A root with exactly one child named TransferRetryCount is treated as the legacy
                ' format; any other shape goes to the per-configurable branch.
                Dim settingsData As XElement = XElement.Load(settingsFilePath)

                'Support legacy format for old settings file.
                If settingsData.Elements.Count = 1 AndAlso
                   settingsData.Elements.First.Name = "TransferRetryCount" Then

                    ' In the legacy format, only the first configurable whose value is an
                    ' ExecutionManager receives the setting.
                    Dim execution = (From c In _configurables
                                     Let v = TryCast(c.Value, ExecutionManager)
                                     Where v IsNot Nothing
                                     Select v).FirstOrDefault

                    If execution IsNot Nothing Then
                        With execution
                            ' The retry count is parsed with the invariant culture, and 2 is
                            ' passed as the fallback value to ParseOrDefault.
                            .TransferRetryCount = settingsData.Elements("TransferRetryCount").ParseOrDefault(Function(s As String) Integer.Parse(s, CultureInfo.InvariantCulture), 2)
                        End With
                    Else
                        _trace.TraceEvent(TraceEventType.Warning, 0, "Execution manager was not found in configurables.")
                    End If
                Else
                    ' Each configurable reads only its own element by name. A missing element is a
                    ' warning, not an error, so one configurable's absence does not stop the
                    ' others.
                    For Each configurable In _configurables
                        Dim data As XElement = settingsData.Elements(configurable.Value.ElementName).FirstOrDefault
                        If data Is Nothing Then
                            _trace.TraceEvent(TraceEventType.Warning, 0, "Configuration data element {0} was missing.", configurable.Value.ElementName)
                        Else
                            ' An exception here jumps to the catch below and skips the remaining
                            ' configurables, but those already deserialized keep their new values.
                            configurable.Value.Deserialize(data, Nothing)
                        End If
                    Next
                End If
            Catch ex As Exception
                'just ignore settings exceptions, is best effort.
                _trace.TraceEvent(TraceEventType.Error, 0, "Invalid service settings file" & Environment.NewLine & ex.ToString())
            End Try
        End If
        Dim targetsFileName As String = Path.Combine(_directory, TargetFileName)
        Dim targetsFileNameBackup As String = Path.Combine(_directory, BackupTargetFileName)
        Dim tasksFileName As String = Path.Combine(_directory, TaskFileName)
        ' Loading goes ahead only when each pair has at least one file, either main or backup;
        ' otherwise nothing is loaded and the service starts empty without archiving anything.
        Dim tasksFileNameBackup As String = Path.Combine(_directory, BackupTaskFileName)


        'If targets exists then deserialize targets
        If (File.Exists(targetsFileName) OrElse File.Exists(targetsFileNameBackup)) AndAlso
            (File.Exists(tasksFileName) OrElse File.Exists(tasksFileNameBackup)) Then
            ' Targets are loaded before tasks. If the target backup also fails, the exception
            ' reaches the outer catch, so tasks are not loaded at all.
            Try
                'Try to deserialize the targets.
                Try

                    DeserializeTargets(targetsFileName, targets)
                Catch ex As Exception
                    ' A missing main file also ends up here, because XElement.Load throws; this
                    ' lets a lone backup file be used.
                    _trace.TraceEvent(TraceEventType.Error, 0, "Main target file invalid; using backup. File Error: {0}", ex)

                    'If this fails, delete any targets that were deserialized, then try the bak file.
                    For Each t In targets.GetItems.ToList
                        targets.Delete(t.Id)
                    Next
                    ' Targets added before the main file failed are deleted first, so the backup
                    ' load starts from an empty manager and does not fail on duplicate ids.
                    DeserializeTargets(targetsFileNameBackup, targets)
                End Try

                'Try to deserialize the tasks.
                Try
                    DeserializeTasks(tasksFileName, tasks)
                Catch ex As Exception
                    _trace.TraceEvent(TraceEventType.Error, 0, "Main task file invalid; using backup. File Error: {0}", ex)

                    'If this fails, delete any tasks that were deserialized, then try the bak file.
                    For Each t In tasks.GetItems.ToList
                        tasks.Delete(t.Id)
                    Next
                    ' Tasks get the same cleanup-then-backup treatment as targets.
                    DeserializeTasks(tasksFileNameBackup, tasks)

                End Try
            Catch e As Exception
                'If anything goes wrong then just run without the data
                _trace.TraceEvent(TraceEventType.Error, 0, "Invalid data file; running without data. File Error: {0}", e)
                ' The managers may keep whatever was loaded before the failure; only the main
                ' files are archived for inspection.
                BackupInvalidFiles()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads in three passes over the file: plugin data elements, then plain targets, then groups.
    ''' Any parse or lookup error propagates so that Deserialize can switch to the backup.
    ''' </summary>
    Private Sub DeserializeTargets(fileName As String, targets As ITargetManager)

        Dim targetData As XElement = XElement.Load(fileName)
        ' Every root child other than Target or TargetGroup is handed to the data serializer whose
        ' ElementName matches, before any target is built; elements without a matching serializer
        ' are ignored.
        For Each dataElement As XElement In targetData.Elements.
                Where(Function(e) Not String.Equals(e.Name.ToString(), "Target", StringComparison.Ordinal) AndAlso
                      Not String.Equals(e.Name.ToString(), "TargetGroup", StringComparison.Ordinal))

            Dim serializer = GetTargetDataSerializer(dataElement.Name.ToString)
            If serializer IsNot Nothing Then
                serializer.Deserialize(dataElement)
            End If
        Next

        'Deserialize targets (this should occur after the plugins are completed initializing).
        For Each targetElement As XElement In targetData.Elements("Target")
            ' Value on an element sequence is the Visual Basic XML property that returns the first
            ' element's value, or Nothing when there is none.
            Dim targetType As String = targetElement.Elements("Type").Value
            Dim targetSerializer = GetTargetSerializer(targetType)
            If targetSerializer IsNot Nothing Then
                ' Targets whose type has no serializer are skipped with a warning. Only the first
                ' child of Info is passed on, which matches what Export writes, and a malformed Id
                ' makes Guid.Parse throw.
                targets.AddItem(New Target(targetType,
                                                 targetSerializer.Deserialize(targetElement.Elements("Info").First.Elements.First),
                                                 Guid.Parse(targetElement.Elements("Id").Value.ToString)) With {
                                                     .Name = targetElement.Elements("Name").Value
                                                 })
            End If
        Next

        'Deserialize target groups.
        For Each t As XElement In targetData.Elements("TargetGroup")
            ' Groups come after plain targets, so their child ids can be looked up in the manager
            ' as it has been filled so far.
            Dim group As New TargetGroup(Guid.Parse(t.Elements("Id").Value.ToString)) With {.Name = t.Elements("Name").Value}
            For Each c As XElement In t.Elements("Target")
                ' Child ids are resolved in the order they are listed; the written file places
                ' groups in the order TargetGroup.ContainSort returned.
                group.Children.Add(targets.GetItem(Guid.Parse(c.Value)))
            Next
            targets.AddItem(group)
        Next
    End Sub

    ''' <summary>
    ''' Builds one task per Task element. Tasks whose type has no serializer are skipped, and any
    ''' parse failure propagates so that Deserialize can fall back to the backup.
    ''' </summary>
    Private Sub DeserializeTasks(fileName As String, tasks As ITaskManager)
        Dim taskData As XElement = XElement.Load(fileName)
        For Each xmlTask As XElement In taskData.Elements("Task")
            Dim type As String = xmlTask.Elements("Type").Value
            Dim taskSerializer = GetTaskSerializer(type)
            If taskSerializer IsNot Nothing Then

                ' As with targets, only the first child of Info is the payload handed to the
                ' plugin.
                Dim info = taskSerializer.Value.Deserialize(xmlTask.Elements("Info").First.Elements.First)
                Dim id = Guid.Parse(xmlTask.Elements("Id").Value.ToString)
                Dim task As Task
                ' The schedule kind comes from the serializer's metadata, not from the file:
                ' Default builds a BurstTask, and any other value builds a SustainedTask that
                ' receives the IgnoreUpdateFrequency flag.
                If taskSerializer.Metadata.Schedule = ScheduleType.Default Then
                    task = New BurstTask(type, info, id)
                    ' DirectCast relies on the new task exposing a schedule of the matching kind,
                    ' which is then filled in place from the Burst child.
                    DeserializeBurstSchedule(xmlTask.Elements("Schedule").Elements("Burst").First, DirectCast(task.Schedule, BurstSchedule))
                Else
                    task = New SustainedTask(type, info, (taskSerializer.Metadata.IgnoreUpdateFrequency), id)
                    DeserializeSustainedSchedule(xmlTask.Elements("Schedule").Elements("Sustained").First, DirectCast(task.Schedule, SustainedSchedule))
                End If
                task.Name = xmlTask.Elements("Name").Value
                ' Read with the invariant culture to match Export; a missing element falls back to
                ' Date.MinValue.
                task.LastRunCompletion = xmlTask.Elements("LastRunCompletion").ParseOrDefault(Function(s As String) Date.Parse(s, CultureInfo.InvariantCulture), Date.MinValue)
                ' The text is expected as #AARRGGBB, as Export writes it. For example, #80FF0000
                ' gives A=128, R=255, G=0, B=0. A missing element falls back to Transparent.
                task.UIBackgroundColor = xmlTask.Elements("UIBackgroundColor").ParseOrDefault(Function(s As String)
                                                                                                                      Dim a = Byte.Parse(s.Substring(1, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
                                                                                                                      Dim r = Byte.Parse(s.Substring(3, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
                                                                                                                      Dim g = Byte.Parse(s.Substring(5, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
                                                                                                                      Dim b = Byte.Parse(s.Substring(7, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
                                                                                                                      Return Color.FromArgb(a, r, g, b)
                                                                                                                  End Function, Colors.Transparent)

                'load targets
                Dim guidBuffer = New HashSet(Of Guid)
                For Each xmlTarget As XElement In xmlTask.Elements("Targets").Elements("Target")
                    Dim targetId As Guid = Guid.Parse(xmlTarget.Attribute("id").Value)
                    ' HashSet.Add returns False for an id already seen, so duplicate target
                    ' references are kept once, in first-seen order.
                    If guidBuffer.Add(targetId) Then
                        task.Targets.Add(targetId)
                    End If
                Next

                ' The task is added only after it is fully built, so a parse failure part-way
                ' through adds nothing for that task.
                tasks.AddItem(task)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recurrence is optional and is left unchanged when absent. Inside it, start and
    ''' maxOccurrences are required and end is optional, matching what SerializeBurstSchedule
    ''' writes.
    ''' </summary>
    Private Shared Sub DeserializeBurstSchedule(data As XElement, schedule As BurstSchedule)
        ' Load Recurrence
        Dim rule As XElement = data.Elements("Recurrence").FirstOrDefault
        If rule IsNot Nothing Then
            ' The first child of Recurrence is the Daily, Weekly, Monthly or Yearly element; the
            ' attributes are applied to the recurrence only after it has been created.
            schedule.Recurrence = RecurrenceSerializer.Deserialize(rule.Elements.First)
            schedule.Recurrence.StartDate = Date.Parse(rule.Attribute("start").Value, CultureInfo.InvariantCulture)
            If rule.Attribute("end") IsNot Nothing Then
                schedule.Recurrence.EndDate = Date.Parse(rule.Attribute("end").Value, CultureInfo.InvariantCulture)
            End If
            schedule.Recurrence.MaxOccurrences = Integer.Parse(rule.Attribute("maxOccurrences").Value, CultureInfo.InvariantCulture)
        End If

        ' SendTime, RunTime and WaitToRun are required; a missing element gives a Nothing value,
        ' which these Parse calls reject, and the task load then fails.
        schedule.SendTime = Date.Parse(data.Elements("SendTime").Value, CultureInfo.InvariantCulture)
        schedule.RunTime = Date.Parse(data.Elements("RunTime").Value, CultureInfo.InvariantCulture)
        schedule.WaitToRun = Boolean.Parse(data.Elements("WaitToRun").Value)
    End Sub

    ''' <summary>
    ''' Fills an existing SustainedSchedule: the update frequency first, then both period lists,
    ''' each rebuilt from scratch.
    ''' </summary>
    Private Shared Sub DeserializeSustainedSchedule(data As XElement, schedule As SustainedSchedule)
        schedule.DisplayUpdateFrequency = TimeSpan.Parse(data.Attribute("updateFrequency").Value, CultureInfo.InvariantCulture)
        ' A zero frequency is replaced with one minute; for example, an attribute of 00:00:00 is
        ' stored as 00:01:00.
        If schedule.DisplayUpdateFrequency = TimeSpan.Zero Then
            schedule.DisplayUpdateFrequency = TimeSpan.FromMinutes(1)
        End If

        ' The lists are cleared before filling, so whatever the new task started with is replaced
        ' by exactly the periods in the file.
        schedule.ActivePeriods.Clear()
        For Each rule As XElement In data.Elements("Periods").Elements("Period")
            ' Active periods are times within a week, parsed by TimeOfWeek.Parse, while inactive
            ' periods below are full date-times parsed with the invariant culture.
            schedule.ActivePeriods.Add(New Range(Of TimeOfWeek)(TimeOfWeek.Parse(rule.Attribute("start").Value),
                                                           TimeOfWeek.Parse(rule.Attribute("end").Value)))
        Next

        schedule.InactivePeriods.Clear()
        For Each rule As XElement In data.Elements("InactivePeriods").Elements("Period")
            schedule.InactivePeriods.Add(New Range(Of DateTime)(DateTime.Parse(rule.Attribute("start").Value, CultureInfo.InvariantCulture),
                                                           DateTime.Parse(rule.Attribute("end").Value, CultureInfo.InvariantCulture)))
        Next
    End Sub

    ''' <summary>
    ''' Serialize the contents of the given manager.
    ''' </summary>
    ''' <param name="tasks"></param>
    ''' <param name="targets"></param>
    Public Sub Serialize(tasks As ITaskManager, targets As ITargetManager) Implements IManagerSerializer.Serialize
        ' Save the settings
        Dim settingsData As New XElement("TransferServiceSettings")
        ' Each configurable writes its own element into one root; a configurable that throws is
        ' logged and left out, and the others are still saved.
        For Each c In _configurables

            Dim elem As XElement
            Try
                ' Nothing is passed as the argument, the same way Deserialize passes Nothing back
                ' to each configurable.
                elem = c.Value.Serialize(Nothing)
            Catch ex As Exception
                _trace.TraceEvent(TraceEventType.Error, 0, "Could not serialize data for configurable with element name {0}: {1}", c.Value.ElementName, ex)
                Continue For
            End Try
            ' A name mismatch is logged but the element is still added; on load, configurables
            ' look up their element only by ElementName.
            If Not String.Equals(elem.Name.LocalName, c.Value.ElementName, StringComparison.Ordinal) Then
                _trace.TraceEvent(TraceEventType.Error, 0, "Configurable made element with name {0} instead of the expected {1}", elem.Name, c.Value.ElementName)
            End If

            settingsData.Add(elem)
        Next
        ' The settings are saved before targets and tasks, so a later failure still leaves the
        ' settings written.
        settingsData.Save(Path.Combine(_directory, SettingsFileName))


        ' Save targets
        Dim fileName As String = Path.Combine(_directory, TargetFileName)
        Dim fileNameBackup As String = Path.Combine(_directory, BackupTargetFileName)
        ' FileMode.Create truncates the main file. The backup is overwritten only after the export
        ' and close succeed, so a failed write leaves the previous backup for Deserialize to fall
        ' back on.
        Using stream = New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None)
            ' Export to current document.
            Export(targets, stream)
        End Using
        ' Copy to backup document.
        File.Copy(fileName, fileNameBackup, True)

        ' Save tasks
        fileName = Path.Combine(_directory, TaskFileName)
        fileNameBackup = Path.Combine(_directory, BackupTaskFileName)
        Using stream = New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None)
            ' Export to current document.
            Export(tasks, stream)
        End Using
        ' Copy to backup document.
        File.Copy(fileName, fileNameBackup, True)
    End Sub

    ''' <summary>
    ''' Exports the targets using a format that is not backwards-comparable.
    ''' </summary>
    ''' <param name="targets"></param>
    ''' <param name="output"></param>
    Public Sub Export(targets As ITargetManager, output As Stream) Implements IManagerSerializer.Export
        ' Writes plain targets, then groups, then plugin data elements under one Targets root;
        ' targets whose type has no serializer are dropped without an error.
        If targets Is Nothing Then Throw New ArgumentNullException(NameOf(targets))
        If output Is Nothing Then Throw New ArgumentNullException(NameOf(output))

        ' Save the contents of the target manager.
        Dim items As IEnumerable(Of Target) = targets.GetItems
        ' Groups and plain targets are split apart here, so no group is ever written as a plain
        ' Target element.
        Dim groups As IEnumerable(Of TargetGroup) = TargetGroup.ContainSort(items.OfType(Of TargetGroup))
        Dim nonGroupTargets As IEnumerable(Of Target) = items.Where(Function(t) TypeOf t Is TargetGroup = False)

        ' Groups store only their children's ids as Target elements, and Nothing children are
        ' skipped, which matches the id lookups in DeserializeTargets.
        Dim data As XElement = New XElement("Targets",
            (From t In nonGroupTargets
             Let serial = GetTargetSerializer(t.Type)
             Where serial IsNot Nothing
             Select New XElement("Target",
                                 New XElement("Id", t.Id),
                                 New XElement("Name", t.Name),
                                 New XElement("Type", t.Type),
                                 New XElement("Info", serial.Serialize(t.Info)))),
            (From t In groups
             Select New XElement("TargetGroup",
                                 New XElement("Id", t.Id),
                                 New XElement("Name", t.Name),
                                 (From c In t.Children
                                  Where c IsNot Nothing
                                  Select New XElement("Target", c.Id)))))

        'save the data elements.
        data.Add(From serial In _targetSerializers
                 Let s = TryCast(serial.Value, IXmlDataSerializer)
                 Where s IsNot Nothing
                 Select s.Serialize())

        ' Save to our stream.
        Using m As New MemoryStream()
            ' The document is fully built in memory before any byte reaches output, so a
            ' serialization error leaves output untouched; the stream is rewound so CopyTo starts
            ' at its beginning.
            data.Save(m)
            m.Seek(0, SeekOrigin.Begin)
            m.CopyTo(output)
        End Using
    End Sub

    ''' <summary>
    ''' Exports the tasks using a format that is not backwards-comparable and does not include target sets.
    ''' </summary>
    ''' <param name="tasks"></param>
    ''' <param name="output"></param>
    Public Sub Export(tasks As ITaskManager, output As Stream) Implements IManagerSerializer.Export
        If tasks Is Nothing Then Throw New ArgumentNullException(NameOf(tasks))
        ' Writes one Task element per task that has a serializer, in the layout DeserializeTasks
        ' reads; target references are written as id attributes.
        If output Is Nothing Then Throw New ArgumentNullException(NameOf(output))

        ' Save the contents of the task manager.

        Dim taskData As XElement = New XElement("Tasks",
            (From t In tasks.GetItems
             Let serial = GetTaskSerializer(t.Type)
             Where serial IsNot Nothing
             Select New XElement("Task",
                                 New XElement("Id", t.Id),
                                 New XElement("Name", t.Name),
                                 New XElement("Type", t.Type),
                                 New XElement("LastRunCompletion", t.LastRunCompletion.ToString(CultureInfo.InvariantCulture)),
                                 New XElement("Info", serial.Value.Serialize(t.Info)),
                                 New XElement("Targets", (From target In t.Targets
                                                          Select New XElement("Target", New XAttribute("id", target)))),
                                 New XElement("Schedule", SerializeSchedule(t.Schedule)),
                                 New XElement("UIBackgroundColor", "#" & t.UIBackgroundColor.A.ToString("X2", CultureInfo.InvariantCulture) &
                                                                    t.UIBackgroundColor.R.ToString("X2", CultureInfo.InvariantCulture) &
                                                                    t.UIBackgroundColor.G.ToString("X2", CultureInfo.InvariantCulture) &
                                                                    t.UIBackgroundColor.B.ToString("X2", CultureInfo.InvariantCulture)))))

        ' Same buffering as the target export: the XML is completed in memory, rewound, then
        ' copied to output.
        Using m As New MemoryStream()
            taskData.Save(m)
            m.Seek(0, SeekOrigin.Begin)
            m.CopyTo(output)
        End Using
    End Sub

    ''' <summary>
    ''' Serializes the given schedule.
    ''' </summary>
    ''' <param name="schedule"></param>
    ''' <returns></returns>
    Private Shared Function SerializeSchedule(schedule As Schedule) As XElement
        ' Only BurstSchedule and SustainedSchedule are supported; any other Schedule type throws,
        ' which aborts the whole task export.
        If schedule Is Nothing Then Throw New ArgumentNullException(NameOf(schedule))
        Dim burst As BurstSchedule = TryCast(schedule, BurstSchedule)
        If burst IsNot Nothing Then Return SerializeBurstSchedule(burst)

        Dim sustained As SustainedSchedule = TryCast(schedule, SustainedSchedule)
        If sustained IsNot Nothing Then Return SerializeSustainedSchedule(sustained)

        Throw New ArgumentException("Invalid schedule type")
    End Function

    ''' <summary>
    ''' Recurrence is written only when present. Adding Nothing to an XElement is ignored, so an
    ''' absent recurrence or end date leaves no node or attribute.
    ''' </summary>
    Private Shared Function SerializeBurstSchedule(schedule As BurstSchedule) As XElement
        Dim serializer As New RecurrenceSerializer()

        ' The recurrence's inner element comes from the visitor's matching Visit override and
        ' becomes the first child that DeserializeBurstSchedule passes back to Deserialize.
        Return New XElement("Burst",
                                 New XElement("SendTime", schedule.SendTime.ToString(CultureInfo.InvariantCulture)),
                                 New XElement("RunTime", schedule.RunTime.ToString(CultureInfo.InvariantCulture)),
                                 New XElement("WaitToRun", schedule.WaitToRun),
                                 If(schedule.Recurrence IsNot Nothing,
                                    New XElement("Recurrence", New XAttribute("start", schedule.Recurrence.StartDate.ToString(CultureInfo.InvariantCulture)),
                                                               If(schedule.Recurrence.EndDate.HasValue, New XAttribute("end", schedule.Recurrence.EndDate), Nothing),
                                                               New XAttribute("maxOccurrences", schedule.Recurrence.MaxOccurrences.ToString(CultureInfo.InvariantCulture)),
                                                               serializer.Visit(schedule.Recurrence)),
                                    Nothing))
    End Function

    ''' <summary>
    ''' Writes the update frequency with the invariant culture so that TimeSpan.Parse reads it back
    ''' the same way, plus each active and inactive period as start and end attributes.
    ''' </summary>
    Private Shared Function SerializeSustainedSchedule(schedule As SustainedSchedule) As XElement
        Return New XElement("Sustained", New XAttribute("updateFrequency", schedule.DisplayUpdateFrequency.ToString(Nothing, CultureInfo.InvariantCulture)),
                                 New XElement("Periods", From p In schedule.ActivePeriods
                                                         Select New XElement("Period", New XAttribute("start", p.Start), New XAttribute("end", p.End))),
                                 New XElement("InactivePeriods", From p In schedule.InactivePeriods
                                                                 Select New XElement("Period", New XAttribute("start", p.Start.ToString(CultureInfo.InvariantCulture)),
                                                                                               New XAttribute("end", p.End.ToString(CultureInfo.InvariantCulture))))
                                )
    End Function

    ''' <summary>
    ''' Converts RuleBase back to XElement.
    ''' </summary>
    Private NotInheritable Class RecurrenceSerializer
        Inherits RecurrenceVisitor(Of XElement)

        ''' <summary>
        ''' Creates a new recurrence object based off of the given <see cref="XElement"/>. 
        ''' </summary>
        ''' <param name="data"></param>
        ''' <returns></returns>
        Public Shared Function Deserialize(data As XElement) As Recurrence
            ' The element name selects the recurrence kind, compared case-sensitively through
            ' XName's string conversion; any other name throws and makes the whole task file fail.
            Select Case data.Name
                Case "Daily"
                    Return Recurrence.Daily(Integer.Parse(data.Attribute("span").Value, CultureInfo.InvariantCulture))
                Case "Weekly"
                    ' Attributes are read by name, so the different order in which the Weekly
                    ' visitor writes the weekdays does not matter.
                    Return Recurrence.Weekly(Integer.Parse(data.Attribute("span").Value, CultureInfo.InvariantCulture),
                        Boolean.Parse(data.Attribute("Sunday").Value),
                        Boolean.Parse(data.Attribute("Monday").Value),
                        Boolean.Parse(data.Attribute("Tuesday").Value),
                        Boolean.Parse(data.Attribute("Wednesday").Value),
                        Boolean.Parse(data.Attribute("Thursday").Value),
                        Boolean.Parse(data.Attribute("Friday").Value),
                        Boolean.Parse(data.Attribute("Saturday").Value))
                Case "Monthly"
                    Dim span As Integer = Integer.Parse(data.Attribute("span").Value, CultureInfo.InvariantCulture)
                    Dim dayNumber As Integer = Integer.Parse(data.Attribute("number").Value, CultureInfo.InvariantCulture)

                    ' The @day axis property returns Nothing when the attribute is absent, so a
                    ' monthly rule without a weekday uses the two-argument overload.
                    If String.IsNullOrEmpty(data.@day) Then
                        Return Recurrence.Monthly(span, dayNumber)
                    Else
                        ' The weekday is parsed by its enum name; for example, Tuesday gives
                        ' DayOfWeek.Tuesday.
                        Return Recurrence.Monthly(span, dayNumber, [Enum].Parse(GetType(DayOfWeek), data.Attribute("day").Value))
                    End If
                Case "Yearly"
                    Dim month As Integer = Integer.Parse(data.Attribute("month").Value, CultureInfo.InvariantCulture)
                    Dim dayNumber As Integer = Integer.Parse(data.Attribute("number").Value, CultureInfo.InvariantCulture)

                    ' Yearly rules carry no span; month and number are required, and day is
                    ' optional in the same way as for Monthly.
                    If String.IsNullOrEmpty(data.@day) Then
                        Return Recurrence.Yearly(month, dayNumber)
                    Else
                        Return Recurrence.Yearly(month, dayNumber, [Enum].Parse(GetType(DayOfWeek), data.Attribute("day").Value))
                    End If
                Case Else
                    Throw New ArgumentException("Invalid recurrence element.")
            End Select
        End Function


        ''' <summary>
        ''' Visits a <see cref="DailyRecurrence"/> and serializes to target language.
        ''' </summary>
        ''' <param name="recurrence"></param>
        ''' <returns></returns>
        Protected Overrides Function Visit(recurrence As DailyRecurrence) As XElement
            Return New XElement("Daily", New XAttribute("span", recurrence.Span.ToString(CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>
        ''' Visits a <see cref="WeeklyRecurrence"/> and serializes to target language.
        ''' </summary>
        ''' <param name="recurrence"></param>
        ''' <returns></returns>
        Protected Overrides Function Visit(recurrence As WeeklyRecurrence) As XElement
            ' Each weekday flag is written as a Boolean attribute, which Boolean.Parse in
            ' Deserialize reads back.
            Return New XElement("Weekly", New XAttribute("span", recurrence.Span.ToString(CultureInfo.InvariantCulture)),
                                                          New XAttribute("Monday", recurrence.Monday),
                                                          New XAttribute("Tuesday", recurrence.Tuesday),
                                                          New XAttribute("Wednesday", recurrence.Wednesday),
                                                          New XAttribute("Thursday", recurrence.Thursday),
                                                          New XAttribute("Friday", recurrence.Friday),
                                                          New XAttribute("Saturday", recurrence.Saturday),
                                                          New XAttribute("Sunday", recurrence.Sunday))
        End Function

        ''' <summary>
        ''' Visits a <see cref="MonthlyRecurrence"/> and serializes to target language.
        ''' </summary>
        ''' <param name="recurrence"></param>
        ''' <returns></returns>
        Protected Overrides Function Visit(recurrence As MonthlyRecurrence) As XElement
            Dim data As XElement = New XElement("Monthly", New XAttribute("span", recurrence.Span.ToString(CultureInfo.InvariantCulture)))
            ' Boxing an empty nullable with CObj gives Nothing, so the day attribute is written
            ' only when a weekday is set. Adding Nothing to the element is ignored.
            data.Add(If(CObj(recurrence.Day) Is Nothing, Nothing, New XAttribute("day", recurrence.Day)))
            data.Add(New XAttribute("number", recurrence.Number.ToString(CultureInfo.InvariantCulture)))

            Return data
        End Function

        ''' <summary>
        ''' Visits a <see cref="YearlyRecurrence"/> and serializes to target language.
        ''' </summary>
        ''' <param name="recurrence"></param>
        ''' <returns></returns>
        Protected Overrides Function Visit(recurrence As YearlyRecurrence) As XElement
            ' Yearly writes month and number and an optional day, but no span, which matches the
            ' attributes the Yearly case of Deserialize reads.
            Dim data As XElement = New XElement("Yearly")
            data.Add(If(CObj(recurrence.Day) Is Nothing, Nothing, New XAttribute("day", recurrence.Day)))
            data.Add(New XAttribute("month", recurrence.Month.ToString(CultureInfo.InvariantCulture)))
            data.Add(New XAttribute("number", recurrence.Number.ToString(CultureInfo.InvariantCulture)))

            Return data
        End Function
    End Class

End Class
