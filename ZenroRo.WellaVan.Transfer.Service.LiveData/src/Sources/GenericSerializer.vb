Imports System.Globalization
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins

Namespace Sources

    ''' <summary>
    ''' Saves a Generic source as &lt;Generic input= transform= updateFrequency=/&gt;, the shape the
    ''' database converter writes. An address that is a task file also keeps the file's details in an
    ''' InputFile or TransformFile element.
    ''' </summary>
    <XmlSourceSerializer(GenericSource.SourceName)>
    Public NotInheritable Class GenericSerializer
        Implements IXmlSourceSerializer

        Public Function Serialize(source As ISourceAddress) As XElement Implements IXmlSourceSerializer.Serialize
            Dim generic = DirectCast(source, GenericSource)
            Return <Generic input=<%= GetAddress(generic.Input) %>
                       transform=<%= GetAddress(generic.Transform) %>
                       updateFrequency=<%= generic.UpdateFrequency.ToString("c", CultureInfo.InvariantCulture) %>>
                       <%= SerializeFile(generic.Input, "InputFile") %>
                       <%= SerializeFile(generic.Transform, "TransformFile") %>
                   </Generic>
        End Function

        Public Function Deserialize(data As XElement) As ISourceAddress Implements IXmlSourceSerializer.Deserialize
            Dim generic As New GenericSource() With {
                .Input = DeserializeAddress(data.@input, data.<InputFile>.FirstOrDefault()),
                .Transform = DeserializeAddress(data.@transform, data.<TransformFile>.FirstOrDefault())}
            ' A missing frequency keeps the source's default.
            If Not String.IsNullOrWhiteSpace(data.@updateFrequency) Then
                generic.UpdateFrequency = TimeSpan.Parse(data.@updateFrequency, CultureInfo.InvariantCulture)
            End If
            Return generic
        End Function

        Private Shared Function GetAddress(address As MaybeFileAddress) As String
            Return If(address Is Nothing, String.Empty, address.Address)
        End Function

        Private Shared Function SerializeFile(address As MaybeFileAddress, elementName As String) As XElement
            Dim fileAddress = TryCast(address, MaybeFileAddress.FileAddress)
            If fileAddress Is Nothing Then Return Nothing

            Dim file = fileAddress.File
            Return <<%= elementName %>>
                       <Name><%= file.Name %></Name>
                       <LastWriteTimeUtc><%= file.LastWriteTimeUtc %></LastWriteTimeUtc>
                       <Crc><%= file.Crc.ToString("X8", CultureInfo.InvariantCulture) %></Crc>
                       <OriginalName><%= file.OriginalName %></OriginalName>
                       <OriginalComputer><%= file.OriginalComputer %></OriginalComputer>
                   </>
        End Function

        Private Shared Function DeserializeAddress(address As String, fileElement As XElement) As MaybeFileAddress
            If fileElement IsNot Nothing Then
                Return MaybeFileAddress.FromFile(New TaskFile() With {
                    .Name = fileElement.<Name>.Value,
                    .LastWriteTimeUtc = CDate(fileElement.<LastWriteTimeUtc>.First()),
                    .Crc = Integer.Parse(fileElement.<Crc>.Value, NumberStyles.HexNumber, CultureInfo.InvariantCulture),
                    .OriginalName = fileElement.<OriginalName>.Value,
                    .OriginalComputer = fileElement.<OriginalComputer>.Value})
            End If
            If String.IsNullOrEmpty(address) Then Return Nothing
            Return MaybeFileAddress.FromAddress(address)
        End Function

    End Class

End Namespace
