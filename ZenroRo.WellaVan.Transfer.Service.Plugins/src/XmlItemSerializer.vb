Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Writes an info as the element SerializeSpecific builds, tagged with a version attribute, and
''' reads it back with that version. Elements without the attribute count as version 1.0.
''' </summary>
Public MustInherit Class XmlItemSerializer(Of TItem As TransferItem, TInfo As Class)
    Implements IXmlItemSerializer(Of TItem)

    ''' <summary>
    ''' The version written with every serialized info.
    ''' </summary>
    Protected Overridable ReadOnly Property CurrentVersion As Version
        Get
            Return New Version(1, 0)
        End Get
    End Property

    Public Function Serialize(info As Object) As XElement Implements IXmlItemSerializer(Of TItem).Serialize
        If info Is Nothing Then Throw New ArgumentNullException("info")
        Dim infoParsed = TryCast(info, TInfo)
        If infoParsed Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.WrongInfoTypeMessage, "serialize"), "info")
        Dim data = SerializeSpecific(infoParsed)
        data.SetAttributeValue("version", CurrentVersion.ToString())
        Return data
    End Function

    Public Function Deserialize(data As XElement) As Object Implements IXmlItemSerializer(Of TItem).Deserialize
        If data Is Nothing Then Throw New ArgumentNullException("data")
        Dim version As Version = If(data.Attribute("version") Is Nothing, New Version(1, 0), System.Version.Parse(data.Attribute("version").Value))
        Return DeserializeSpecific(data, version)
    End Function

    Protected MustOverride Function DeserializeSpecific(data As XElement, version As Version) As TInfo
    Protected MustOverride Function SerializeSpecific(info As TInfo) As XElement

    ''' <summary>
    ''' Writes a task file as an element of the given name, in the form the v1 converter writes:
    ''' the CRC as eight hex digits and the time as an XML date.
    ''' </summary>
    Protected Shared Function Serialize(file As TaskFile, elementName As String) As XElement
        If file Is Nothing Then Throw New ArgumentNullException("file")
        Return New XElement(elementName,
                            New XElement("Name", file.Name),
                            New XElement("LastWriteTimeUtc", file.LastWriteTimeUtc),
                            New XElement("Crc", file.Crc.ToString("X8", CultureInfo.InvariantCulture)),
                            New XElement("OriginalName", file.OriginalName),
                            New XElement("OriginalComputer", file.OriginalComputer))
    End Function

    ''' <summary>
    ''' Fills a task file from an element written by Serialize.
    ''' </summary>
    Protected Shared Sub DeserializeTo(data As XElement, file As TaskFile)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If file Is Nothing Then Throw New ArgumentNullException("file")
        file.Name = data.Element("Name").Value
        file.LastWriteTimeUtc = XmlConvert.ToDateTime(data.Element("LastWriteTimeUtc").Value, XmlDateTimeSerializationMode.RoundtripKind)
        file.Crc = Integer.Parse(data.Element("Crc").Value, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
        file.OriginalName = data.Element("OriginalName").Value
        file.OriginalComputer = data.Element("OriginalComputer").Value
    End Sub

    ''' <summary>
    ''' Version 1 data names a file by its path only. The file is read when it exists here;
    ''' otherwise only its names and this machine are kept, as the v1 converter does.
    ''' </summary>
    Protected Shared Sub DeserializeFileNameToTaskFile(fileName As String, file As TaskFile)
        If file Is Nothing Then Throw New ArgumentNullException("file")
        Dim original As TaskFile
        If Not String.IsNullOrWhiteSpace(fileName) AndAlso IO.File.Exists(fileName) Then
            original = TaskFile.FromOriginalFile(fileName)
        Else
            original = New TaskFile() With {.Name = Path.GetFileName(fileName),
                                            .OriginalName = fileName,
                                            .OriginalComputer = Environment.MachineName}
        End If
        original.CopyTo(file)
    End Sub
End Class
