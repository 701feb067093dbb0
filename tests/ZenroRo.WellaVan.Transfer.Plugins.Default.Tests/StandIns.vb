Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

' The stand-ins share the current directory and the serial shim; one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs stubs/displays/standin.py until disposed (its input is closed then).
''' </summary>
Friend NotInheritable Class StandIn
    Implements IDisposable

    Private ReadOnly _process As Process
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Link As String = Root & ".tty"

    Public Sub New(kind As String, ParamArray arguments As String())
        Dim python = If(IO.File.Exists("/usr/bin/python3"), "/usr/bin/python3", "python3")
        Dim script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin.py")
        _process = Process.Start(New ProcessStartInfo(python, String.Join(" ", {script, kind, "--root", Root, "--link", Link}.Concat(arguments))) With {
                                 .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Dim ready = _process.StandardOutput.ReadLineAsync()
        If Not ready.Wait(30000) OrElse ready.Result <> "ready" Then Throw New TimeoutException("The stand-in display did not start.")
    End Sub

    Public Shared Function Serial(ParamArray displays As String()) As StandIn
        Return New StandIn("serial", displays.SelectMany(Function(d) {"--display", d}).ToArray())
    End Function

    Public Function File(ParamArray parts As String()) As String
        Return Path.Combine({Root}.Concat(parts).ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.StandardInput.Close()
        If Not _process.WaitForExit(10000) Then _process.Kill()
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Free ports in a row on 127.0.0.1, below the range the system gives to port 0 and to outgoing
    ''' connections: a test running beside this one takes none of them before the stand-in, which
    ''' binds them about a second later.
    ''' </summary>
    Public Shared Function FreePorts(count As Integer) As Integer()
        Dim random As New Random(Guid.NewGuid().GetHashCode())
        Do
            Dim ports = Enumerable.Range(random.Next(20000, 32000), count).ToArray()
            Try
                For Each port In ports
                    Dim listener As New TcpListener(IPAddress.Loopback, port)
                    listener.Start()
                    listener.Stop()
                Next
                Return ports
            Catch ex As SocketException
            End Try
        Loop
    End Function
End Class

''' <summary>
''' Two SSH displays on 127.0.0.1 (rotary switches 3 and 4), shared by the tests: the transceivers
''' read the display key from Keys\*.pub in the current directory once.
''' </summary>
Public NotInheritable Class SshDisplays
    Implements IDisposable

    Private ReadOnly _directory As String = Environment.CurrentDirectory
    Friend ReadOnly Ports As Integer() = StandIn.FreePorts(2)
    Friend ReadOnly Displays As New StandIn("ssh", "--display", Ports(0) & ",3", "--display", Ports(1) & ",4")

    Public Sub New()
        Environment.CurrentDirectory = Displays.Root
    End Sub

    Friend Function Network() As SshNetwork
        Return New SshNetwork(Guid.NewGuid(), "Net", "127.0.0.1", Ports(0), Ports(1), 2, True)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _directory
        Displays.Dispose()
    End Sub
End Class

''' <summary>
''' A web form endpoint on 127.0.0.1 that keeps the bodies posted to it.
''' </summary>
Friend NotInheritable Class HttpStandIn
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Url As String = String.Format("http://127.0.0.1:{0}/notify/", StandIn.FreePorts(1)(0))
    Public ReadOnly Posts As New BlockingCollection(Of String)

    Public Sub New()
        _listener.Prefixes.Add(Url)
        _listener.Start()
        Global.System.Threading.Tasks.Task.Run(Sub()
                           While _listener.IsListening
                               Dim context = _listener.GetContext()
                               Using reader As New StreamReader(context.Request.InputStream)
                                   Posts.Add(reader.ReadToEnd())
                               End Using
                               context.Response.Close()
                           End While
                       End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class

''' <summary>
''' The service's target list, as far as the providers use it.
''' </summary>
Friend NotInheritable Class TargetList
    Implements ITargetManager

    Private ReadOnly _items As New List(Of Target)

    Public Sub AddItem(item As Target) Implements IItemManager(Of Target).AddItem
        _items.Add(item)
    End Sub

    Public Function GetItems() As IEnumerable(Of Target) Implements IItemManager(Of Target).GetItems
        Return _items.ToList()
    End Function

    Public Sub Delete(id As Guid) Implements IItemManager(Of Target).Delete
        _items.RemoveAll(Function(t) t.Id = id)
    End Sub

    Public Function GetItemTypes() As IEnumerable(Of String) Implements IItemManager(Of Target).GetItemTypes
        Throw New NotSupportedException()
    End Function

    Public Function GetItem(id As Guid) As Target Implements IItemManager(Of Target).GetItem
        Throw New NotSupportedException()
    End Function

    Public Sub Rename(id As Guid, name As String) Implements IItemManager(Of Target).Rename
        Throw New NotSupportedException()
    End Sub

    Public Sub UpdateInfo(id As Guid, info As Object) Implements IItemManager(Of Target).UpdateInfo
        Throw New NotSupportedException()
    End Sub

    Public Function Create(type As String, name As String, info As Object) As Target Implements ITargetManager.Create
        Throw New NotSupportedException()
    End Function

    Public Function CreateGroup(name As String, children As IEnumerable(Of Guid)) As TargetGroup Implements ITargetManager.CreateGroup
        Throw New NotSupportedException()
    End Function

    Public Sub UpdateChildren(groupId As Guid, newChildren As IEnumerable(Of Guid)) Implements ITargetManager.UpdateChildren
        Throw New NotSupportedException()
    End Sub
End Class

Friend Module Runs
    ''' <summary>
    ''' The results of a progress stream, once it has ended.
    ''' </summary>
    Public Function Results(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), seconds As Integer) As List(Of TResult)
        Return source.Timeout(TimeSpan.FromSeconds(seconds)).ToList().Wait().
            SelectMany(Function(e) e.Switch(Of IEnumerable(Of TResult))(Function(p) {}, Function(r) {r})).ToList()
    End Function

    ''' <summary>
    ''' Runs a transfer or run of an executor to its end.
    ''' </summary>
    Public Function Transfer(source As IObservable(Of TargetProgressEventArgs)) As IList(Of TargetProgressEventArgs)
        Return source.Timeout(TimeSpan.FromSeconds(120)).ToList().Wait()
    End Function

    Public Function TaskFor(fileName As String) As FileTaskInfo
        Return New FileTaskInfo With {.File = New TaskFile With {.Name = fileName}}
    End Function

    ''' <summary>
    ''' The task files are the zips beside the tests.
    ''' </summary>
    Public Function Resolve(file As TaskFile) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file.Name)
    End Function
End Module
