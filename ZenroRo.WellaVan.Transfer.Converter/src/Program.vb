' Converts a version 1 Transfer database, stored as comma-separated .edb table files, into version
' 2 XML written through a data saver. Main parses the arguments, finds the v1 data folder and
' creates the saver, then writes targets.xml and, when tasks are requested, tasks.xml. Targets
' must be built first because their display-name-to-Guid map is what each task's targets refer to.
' Rows become objects by matching column headers to properties through reflection, and each task
' becomes a collection update, live data or maintenance task according to its file's extension.
' Module-level fields carry the source folder, the saver and pending zip copies between these
' steps, and the saver is disposed once Main finishes.
Imports ZenroRo.WellaVan.Transfer.Converter.Tasks
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.CommandLine
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Text.RegularExpressions
Imports System.Xml
Module Program
    ''' <summary>
    ''' Folder the .edb files are read from: the user-given source as typed, or the first install
    ''' folder found, with "Transfer\DBData" appended. FullPathFromTranslatorRelative climbs two
    ''' levels up from it.
    ''' </summary>
    Private _source As String
    Private _options As CommandLineArgs
    ''' <summary>
    ''' Created in EnsureDestinationExists before any conversion runs and disposed in Main's Finally
    ''' block, so every Save and Copy has to happen inside Main's Try.
    ''' </summary>
    Private _saver As IDataSaver
    ''' <summary>
    ''' Pairs of task Id and zip collection file, recorded by BuildTaskData while tasks.xml is built
    ''' and copied by MakeTasksFile only after that document is saved.
    ''' </summary>
    Private _taskFiles As New List(Of Tuple(Of Guid, TaskFile))

    Function Main(ByVal args() As String) As Integer
        ' An empty argument list, or any argument starting with "/?", "/h", "\?", "\h" or "-?" (so
        ' "/help" as well), shows the usage text and returns -1 instead of converting.
        If args IsNot Nothing AndAlso args.Length <> 0 AndAlso Not args.Any(Function(a) Regex.IsMatch(a, "^[\\/][\?h]|^-\?")) Then
            Try
                _options = Parser.Parse(Of CommandLineArgs)(args)
                ' A missing v1 install is reported but still returns 0, unlike the other failures,
                ' which return -1 or -2.
                If Not DetermineSourceDirectory(_options.Source) Then
                    Console.WriteLine("No Transfer v1 install could be found.")
                    Return 0
                ElseIf Not EnsureDestinationExists() Then
                    Console.WriteLine("The destination directory did not exist and could not be created.")
                    Return -2
                End If
                ' Tasks implies targets, since the tasks file needs the display Guids from
                ' MakeTargetsFile; with neither switch set nothing is written and 0 is returned.
                If _options.Tasks Then
                    MakeTasksFile(MakeTargetsFile())
                ElseIf _options.Targets Then
                    MakeTargetsFile()
                End If
            Catch ex As ParseException
                Console.Error.WriteLine("Invalid command line arguments: " & ex.Message)
                Return -1
            Catch ex As Exception
                Console.Error.WriteLine("The conversion failed because " & ex.Message)
                Return -1
            Finally
                ' Runs on success and failure alike, so a saver created before an exception is
                ' still disposed.
                If _saver IsNot Nothing Then
                    _saver.Dispose()
                End If
            End Try
        Else
            Console.WriteLine("Converts a WellaVan Transfer database from version 1 to 2.")
            Console.WriteLine()
            Console.WriteLine("Usage:")
            Console.WriteLine("V1DatabaseConverter [-destination] <output file> [[-source] <input folder>] [-tasks] [-targets]")
            Console.WriteLine()
            Console.WriteLine("Arguments:")
            Console.WriteLine("destination - location of the export output file")
            Console.WriteLine("source - folder containing the v1 database")
            Console.WriteLine("tasks - if set, convert tasks")
            Console.WriteLine("targets - if set, convert targets")
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns whether a usable source folder was found and leaves the path in _source. A given
    ''' source is used as is, without appending "Transfer\DBData", and fails only when that folder
    ''' does not exist.
    ''' </summary>
    Private Function DetermineSourceDirectory(ByVal specifiedSource As String) As Boolean
        If Not String.IsNullOrWhiteSpace(specifiedSource) Then
            _source = specifiedSource
            Return Directory.Exists(specifiedSource)
        End If
        Dim possibleDirs = {
            "C:\WellaVan", "C:\WellaVan", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "WellaVan"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "WellaVan"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "WellaVan"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "WellaVan")}
        ' Each candidate gets "Transfer\DBData" appended and the first one that exists wins; if
        ' none does, FirstOrDefault yields Nothing and the method returns False.
        _source =
            possibleDirs.
            Select(Function(dir) New With {.dir = dir, .testPath = Path.Combine(dir, "Transfer\DBData")}).
            Where(Function(a) Directory.Exists(a.testPath)).
            Select(Function(a) a.testPath).
            FirstOrDefault()
        Return _source IsNot Nothing
    End Function
    ''' <summary>
    ''' Creates a DirectoryDataSaver when FirstTime is set, otherwise an ExportDataSaver. Security,
    ''' access and I/O errors become False; any other exception reaches Main's general handler.
    ''' </summary>
    Private Function EnsureDestinationExists() As Boolean
        Try
            If _options.FirstTime Then
                _saver = New DirectoryDataSaver(_options.Destination)
            Else
                _saver = New ExportDataSaver(_options.Destination)
            End If
            Return True
        Catch ex As SecurityException
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        Catch ex As IOException
            Return False
        End Try
    End Function

    Private Function ParseV1DatabaseFile(Of T As New)(ByVal fileName As String) As IList(Of T)
        If fileName Is Nothing Then
            Throw New ArgumentNullException("fileName")
        ElseIf String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("File name cannot be blank.", "fileName")
        End If
        Dim filePath = Path.Combine(_source, fileName)
        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException(String.Format(CultureInfo.CurrentCulture, "The Transfer v1 database file {0} could not be found.", fileName), filePath)
        End If
        ' Trailing commas are stripped so a line like "A","B", yields two fields, not an empty
        ' third. A file without the marker or with nothing after it leaves the list empty, and
        ' First then throws.
        Dim lines = File.ReadLines(filePath).SkipWhile(Function(l) Not Regex.IsMatch(l, """@@TABLEDEF END@@""")).Skip(1).Select(Function(l) l.TrimEnd(","c)).ToList()
        Dim headers = SplitCsvLine(lines.First())
        ' Every header must name a public property of T with a public setter; the raw strings are
        ' passed to it without conversion, so those properties take strings.
        Dim headerProperties As [MethodInfo]() = Array.ConvertAll(headers, (Function(name) GetType(T).GetProperty(name).GetSetMethod))
        Dim list As New List(Of T)
        For Each line In lines.Skip(1)
            Dim item = New T
            Dim values = SplitCsvLine(line)
            ' A short row leaves the remaining properties at their defaults, and surplus values
            ' are dropped; with three headers and two values only the first two properties are
            ' set.
            For i = 0 To Math.Min(headerProperties.Length, values.Length) - 1
                headerProperties(i).Invoke(item, {values(i)})
            Next
            list.Add(item)
        Next

        Return list
    End Function

    Private Function SplitCsvLine(ByVal line As String) As String()
        ' Splits on every comma, even one inside quotes, then removes all leading and trailing
        ' double quotes; "Lobby","COM1",9600 gives Lobby, COM1 and 9600.
        Return Array.ConvertAll(line.Split(","c), Function(p) p.TrimStart(""""c).TrimEnd(""""c))
    End Function

    ''' <summary>
    ''' Writes targets.xml with one Serial element listing the networks, followed by one Target per
    ''' display, and returns the display-name-to-Guid map that MakeTasksFile uses. The Guids are new
    ''' on every run.
    ''' </summary>
    Private Function MakeTargetsFile() As Dictionary(Of String, Guid)
        Dim networks = ParseV1DatabaseFile(Of Network)("NetworkETransfer.edb")
        ' ToDictionary throws on a repeated network name, ending the conversion; the same applies
        ' to display names below.
        Dim networkLookup = networks.ToDictionary(Function(n) n.NetworkName, Function(n) Guid.NewGuid())
        Dim targetElements As New List(Of XElement)
        ' The port drops a leading "Direct to " and any spaces after it, so "Direct to COM3"
        ' becomes "COM3"; isHub is true for any connection type other than exactly "Direct".
        targetElements.Add(<Serial><%= networks.Select(Function(n) <Network
                                                                        id=<%= networkLookup(n.NetworkName) %>
                                                                        name=<%= n.NetworkName %>
                                                                        port=<%= If(n.ComPort.StartsWith("Direct to "), n.ComPort.Substring(10).TrimStart(), n.ComPort) %>
                                                                        baudRate=<%= n.BaudRate %>
                                                                        isHub=<%= Not String.Equals(n.ConnectionType, "Direct", StringComparison.Ordinal) %>/>) %></Serial>)

        Dim displays = ParseV1DatabaseFile(Of Display)("DisplayETransfer.edb")
        Dim displayLookup = displays.ToDictionary(Function(d) d.DisplayName, Function(n) Guid.NewGuid())
        ' Each display must name a network from the networks table, or networkLookup throws. A
        ' bank of "0" forces the channel to "0" whatever channel is stored.
        targetElements.AddRange(displays.Select(Function(d) <Target>
                                                                <Id><%= displayLookup(d.DisplayName) %></Id>
                                                                <Name><%= d.DisplayName %></Name>
                                                                <Type>Serial</Type>
                                                                <Info>
                                                                    <SerialTargetInfo>
                                                                        <Network><%= networkLookup(d.NetworkName) %></Network>
                                                                        <Bank><%= d.BankNumber %></Bank>
                                                                        <Channel><%= If(d.BankNumber = "0", "0", d.ChannelNumber) %></Channel>
                                                                        <Address><%= d.Address %></Address>
                                                                    </SerialTargetInfo>
                                                                </Info>
                                                            </Target>))

        _saver.Save("targets.xml", <Targets><%= targetElements %></Targets>)

        Return displayLookup
    End Function

    ''' <summary>
    ''' Writes tasks.xml from the task and list tables, then copies the zip collection files. Tasks
    ''' for which BuildTaskData returns Nothing are left out, and each list row's slave name must be
    ''' a key of displayLookup or the lookup throws.
    ''' </summary>
    Private Sub MakeTasksFile(ByVal displayLookup As Dictionary(Of String, Guid))
        Dim v1Tasks = ParseV1DatabaseFile(Of Task)("TaskETransfer.edb")
        Dim targets = ParseV1DatabaseFile(Of Target)("ListETransfer.edb")

        ' BuildTaskData runs while this XML literal is being built, before Save is called, so
        ' _taskFiles is complete by the time the copy loop starts.
        _saver.Save("tasks.xml", <Tasks><%= From t In v1Tasks
                                            Let td = BuildTaskData(t)
                                            Where td IsNot Nothing
                                            Select <Task>
                                                       <Id><%= td.Id %></Id>
                                                       <Name><%= t.TaskName %></Name>
                                                       <Type><%= td.Type %></Type>
                                                       <Info><%= td.Info %></Info>
                                                       <Targets><%= From tar In targets
                                                                    Where tar.TaskName = t.TaskName
                                                                    Select <Target id=<%= displayLookup(tar.SlaveName) %>/> %></Targets>
                                                       <Schedule><%= td.Schedule %></Schedule>
                                                   </Task> %></Tasks>)
        ' Each file is copied from its original path under the Id of the task that refers to it.
        For Each taskFile In _taskFiles
            _saver.Copy(taskFile.Item2.OriginalName, taskFile.Item1)
        Next
    End Sub

    ''' <summary>
    ''' Chooses the v2 task kind by the collection file's extension, ignoring case. Any extension
    ''' other than .zip, .ldt or .exe throws, which aborts the whole conversion.
    ''' </summary>
    Private Function BuildTaskData(ByVal task As Task) As TaskData
        If task.CollectionFilename.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) Then
            Dim file = TryCreateTaskFile(task.CollectionFilename)
            Dim data = New TaskData(
                        "Collection Update",
                        <FileTaskInfo version="2.0"><%= Serialize(file, "File") %></FileTaskInfo>,
                        BuildBurstSchedule(task))
            ' Queued for copying after tasks.xml is saved; this may be the fallback TaskFile from
            ' TryCreateTaskFile when the original could not be read.
            _taskFiles.Add(Tuple.Create(data.Id, file))
            Return data
        ElseIf task.CollectionFilename.EndsWith(".ldt", StringComparison.OrdinalIgnoreCase) Then
            Dim ldt As XDocument
            Try
                ' The .ldt is opened at its stored path, not relative to _source. Only a missing
                ' file or folder, or malformed XML, falls back to the default; other read errors
                ' propagate.
                Using reader = XmlReader.Create(task.CollectionFilename, New XmlReaderSettings() With {.IgnoreWhitespace = True, .CloseInput = True})
                    ldt = XDocument.Load(reader)
                End Using
            Catch ex As DirectoryNotFoundException
                Console.Error.WriteLine("Live data task file {0} not found.", task.CollectionFilename)
                ' Every missing or unreadable .ldt yields a new default instance, with no
                ' sources and a 15-minute update frequency.
                Return NewDefaultLiveDataTaskData()
            Catch ex As FileNotFoundException
                Console.Error.WriteLine("Live data task file {0} not found.", task.CollectionFilename)
                Return NewDefaultLiveDataTaskData()
            Catch ex As XmlException
                Console.Error.WriteLine("Live data task file {0} invalid.", task.CollectionFilename)
                Return NewDefaultLiveDataTaskData()
            End Try

            ' Each active period must contain a dash, e.g. "08:00-17:00" gives start 08:00 and end
            ' 17:00; without one, parts(1) throws.
            Return New TaskData(
                "Live Data",
                <LiveData>
                    <Collection><%= FullPathFromTranslatorRelative(ldt.<Task>.<Collection>.Value, task.CollectionFilename) %></Collection>
                    <Sources>
                        <%=
                            From s In ldt.<Task>.<Sources>.<Source>
                            Select <Generic input=<%= FullPathFromTranslatorRelative(s.<Input>.Value, task.CollectionFilename) %>
                                       transform=<%= FullPathFromTranslatorRelative(s.<DisplayTransform>.Value, task.CollectionFilename) %>
                                       updateFrequency=<%= s.<UpdateFrequency>.Value %>/>
                        %>
                    </Sources>
                    <Sustained updateFrequency=<%= ldt.<Task>.<DisplayUpdateFrequency>.Value %>>
                        <Periods>
                            <%=
                                From p In ldt.<Task>.<ActivePeriods>.<Period>
                                Let parts = p.Value.Split("-"c)
                                Select <Period start=<%= parts(0) %> end=<%= parts(1) %>/>
                            %>
                        </Periods>
                        <InactivePeriods/>
                    </Sustained>
                </LiveData>)

        ElseIf task.CollectionFilename.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            Dim tasks As List(Of ExecutableInfo) = Nothing
            ' The maintenance list is reloaded for every .exe task, from a file beside the
            ' executable if one exists, otherwise from the embedded resource.
            Using maintTasksStream = FileOrResourceStream("MaintenanceTasks.mtl")
                tasks = LoadTaskList(maintTasksStream).ToList()
            End Using

            Dim baseName = Path.GetFileName(task.CollectionFilename)
            ' Only the file name of the stored path is compared, case-sensitively; with no match
            ' Nothing is returned and the task is dropped from tasks.xml.
            Dim maintenanceTask As ExecutableInfo = tasks.FirstOrDefault(Function(t) String.Equals(t.File, baseName, StringComparison.Ordinal))
            If maintenanceTask Is Nothing Then
                Return Nothing
            End If
            Return New TaskData(
                "Maintenance Task",
                <FileTaskInfo>
                    <FileName><%= maintenanceTask.Name %></FileName>
                </FileTaskInfo>,
                BuildBurstSchedule(task)
            )
        Else
            Throw New ArgumentException("The specified v1 task cannot be converted to the v2 format.")
        End If
    End Function

    Private Function NewDefaultLiveDataTaskData() As TaskData
        Return New TaskData(
            "Live Data",
            <LiveData></LiveData>,
            <Sustained updateFrequency=<%= TimeSpan.FromMinutes(15).ToString() %>>
                <Periods/>
                <InactivePeriods/>
            </Sustained>)
    End Function

    ''' <summary>
    ''' Both times go through ConvertV1DateString, so an unparseable v1 value throws and aborts the
    ''' conversion.
    ''' </summary>
    Private Function BuildBurstSchedule(ByVal task As Task) As XElement
        Return <Burst>
                   <SendTime><%= ConvertV1DateString(task.SendDateTime) %></SendTime>
                   <RunTime><%= ConvertV1DateString(task.RunDateTime) %></RunTime>
                   <WaitToRun>false</WaitToRun>
               </Burst>
    End Function

    ''' <summary>
    ''' Reads a day-first value with a 12-hour clock and writes it month-first on a 24-hour clock.
    ''' The form with seconds is tried first, then the form without; a failure in the second
    ''' propagates.
    ''' </summary>
    Private Function ConvertV1DateString(ByVal v1Date As String) As String
        Try
            ' A value with day 25, month 12 and time 03:05:00 PM comes out month first, as 12/25,
            ' with the time 15:05:00.
            Return Date.ParseExact(v1Date, "dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' This form has no seconds, so the output always ends in ":00", e.g. 3:05 PM gives
            ' 15:05:00.
            Return Date.ParseExact(v1Date, "dd/MM/yyyy h:mm tt", CultureInfo.InvariantCulture).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
        End Try
    End Function

    ''' <summary>
    ''' URLs and rooted paths are kept as they are. A relative path is tried first beside the .ldt
    ''' file. Otherwise it falls back to the Translator folder two levels above _source, whether or
    ''' not the file exists there. For example, with _source "C:\WellaVan\Transfer\DBData", "x.xml"
    ''' becomes "C:\WellaVan\Translator\x.xml".
    ''' </summary>
    Private Function FullPathFromTranslatorRelative(ByVal relative As String, ByVal ldtFileName As String) As String
        ' relative must not be Nothing, so a missing element in the .ldt makes Regex.IsMatch throw
        ' here.
        If Regex.IsMatch(relative, "^https?://") OrElse Path.IsPathRooted(relative) Then
            Return relative
        Else
            Dim filePath = Path.Combine(Path.GetDirectoryName(ldtFileName), relative)
            If File.Exists(filePath) Then
                Return filePath
            Else
                Return Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(_source)), "Translator", relative)
            End If
        End If
    End Function

    ''' <summary>
    ''' An isMTime entry gets only a name, others also get file and arguments. A missing or blank
    ''' isMTime counts as false; any other value that is not true or false makes Boolean.Parse
    ''' throw. Load reads the whole stream at once, so the caller may close it straight away.
    ''' </summary>
    Private Function LoadTaskList(ByVal stream As Stream) As IEnumerable(Of ExecutableInfo)
        Return (From t In XElement.Load(stream).<Task>
                Let isMTime = Not String.IsNullOrWhiteSpace(t.@isMTime) AndAlso Boolean.Parse(t.@isMTime)
                Select If(isMTime,
                          New ExecutableInfo(t.<Name>.Value),
                          New ExecutableInfo(t.<Name>.Value, t.<File>.Value, t.<Args>.Value)
                         )).ToList().AsReadOnly()
    End Function

    ''' <summary>
    ''' A rooted name is opened directly and a relative one beside the executable. If that file is
    ''' absent, the embedded resource named by the namespace prefix plus the bare file name is
    ''' returned, which is Nothing when no such resource exists.
    ''' </summary>
    Private Function FileOrResourceStream(ByVal fileName As String) As Stream
        If String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("File name cannot be blank.")
        End If
        Dim filePath As String
        If Path.IsPathRooted(fileName) Then
            filePath = fileName
            fileName = Path.GetFileName(fileName)
        Else
            filePath = Path.Combine(Path.GetDirectoryName(Environment.GetCommandLineArgs()(0)), fileName)
        End If
        If File.Exists(filePath) Then
            Return File.OpenRead(filePath)
        Else
            Return GetType(Program).Assembly.GetManifestResourceStream("ZenroRo.WellaVan.Transfer.Converter." & fileName)
        End If
    End Function

    ''' <summary>
    ''' Any failure to read the original yields a TaskFile with only the name, original name and
    ''' this machine's name set, so the conversion carries on.
    ''' </summary>
    Private Function TryCreateTaskFile(ByVal fileName As String) As TaskFile
        Try
            Return TaskFile.FromOriginalFile(fileName)
        Catch ex As Exception
            Return New TaskFile() With {
                    .Name = fileName,
                    .OriginalName = fileName,
                    .OriginalComputer = Environment.MachineName()}
        End Try
    End Function

    ''' <summary>
    ''' Crc is written as eight upper-case hex digits, so 255 becomes 000000FF.
    ''' </summary>
    Private Function Serialize(ByVal file As TaskFile, ByVal elementName As String) As XElement
        Return <<%= elementName %>>
                   <Name><%= [file].Name %></Name>
                   <LastWriteTimeUtc><%= [file].LastWriteTimeUtc %></LastWriteTimeUtc>
                   <Crc><%= [file].Crc.ToString("X8", CultureInfo.InvariantCulture) %></Crc>
                   <OriginalName><%= [file].OriginalName %></OriginalName>
                   <OriginalComputer><%= [file].OriginalComputer %></OriginalComputer>
               </>
    End Function

    ''' <summary>
    ''' Destination is the first positional argument and is required, Source is the optional second,
    ''' and the three Boolean properties are switches.
    ''' </summary>
    Private Class CommandLineArgs
        <CommandLineParameter(Position:=0, Mandatory:=True)>
        Public Property Destination As String

        <CommandLineParameter(Position:=1)>
        Public Property Source As String

        <CommandLineParameter()>
        Public Property Tasks As Boolean

        <CommandLineParameter()>
        Public Property Targets As Boolean

        <CommandLineParameter()>
        Public Property FirstTime As Boolean
    End Class
End Module
