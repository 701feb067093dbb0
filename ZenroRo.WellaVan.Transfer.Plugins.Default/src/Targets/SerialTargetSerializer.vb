' Converts serial targets and their serial networks to and from XML, keeping the network list in
' the shared provider. Each target's info refers to its network by Guid or by name, and that
' reference is resolved against the provider. The interface members write or replace the whole
' network list. Networks must therefore be loaded through Deserialize before any target info that
' refers to them is read back.
Imports System.Globalization
Imports System.ComponentModel.Composition
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Targets
    <XmlTargetSerializer("Serial")> _
    Public NotInheritable Class SerialTargetSerializer
        Inherits XmlItemSerializer(Of Target, SerialTargetInfo)
        Implements IXmlDataSerializer

        ''' <summary>
        ''' Shared with the interface members: Deserialize replaces its networks, and
        ''' DeserializeSpecific looks targets' networks up in it.
        ''' </summary>
        Private ReadOnly _provider As SerialTargetProvider

#Region "Constructor"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SerialTargetSerializer"/> class.
        ''' </summary>
        ''' <param name="provider">The data provider.</param>
        ''' <exception cref="ArgumentNullException"><paramref name="provider"/> is <see langword="null" />.</exception>
        <ImportingConstructor> _
        Public Sub New(provider As SerialTargetProvider)
            If provider Is Nothing Then Throw New ArgumentNullException("provider")

            _provider = provider
        End Sub
#End Region

        Protected Overrides Function DeserializeSpecific(data As XElement, _
            version As Version) As SerialTargetInfo

            Dim info = New SerialTargetInfo
            Dim networkId As Guid
            ' Serialized targets store the network Guid, so they take this branch; a non-Guid
            ' value is treated as a network name.
            If Guid.TryParse(data.<Network>.Value, networkId) Then
                info.Network = _provider(Guid.Parse(data.<Network>.Value))
            Else
                ' The name must match exactly, case included; First throws when no network has
                ' that name.
                info.Network = _
                    _provider.Networks.Where( _
                    Function(n) String.Equals(n.Name, data.<Network>.Value, StringComparison.Ordinal)).First()
            End If
            ' All three numbers use the invariant culture, matching SerializeSpecific, so "1000"
            ' reads back as 1000 on any machine.
            info.Bank = _
                Integer.Parse(data.<Bank>.Value, CultureInfo.InvariantCulture)
            info.Channel = _
                Integer.Parse(data.<Channel>.Value, CultureInfo.InvariantCulture)
            info.Address = _
                Integer.Parse(data.<Address>.Value, CultureInfo.InvariantCulture)

            Return info
        End Function

        Protected Overrides Function SerializeSpecific(info As SerialTargetInfo) As XElement

            ' The network is written as its Id, so a round trip resolves through the Guid branch
            ' of DeserializeSpecific.
            Return <SerialTargetInfo>
                       <Network><%= info.Network.Id %></Network>
                       <Bank><%= info.Bank.ToString(CultureInfo.InvariantCulture) %></Bank>
                       <Channel><%= info.Channel.ToString(CultureInfo.InvariantCulture) %></Channel>
                       <Address><%= info.Address.ToString(CultureInfo.InvariantCulture) %></Address>
                   </SerialTargetInfo>
        End Function

        Private ReadOnly Property ElementName As String Implements IXmlDataSerializer.ElementName
            Get
                Return "Serial"
            End Get
        End Property

        Private Sub Deserialize(data As XElement) Implements IXmlDataSerializer.Deserialize
            Dim parsedId As Guid
            If data Is Nothing Then Throw New ArgumentNullException("data")

            ' Replaces the provider's networks with one per Network child. parsedId is reused
            ' safely because each lambda call reads it right after TryParse sets it.
            _provider.ResetNetworks(data.<Network>. _
                                    Select(Function(n) New SerialNetwork( _
                                                       If(Guid.TryParse(n.@id, parsedId), parsedId, Guid.NewGuid()), _
                                                       n.@name, _
                                                       n.@port, _
                                                       Integer.Parse( _
                                                           n.@baudRate, _
                                                           CultureInfo.InvariantCulture)) With {.IsHub = _
                                                           Boolean.Parse(n.@isHub)}))
        End Sub

        Private Function Serialize() As XElement Implements IXmlDataSerializer.Serialize
            ' ElementName is private to the interface, hence the cast; the root is "Serial".
            Dim element As New XElement(DirectCast(Me, IXmlDataSerializer).ElementName)

            element.Add(_provider.Networks.Select( _
                    Function(n)
                        ' IsHub is written as "true" or "false", which Boolean.Parse in
                        ' Deserialize reads back.
                        Return <Network
                                   id=<%= n.Id %>
                                   name=<%= n.Name %>
                                   port=<%= n.Port %>
                                   baudRate=<%= n.BaudRate.ToString(CultureInfo.InvariantCulture) %>
                                   isHub=<%= n.IsHub %>/>
                    End Function))

            Return element
        End Function

    End Class
End Namespace
