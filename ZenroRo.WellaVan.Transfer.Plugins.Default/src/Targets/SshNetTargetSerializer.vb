Imports System.ComponentModel.Composition
Imports System.Globalization
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.Xml.Linq

Namespace Targets

    ''' <summary>
    ''' Handles two kinds of XML: the per-target SshNetTargetInfo, through the base-class overrides,
    ''' and the shared list of networks, through IXmlDataSerializer. Both go through one provider. A
    ''' target finds its network in that provider, so Deserialize must load the networks before any
    ''' target data that names them is read.
    ''' </summary>
    <XmlTargetSerializer("Ethernet")>
    Public NotInheritable Class SshNetTargetSerializer
        Inherits XmlItemSerializer(Of Target, SshNetTargetInfo)
        Implements IXmlDataSerializer

        ''' <summary>
        ''' The same provider serves as the lookup source in DeserializeSpecific and as the store
        ''' that Deserialize replaces and Serialize writes out.
        ''' </summary>
        Private ReadOnly _provider As SshNetTargetProvider

        ''' <summary>
        ''' The composition container supplies the provider. A null one is rejected here, so no
        ''' later member has to check it.
        ''' </summary>
        <ImportingConstructor>
        Public Sub New(provider As SshNetTargetProvider)
            If provider Is Nothing Then
                Throw New ArgumentNullException(NameOf(provider))
            End If

            _provider = provider
        End Sub

        ''' <summary>
        ''' Port and Address are parsed with the invariant culture, matching how SerializeSpecific
        ''' writes them. If either element is missing, Value gives Nothing and Integer.Parse throws.
        ''' </summary>
        Protected Overrides Function DeserializeSpecific(data As XElement, version As Version) As SshNetTargetInfo
            ' The Network element may hold a network id or a network name; a Guid goes to the
            ' provider's indexer, anything else must match a name exactly (ordinal), and First
            ' throws when none does.
            Return New SshNetTargetInfo With {
                    .SshNetwork =
                    If(Guid.TryParse(data.<Network>.Value(), Nothing),
                        _provider(Guid.Parse(data.<Network>.Value())),
                        _provider.Networks.Where(Function(n) StringComparer.Ordinal.Equals(n.Name, data.<Network>.Value())).First()
                    ),
                    .MacAddr = data.<MacAddr>.Value(),
                    .IpAddr = data.<IpAddr>.Value(),
                    .Port = Integer.Parse(data.<Port>.Value(), CultureInfo.InvariantCulture),
                    .Address = Integer.Parse(data.<Address>.Value(), CultureInfo.InvariantCulture)}
        End Function

        ''' <summary>
        ''' Numbers are written with the invariant culture, so a value like 22 reads back unchanged
        ''' under any thread culture.
        ''' </summary>
        Protected Overrides Function SerializeSpecific(info As SshNetTargetInfo) As XElement
            ' The network is always written by Id, so reading back takes the Guid branch.
            Return _
                <SshNetTargetInfo>
                    <Network><%= info.SshNetwork.Id %></Network>
                    <MacAddr><%= info.MacAddr.ToString(CultureInfo.InvariantCulture) %></MacAddr>
                    <IpAddr><%= info.IpAddr.ToString(CultureInfo.InvariantCulture) %></IpAddr>
                    <Port><%= info.Port.ToString(CultureInfo.InvariantCulture) %></Port>
                    <Address><%= info.Address.ToString(CultureInfo.InvariantCulture) %></Address>
                </SshNetTargetInfo>
        End Function

#Region " IXmlDataSerializer "

        ''' <summary>
        ''' This is an explicit private implementation, so it can only be reached through an
        ''' IXmlDataSerializer reference, as Serialize does.
        ''' </summary>
        Private ReadOnly Property ElementName As String Implements IXmlDataSerializer.ElementName
            Get
                Return "Ethernet"
            End Get
        End Property

        ''' <summary>
        ''' The provider's whole network list is replaced by the Network children of data.
        ''' </summary>
        Private Sub Deserialize(data As XElement) Implements IXmlDataSerializer.Deserialize
            If data Is Nothing Then
                Throw New ArgumentNullException(NameOf(data))
            End If

            ' Select is lazy, so a parse error in any network's attributes surfaces while
            ' ResetNetworks enumerates the sequence. A missing startPort, endPort or isRouter
            ' throws. A portsPerChannel that is absent or not an integer, for example "abc",
            ' becomes 2.
            _provider.ResetNetworks(
                data.<Network>.Select(Function(n)
                                          Dim id As Guid
                                          Dim portsPerChannel As Integer
                                          ' A missing or unparseable id gets a new Guid, so
                                          ' targets saved with the old id will not match it.
                                          Return New SshNetwork(
                                              If(Guid.TryParse(n.@id, id), id, Guid.NewGuid()),
                                              n.@name,
                                              n.@ipAddr,
                                              Integer.Parse(n.@startPort, CultureInfo.InvariantCulture),
                                              Integer.Parse(n.@endPort, CultureInfo.InvariantCulture),
                                              If(Integer.TryParse(n.@portsPerChannel, portsPerChannel), portsPerChannel, 2),
                                              Boolean.Parse(n.@isRouter))
                                      End Function))

        End Sub

        ''' <summary>
        ''' Each network is written with its Id and all the attributes Deserialize reads. Ports use
        ''' the invariant culture, and isRouter's text form is accepted by Boolean.Parse. Saving and
        ''' then loading therefore keeps the Ids, so stored target references still resolve.
        ''' </summary>
        Private Function Serialize() As XElement Implements IXmlDataSerializer.Serialize
            ' The root element is named from ElementName, "Ethernet", the same name given in the
            ' class attribute.
            Return _
                <<%= CType(Me, IXmlDataSerializer).ElementName %>>
                    <%= _provider.Networks.Select(Function(n) <Network id=<%= n.Id %> name=<%= n.Name %> ipAddr=<%= n.IpAddr %> startPort=<%= n.StartPort.ToString(CultureInfo.InvariantCulture) %> endPort=<%= n.EndPort.ToString(CultureInfo.InvariantCulture) %> portsPerChannel=<%= n.PortsPerChannel.ToString(CultureInfo.InvariantCulture) %> isRouter=<%= n.IsRouter %>/>) %>
                </>
        End Function

#End Region
    End Class
End Namespace
