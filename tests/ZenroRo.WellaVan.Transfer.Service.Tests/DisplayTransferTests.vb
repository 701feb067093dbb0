Imports System.IO
Imports System.Threading
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default

''' <summary>
''' File tasks run by the composed service on the stand-in displays.
''' </summary>
Public Class DisplayTransferTests
    Implements IClassFixture(Of SshDisplays)

    Private ReadOnly _ssh As SshDisplays

    Public Sub New(ssh As SshDisplays)
        _ssh = ssh
    End Sub

    <Fact>
    Public Sub AFailedTransferIsItsTargetsErrorAndTheServiceGoesOn()
        WithDisplay(0, Sub(svc, target, displayFile)
                        svc.Part(Of ExecutionManager)().TransferRetryCount = 1
                        ' The package was changed by one byte after signing.
                        Dim events = RunTask(svc, "Code Update", "tampered.zip", target)
                        Assert.True(events.Has("Transfer The package file does not contain a valid signature. - Retry 1"), events.ToString())
                        Assert.False(Directory.Exists(displayFile("temp")))

                        RunTask(svc, "Code Update", "update.zip", target)
                        Assert.Equal("""temp/setup.exe"" ", File.ReadAllLines(displayFile("programs.log")).Single())

                        ' A router network with no ports per channel searches no other port for a display that fails the check.
                        Dim port = DirectCast(target.Info, SshNetTargetInfo).Port, networks = svc.Part(Of Targets.SshNetTargetProvider)(), router = Guid.NewGuid()
                        networks.UpdateNetwork(router, "Router", "127.0.0.1", port, port, 0, True)
                        Dim other = svc.Part(Of TargetManager)().Create("Ethernet", "Hall", New SshNetTargetInfo With {.SshNetwork = networks.GetNetworks().Single(Function(n) n.Id = router), .IpAddr = "127.0.0.1", .Port = port, .Address = 9})
                        events = RunTask(svc, "Code Update", "update.zip", other)
                        Assert.True(events.Has("Transfer Did Not find Display at any port. - Retry 1"), events.ToString())
                    End Sub)
    End Sub

    <Fact>
    Public Sub ACollectionUpdateIsPlayedOnTheDisplay()
        WithDisplay(1, Sub(svc, target, displayFile)
                        Dim events = RunTask(svc, "Collection Update", "collectionA.zip", target)
                        Assert.True(events.Has("Transfer Transfer completed at"), events.ToString())
                        Assert.Equal("""/display/player.exe"" ""-f/display/current2/design.clt"" -s", File.ReadAllLines(displayFile("programs.log")).Single())
                    End Sub)
    End Sub

    Private Sub WithDisplay(index As Integer, test As Action(Of ComposedService, Target, Func(Of String, String)))
        Dim port = _ssh.Ports(index)
        Using svc As New ComposedService(SerializationOptions.All)
            Dim networks = svc.Part(Of Targets.SshNetTargetProvider)()
            networks.UpdateNetwork(Guid.NewGuid(), "Net", "127.0.0.1", port, port, 1, False)
            Dim info As New SshNetTargetInfo With {.SshNetwork = networks.GetNetworks().Single(), .IpAddr = "127.0.0.1", .Port = port, .Address = index + 3}
            test(svc, svc.Part(Of TargetManager)().Create("Ethernet", "Lobby", info), Function(name) _ssh.Displays.File(port.ToString(), name))
        End Using
    End Sub

    ''' <summary>
    ''' Runs a task of the given kind with the given file on the target, to its end.
    ''' </summary>
    Private Shared Function RunTask(svc As ComposedService, type As String, fileName As String, target As Target) As Recorder
        Dim tasks = svc.Part(Of TaskManager)()
        Dim task = tasks.Create(type, fileName)
        Dim folder = Path.Combine(Program.UserDirectory, "Tasks", task.Id.ToString())
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName), Path.Combine(folder, fileName))
        tasks.UpdateInfo(task.Id, New FileTaskInfo With {.File = New TaskFile With {.Name = fileName}})
        tasks.AddTarget(task.Id, target.Id)
        Dim events As New Recorder
        Dim execution = svc.Part(Of ExecutionManager)()
        DirectCast(execution.EventSource, ExecutionEventSource).Subscribe(events)
        execution.RunImmediately(task.Id)
        Assert.True(SpinWait.SpinUntil(Function() events.Has("Transfer Complete"), TimeSpan.FromSeconds(120)), events.ToString())
        Return events
    End Function
End Class
