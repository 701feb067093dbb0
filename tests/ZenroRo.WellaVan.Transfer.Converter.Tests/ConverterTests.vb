Imports System.Diagnostics
Imports System.IO.Compression
Imports Xunit

' Each test runs the converter with mono from the repository root, as the README does; on Linux
' the exit codes -1 and -2 read as 255 and 254.
Public Class ConverterTests
    Private Shared ReadOnly Root As String = FindRoot()
    Private Const V1 As String = "tests/ZenroRo.WellaVan.Transfer.Converter.Tests/data/v1"

    Private Shared Function FindRoot() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(dir.FullName, "ZenroRo.WellaVan.Transfer.Converter"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    Private Shared Function Run(ByRef output As String, ParamArray args() As String) As Integer
        Dim info As New ProcessStartInfo("mono", """ZenroRo.WellaVan.Transfer.Converter/src/bin/Debug/net48/V1DatabaseConverter.exe"" " &
                                         String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .WorkingDirectory = Root, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(info)
            Dim err = p.StandardError.ReadToEndAsync()
            output = p.StandardOutput.ReadToEnd() & err.Result
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Shared Function TempPath() As String
        Return Path.Combine(Path.GetTempPath(), "v1conv-" & Guid.NewGuid().ToString("N"))
    End Function

    <Theory>
    <InlineData()>
    <InlineData("/?")>
    <InlineData("-?")>
    Public Sub ShowsUsage(ParamArray args() As String)
        Dim output As String = Nothing
        Assert.Equal(255, Run(output, args))
        Assert.Contains("V1DatabaseConverter [-destination] <output file>", output)
    End Sub

    <Fact>
    Public Sub ConvertsTargetsIntoZip()
        Dim zip = TempPath() & ".zip", output As String = Nothing
        Assert.Equal(0, Run(output, "-destination", zip, "-source", V1, "-targets"))
        Using archive = ZipFile.OpenRead(zip)
            Assert.Equal({"targets.xml"}, archive.Entries.Select(Function(e) e.FullName).ToArray())
            Dim targets = XElement.Load(archive.Entries(0).Open())
            Dim networks = targets.<Serial>.<Network>.ToList()
            Assert.Equal({"COM1", "COM2"}, networks.Select(Function(n) n.@port).ToArray())
            Assert.Equal({"false", "true"}, networks.Select(Function(n) n.@isHub).ToArray())
            Dim lobby = targets.<Target>.First()
            Assert.Equal("Lobby", lobby.<Name>.Value)
            Assert.Equal(networks(0).@id, lobby...<Network>.Value)
            ' Bank 0 sends on channel 0 whatever channel v1 stored.
            Assert.Equal("0", lobby...<Channel>.Value)
            Assert.Equal("5", targets.<Target>(1)...<Channel>.Value)
        End Using
        File.Delete(zip)
    End Sub

    <Fact>
    Public Sub ConvertsTasksIntoZip()
        Dim zip = TempPath() & ".zip", output As String = Nothing
        Assert.Equal(0, Run(output, "-destination", zip, "-source", V1, "-tasks"))
        Assert.Contains("News.ldt not found", output)
        Using archive = ZipFile.OpenRead(zip)
            Dim targets = XElement.Load(archive.GetEntry("targets.xml").Open())
            Dim tasks = XElement.Load(archive.GetEntry("tasks.xml").Open()).<Task>.ToDictionary(Function(t) t.<Name>.Value)
            Assert.Equal({"Update", "Weather", "News", "Clock"}, tasks.Keys.ToArray())

            Dim update = tasks("Update")
            Assert.Equal("Collection Update", update.<Type>.Value)
            Assert.Equal("Update.zip", update...<File>.<Name>.Value)
            Assert.Equal("12/25/2010 15:30:00", update.<Schedule>.<Burst>.<SendTime>.Value)
            Assert.Equal("12/25/2010 15:45:00", update.<Schedule>.<Burst>.<RunTime>.Value)
            Assert.Equal(targets.<Target>.Select(Function(t) t.<Id>.Value).ToArray(), update.<Targets>.<Target>.Select(Function(t) t.@id).ToArray())
            Assert.NotNull(archive.GetEntry("Tasks/" & update.<Id>.Value & "/Update.zip"))

            ' The Live Data schedule is moved out of the info into Schedule, where the service reads it.
            Dim weather = tasks("Weather")
            Assert.Empty(weather.<Info>...<Sustained>)
            Assert.Equal("00:01:00", weather.<Schedule>.<Sustained>.@updateFrequency)
            Assert.Equal("Monday06:00:00", weather.<Schedule>...<Period>.@start)
            Assert.Equal("00:05:00", weather...<Generic>.@updateFrequency)
            Assert.Equal("00:15:00", tasks("News").<Schedule>.<Sustained>.@updateFrequency)

            Assert.Equal("Maintenance Task", tasks("Clock").<Type>.Value)
            Assert.Equal("Set Clock", tasks("Clock")...<FileName>.Value)
            Assert.Equal("04/03/2011 23:00:00", tasks("Clock")...<SendTime>.Value)
        End Using
        File.Delete(zip)
    End Sub

    <Fact>
    Public Sub FirstTimeWritesIntoFolder()
        Dim dir = TempPath(), output As String = Nothing
        Assert.Equal(0, Run(output, "-destination", dir, "-source", V1, "-tasks", "-firsttime"))
        Assert.True(File.Exists(Path.Combine(dir, "targets.xml")))
        Dim update = XElement.Load(Path.Combine(dir, "tasks.xml")).<Task>.First()
        Assert.True(File.Exists(Path.Combine(dir, "Tasks", update.<Id>.Value, "Update.zip")))
        Directory.Delete(dir, True)
    End Sub

    <Theory>
    <InlineData(0, "No Transfer v1 install could be found.", "-destination", "out.zip", "-source", "no/such/folder", "-tasks")>
    <InlineData(254, "could not be created", "-destination", "no/such/folder/out.zip", "-source", V1, "-tasks")>
    <InlineData(255, "Invalid command line arguments", "-source", V1, "-tasks")>
    Public Sub ReportsBadInput(code As Integer, message As String, ParamArray args() As String)
        Dim output As String = Nothing
        Assert.Equal(code, Run(output, args))
        Assert.Contains(message, output)
    End Sub

    <Fact>
    Public Sub FailsOnTaskKindItCannotConvert()
        Dim dir = TempPath(), output As String = Nothing
        Directory.CreateDirectory(dir)
        For Each name In {"NetworkETransfer.edb", "DisplayETransfer.edb", "ListETransfer.edb"}
            File.Copy(Path.Combine(Root, V1, name), Path.Combine(dir, name))
        Next
        File.WriteAllLines(Path.Combine(dir, "TaskETransfer.edb"), {"""@@TABLEDEF END@@""", """TaskName"",""CollectionFilename""", """Notes"",""notes.txt"""})
        Assert.Equal(255, Run(output, "-destination", Path.Combine(dir, "out.zip"), "-source", dir, "-tasks"))
        Assert.Contains("The conversion failed because The specified v1 task cannot be converted", output)
        Directory.Delete(dir, True)
    End Sub
End Class
