Imports System.IO
Imports System.Threading
Imports System.Windows
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.ScheduledMessage

''' <summary>
''' A Scheduled Message task with a serial and an Ethernet stand-in display, run by the service.
''' </summary>
Public Class ScheduledMessageServiceTests

    ' A design with one message control, Msg, and no scheduled messages.
    Private Const DesignText = "[MASTER]
BackgroundFileName=""~back.bmp""
MinScanSlot=1
MaxScanSlot=8
MinFloorRun=2
FloorRunTime=1500
FloorStopTime=3000
FloorAcDcTime=2
PriorityOnTime=5000
PriorityOffTime=10000
ValidFloors=1-10
ValidMessages=1-4
MultiCar=0
UseAscii=1
LiveDataType=0
DesignWidth=640
DesignHeight=480
ZeroStart=0

[0]
type=TFMTDisplay
Location=10,20,300,40,1,V,U,Msg
Font=Arial,12,1
Effects=$FFFFFFFF
Text0=""Welcome""
"
    Private Shared ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg==")

    <Fact>
    Public Sub RunSendsThePicturesOnceAndAChangeSendsThemAgain()
        Dim port = StandIn.FreePorts(1)(0)
        Dim cwd = Environment.CurrentDirectory
        Using line = StandIn.Serial("1,2,3"), ssh As New StandIn("ssh", "--display", port & ",3"), svc As New ComposedService(SerializationOptions.All)
            ' The Ethernet transceivers take the display's key from Keys\*.pub in the current directory.
            Environment.CurrentDirectory = ssh.Root
            Try
                Dim folder = Directory.CreateDirectory(Path.Combine(svc.AppData, "Pictures")).FullName
                File.WriteAllBytes(Path.Combine(folder, "a.png"), Png)
                Dim targets = svc.Part(Of TargetManager)()
                Dim networks = svc.Part(Of Targets.SshNetTargetProvider)()
                networks.UpdateNetwork(Guid.NewGuid(), "Net", "127.0.0.1", port, port, 2, True)
                Dim ethernet = targets.Create("Ethernet", "E", New SshNetTargetInfo With {.SshNetwork = networks.GetNetworks().Single(), .IpAddr = "127.0.0.1", .Port = port, .Address = 3})
                ' A pty is no port Mono lists, so the serial target is added as a saved one is loaded.
                Dim serial As New Target("Serial", New SerialTargetInfo With {.Network = New SerialNetwork(line.Link, 9600), .Bank = 1, .Channel = 2, .Address = 3})
                DirectCast(targets, IItemManager(Of Target)).AddItem(serial)

                Dim tasks = svc.Part(Of TaskManager)()
                Dim task = tasks.Create(ScheduledMessageTaskInfo.TaskTypeName, "Pictures")
                Dim collection = Path.Combine(svc.AppData, "design.zip")
                Using zip As New ZipOutputStream(File.Create(collection))
                    zip.PutNextEntry(New ZipEntry("design.clt"))
                    Dim data = Text.Encoding.ASCII.GetBytes(DesignText)
                    zip.Write(data, 0, data.Length)
                End Using
                svc.Part(Of TaskFileManager)().UpdateTaskFiles(TaskFileData.Create(task.Id, {collection}))
                Dim info As New ScheduledMessageTaskInfo With {.Polled = True, .PollRate = TimeSpan.FromMilliseconds(500)}
                info.Collection.Name = "design.zip"
                info.Controls.Add(New ScheduledMessageControl With {.Name = "Msg", .Directory = folder, .Duration = 15, .Bounds = New Rect(0, 0, 300, 40)})
                tasks.UpdateInfo(task.Id, info)
                tasks.AddTarget(task.Id, ethernet.Id)
                tasks.AddTarget(task.Id, serial.Id)

                Dim execution = svc.Part(Of ExecutionManager)()
                ' Run sends what the folder holds, once; a new picture sends it all again.
                execution.Run(task.Id)
                Dim displays = {line.File("1-2-3"), ssh.File(port.ToString())}
                Shows(displays, "current2", "a.png")
                File.WriteAllBytes(Path.Combine(folder, "b.png"), Png)
                Shows(displays, "current1", "a.png", "b.png")
                Assert.Contains(execution.GetCurrentTaskStatus(), Function(s) s.Task = task.Id AndAlso s.Running)
            Finally
                Environment.CurrentDirectory = cwd
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Waits for each display to play the design in its folder (the stand-in's first run plays
    ''' current2, the second current1), having run one program per picture (one is added per
    ''' run): the design's messages are the pictures, which lie beside it.
    ''' </summary>
    Private Shared Sub Shows(displays As String(), played As String, ParamArray pictures As String())
        For Each display In displays
            Dim log = Path.Combine(display, "programs.log")
            Assert.True(SpinWait.SpinUntil(Function() File.Exists(log) AndAlso File.ReadAllLines(log).Any(Function(l) l.Contains(played)), TimeSpan.FromMinutes(2)), display)
            Assert.Equal(pictures.Length, File.ReadAllLines(log).Length)
            Dim design = File.ReadAllText(Path.Combine(display, played, "design.clt"))
            For i = 0 To pictures.Length - 1
                Assert.Contains(String.Format("TMessage{0}-Text0=""~{1}""", i, pictures(i)), design)
                Assert.Contains(String.Format("TPeriods{0}={1},00:00,23:59,3,15,127", 4 * i, i), design)
                Assert.True(File.Exists(Path.Combine(display, played, pictures(i))), pictures(i))
            Next
            Assert.DoesNotContain("TMessage" & pictures.Length, design)
        Next
    End Sub

End Class
