' Converts live-data task info to and from XML, with output marked as version 2.0. Per-source XML
' is delegated to imported serializers kept in a case-sensitive map by source name. On reading,
' the element's local name picks the serializer; on writing, the source's Name does.
Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

<XmlTaskSerializer("Live Data", ScheduleType.Sustained)>
Public NotInheritable Class TaskSerializer
    Inherits XmlItemSerializer(Of Core.Task, LiveDataTaskInfo)

    <ImportingConstructor()>
    Public Sub New(<ImportMany> providers As IEnumerable(Of Lazy(Of IXmlSourceSerializer, ISourceMetadata)))

        If providers Is Nothing Then
            Throw New ArgumentNullException("providers")
        End If

        _providers = providers.ToDictionary(Function(l) l.Metadata.Name, Function(l) l.Value, StringComparer.Ordinal)

    End Sub


    Protected Overrides ReadOnly Property CurrentVersion() As Version

        Get

            Return New Version(2, 0)

        End Get

    End Property


    Protected Overrides Function DeserializeSpecific(data As XElement, version As Version) As LiveDataTaskInfo

        Dim info As New LiveDataTaskInfo()

        ' Version 1 data holds the collection as element text. Later versions hold a nested
        ' element, and First() throws if it is absent.
        Select Case version.Major
            Case 1
                DeserializeFileNameToTaskFile(data.<Collection>.Value, info.Collection)
            Case Else
                DeserializeTo(data.<Collection>.First(), info.Collection)
        End Select

        For Each element In data.<Sources>.Elements()
            Dim serializer As IXmlSourceSerializer = Nothing
            ' Source elements with no matching serializer are skipped, so they are absent from the
            ' info and from the next save.
            If _providers.TryGetValue(element.Name.LocalName, serializer) Then
                info.Sources.Add(serializer.Deserialize(element))
            End If
        Next

        ' The descendant axis finds CustomerId at any depth; if there is none, Value yields
        ' Nothing.
        info.CustomerId = data...<CustomerId>.Value

        Return info

    End Function

    Protected Overrides Function SerializeSpecific(info As LiveDataTaskInfo) As XElement

        ' Looking up s.Name throws KeyNotFoundException for a source whose name has no serializer.
        Return <LiveData>
                       <%= Serialize(info.Collection, "Collection") %>
                       <CustomerId><%= info.CustomerId %></CustomerId>
                       <Sources><%= info.Sources.Select(Function(s) _providers(s.Name).Serialize(s)) %></Sources>
                   </LiveData>

    End Function


    Private ReadOnly _providers As Dictionary(Of String, IXmlSourceSerializer)

End Class
