Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Serialization
Imports ZenroRo.WellaVan.Transfer.LiveData
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets

''' <summary>
''' Live Data tasks run by the composed service: Generic sources on the stand-in web feed, sent to
''' a stand-in Ethernet display.
''' </summary>
Public Class LiveDataServiceTests
    Implements IClassFixture(Of SshDisplays)

    Private ReadOnly _display As SshDisplays

    Public Sub New(fixture As SshDisplays)
        _display = fixture
    End Sub

    Private Const Xsl = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">{0}</xsl:stylesheet>"
    Private Const DoNothing = "resource://Transforms/DoNothing.xsl"

    <Fact>
    Public Sub StylesheetsMakeTheLinesSentAndAnInvalidOneIsReported()
        Using svc As New ComposedService(SerializationOptions.All), web As New StandInHttpServer()
            web.Pages("/data") = "<LiveData><Line1>one</Line1><Line2>two</Line2></LiveData>"
            web.Pages("/rename.xsl") = String.Format(Xsl, "<xsl:template match=""/*""><LiveData><Line3><xsl:value-of select=""Line1""/></Line3></LiveData></xsl:template>")
            web.Pages("/bad.xsl") = String.Format(Xsl, "<xsl:template match=""/""><xsl:value-of select=""((""/></xsl:template>")
            Dim events As New Recorder
            RunTask(svc, _display, events, Generic(web, "data", web.Prefix & "rename.xsl"), Generic(web, "data", web.Prefix & "bad.xsl"))

            Dim execution = svc.Part(Of ExecutionManager)()
            Assert.True(WaitFor(Function() events.Has("Transfer Sending line 3") AndAlso execution.GetCurrentTaskStatus().OfType(Of LiveDataEventArgs)().Any(
                                    Function(s) s.Component = SourceComponent.Display AndAlso s.Status = SourceComponentStatus.Failed)), events.ToString())
            Assert.False(events.Has("Transfer Sending line 1") OrElse events.Has("Transfer Sending line 2"), events.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ASourceAddedToARunningTaskIsPolledWithTheOthers()
        Using svc As New ComposedService(SerializationOptions.All), web As New StandInHttpServer()
            web.Pages("/a") = "<LiveData><Line1>a</Line1></LiveData>"
            web.Pages("/b") = "<LiveData><Line2>b</Line2></LiveData>"
            Dim events As New Recorder
            Dim task = RunTask(svc, _display, events, Generic(web, "a", DoNothing))
            Assert.True(WaitFor(Function() events.Has("Transfer Sending line 1")), events.ToString())

            svc.Part(Of TaskManager)().UpdateInfo(task.Id, Info(Generic(web, "a", DoNothing), Generic(web, "b", DoNothing)))
            Assert.True(WaitFor(Function() events.Has("Transfer Sending line 2")), events.ToString() & " display data: " & DirectCast(task.Info, LiveDataTaskInfo).DisplayData)
            events.Events.Clear()
            web.Pages("/a") = "<LiveData><Line1>changed</Line1></LiveData>"
            Assert.True(WaitFor(Function() DirectCast(task.Info, LiveDataTaskInfo).DisplayData.Contains("changed") AndAlso events.Has("Transfer Sending line 1")), events.ToString())
        End Using
    End Sub

    Private Shared Function Generic(web As StandInHttpServer, input As String, transform As String) As GenericSource
        Return New GenericSource With {.Input = MaybeFileAddress.FromAddress(web.Prefix & input), .Transform = MaybeFileAddress.FromAddress(transform), .UpdateFrequency = TimeSpan.FromSeconds(1)}
    End Function

    Private Shared Function Info(ParamArray sources As GenericSource()) As LiveDataTaskInfo
        Dim result As New LiveDataTaskInfo()
        For Each source In sources
            result.Sources.Add(source)
        Next
        Return result
    End Function

    ''' <summary>
    ''' A Live Data task with these sources, on an Ethernet target of the display, run.
    ''' </summary>
    Private Shared Function RunTask(svc As ComposedService, display As SshDisplays, events As Recorder, ParamArray sources As GenericSource()) As Task
        Dim ssh = svc.Part(Of SshNetTargetProvider)()
        ssh.UpdateNetwork(Guid.NewGuid(), "Net", "127.0.0.1", display.Ports(0), display.Ports(0), 2, True)
        Dim target = svc.Part(Of TargetManager)().Create("Ethernet", "D", New SshNetTargetInfo With {.SshNetwork = ssh.GetNetworks().Single(), .IpAddr = "127.0.0.1", .Port = display.Ports(0), .Address = 3})
        Dim tasks = svc.Part(Of TaskManager)()
        Dim task = tasks.Create("Live Data", "LD")
        tasks.UpdateInfo(task.Id, Info(sources))
        tasks.AddTarget(task.Id, target.Id)
        Dim execution = svc.Part(Of ExecutionManager)()
        DirectCast(execution.EventSource, ExecutionEventSource).Subscribe(events)
        execution.Run(task.Id)
        Return task
    End Function

End Class
