Imports System.Net
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Dispatcher
Imports System.Threading
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

''' <summary>
''' Hosts a stand-in of the service on a loopback port, one ServiceHost per port as Mono needs,
''' with the binding and endpoint the clients use; each contract sits at base/path.
''' </summary>
Friend Module Wire
    Friend Function Listen(instance As Object, ByRef address As String, ParamArray contracts As Tuple(Of Type, String)()) As ServiceHost
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        address = "net.tcp://127.0.0.1:" & port & "/WellaVanTransfer"
        Dim host As New ServiceHost(instance)
        Dim binding = WcfBindingHelper.CreateDefaultBinding()
        For Each c In contracts
            Dim uri As New Uri(address & c.Item2)
            Dim endpoint = host.AddServiceEndpoint(c.Item1, binding, uri)
            endpoint.Address = WcfBindingHelper.CreateEndpoint(uri)
            ' All endpoints listen on the base address, so the host opens a single listener.
            endpoint.ListenUri = New Uri(address)
        Next
        host.Open()
        ' Mono's TcpChannelListener looks through the sessions it has accepted each time it takes a
        ' connection, and throws there when one of them closes meanwhile, as the clients' one channel
        ' per call does: the new connection is dropped unread and its call waits for good. The
        ' stand-in's listener keeps no such list.
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        For Each dispatcher As ChannelDispatcher In host.ChannelDispatchers
            Dim listener As Object = dispatcher.Listener
            listener = listener.GetType().GetField("inner_listener", flags).GetValue(listener)
            listener.GetType().GetField("accepted_channels", flags).SetValue(listener, New NoSessions())
        Next
        Return host
    End Function

    Private NotInheritable Class NoSessions
        Inherits SynchronizedCollection(Of IDuplexSessionChannel)

        Protected Overrides Sub InsertItem(index As Integer, item As IDuplexSessionChannel)
        End Sub
    End Class

    Friend Function Contract(Of T)(path As String) As Tuple(Of Type, String)
        Return Tuple.Create(GetType(T), path)
    End Function

    ''' <summary>Waits up to fifteen seconds for a condition set by another thread.</summary>
    Friend Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Return SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(15))
    End Function
End Module
