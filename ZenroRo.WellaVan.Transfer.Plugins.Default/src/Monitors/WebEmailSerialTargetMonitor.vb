' Builds the notification text a serial-target monitor produces when a target loses or regains
' communication. Both message methods start from the same dictionary of target fields, add an
' "evt" field, and render each pair as a child element of a "WebEmail" XML element, which is the
' shape WebEmailNotifier.Send reads back into form fields. It also reads and writes its
' consecutive-failure threshold as XML configuration.
Imports System.Xml.Linq
Imports ZenroRo.Extensions
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Monitors

<TargetMonitor("Serial", "WebEmail")>
<XmlConfigurable>
Public NotInheritable Class WebEmailSerialTargetMonitor
    Inherits SerialTargetMonitor
    Implements IXmlConfigurable

    ReadOnly Property ElementName As String Implements IXmlConfigurable.ElementName
        Get
            Return "WebEmailSerialTarget"
        End Get
    End Property

    Public Sub Deserialize(data As XElement, session As Xml.Linq.XElement) Implements IXmlConfigurable.Deserialize
        ' Only "Threshold" child elements are read, and they are parsed with the invariant
        ' culture, so the value does not depend on the machine's locale; 3 is passed as the
        ' default value.
        ConsecutiveFailureThreshold = data.Elements("Threshold").ParseOrDefault(Function(s As String) Integer.Parse(s, System.Globalization.CultureInfo.InvariantCulture), 3)
    End Sub

    Public Function Serialize(session As Xml.Linq.XElement) As Xml.Linq.XElement Implements IXmlConfigurable.Serialize
        Dim root = New XElement(ElementName)
        root.Add(New XElement("Threshold", ConsecutiveFailureThreshold))
        Return root
    End Function

    Protected Overrides Function CreateFailureMessage(target As Target) As String
        Dim parts = GetCommonParts(target)
        parts.Add("evt", "lost communication")
        Return PrintParts(parts)
    End Function

    Protected Overrides Function CreateSuccessMessage(target As Target) As String
        Dim parts = GetCommonParts(target)
        parts.Add("evt", "reestablished communication")
        Return PrintParts(parts)
    End Function

    ''' <summary>
    ''' "dis" is always present. The port, bank, channel and address fields are added only when Info
    ''' is a SerialTargetInfo, so any other target yields just its name. Callers add "evt"
    ''' afterwards, which cannot collide with these keys, so Dictionary.Add does not throw.
    ''' </summary>
    Private Function GetCommonParts(target As Target) As Dictionary(Of String, String)
        Dim parts = New Dictionary(Of String, String)
        parts.Add("dis", target.Name)
        Dim info = TryCast(target.Info, SerialTargetInfo)
        If info IsNot Nothing Then
            parts.Add("com", info.Network.Port)
            parts.Add("bnk", info.Bank.ToString)
            parts.Add("chn", info.Channel.ToString)
            parts.Add("adr", info.Address.ToString)
        End If
        Return parts
    End Function

    Private Function PrintParts(parts As IDictionary(Of String, String)) As String
        Dim root = New Xml.Linq.XElement("WebEmail")
        ' Each pair becomes one element in dictionary enumeration order. A failure message gives,
        ' for example, <WebEmail><dis>...</dis><com>...</com>...<evt>lost
        ' communication</evt></WebEmail>.
        root.Add(From kv In parts Select New XElement(kv.Key, kv.Value))
        Return root.ToString
    End Function

End Class

End Namespace
