' Converts Scheduled Message task info to and from XML. DeserializeSpecific builds a new info
' object from the Collection, optional Poll and Control elements, and SerializeSpecific writes the
' same shape back. The poll span, durations and bounds are read with the invariant culture, so a
' file parses the same on any locale. Element names must stay matched between the two methods.
Imports System.Globalization
Imports System.Windows
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.WellaVan.Transfer.ScheduledMessage
Imports ZenroRo.Extensions

<XmlTaskSerializer("Scheduled Message", ScheduleType.Sustained, IgnoreUpdateFrequency:=True)>
Public NotInheritable Class TaskSerializer
    Inherits XmlItemSerializer(Of Task, ScheduledMessageTaskInfo)

    Protected Overrides Function DeserializeSpecific(data As XElement, version As Version) As ScheduledMessageTaskInfo
        Dim info As New ScheduledMessageTaskInfo
        ' Collection is required, and First throws if it is missing.
        DeserializeTo(data.Elements("Collection").First, info.Collection)

        Dim pollElement As XElement = data.Elements("Poll").FirstOrDefault
        If (pollElement IsNot Nothing) Then
            info.PollRate = TimeSpan.Parse(pollElement.Value, CultureInfo.InvariantCulture)
            ' A positive span such as 00:05:00 turns polling on, while 00:00:00 leaves it off.
            ' Without a Poll element, both values keep their defaults.
            info.Polled = info.PollRate > TimeSpan.Zero
        End If

        For Each elem As XElement In data.Elements("Controls").Elements("Control")
            Dim c As New ScheduledMessageControl()
            c.Name = elem.Elements("Name").Value
            c.Directory = elem.Elements("Directory").Value
            c.Duration = Integer.Parse(elem.Elements("Duration").Value, CultureInfo.InvariantCulture)

            ' Bounds is required, and its four attributes are parsed as invariant doubles into a
            ' Rect.
            Dim boundsElement As XElement = elem.Elements("Bounds").First
            c.Bounds = New Rect(Double.Parse(boundsElement.@left, CultureInfo.InvariantCulture),
                                Double.Parse(boundsElement.@top, CultureInfo.InvariantCulture),
                                Double.Parse(boundsElement.@width, CultureInfo.InvariantCulture),
                                Double.Parse(boundsElement.@height, CultureInfo.InvariantCulture))

            ' PreserveMessages may be absent, and False is passed as the fallback for older files.
            c.PreserveExistingMessages = elem.Elements("PreserveMessages").ParseOrDefault(Of Boolean)(AddressOf Boolean.Parse, False)
            info.Controls.Add(c)
        Next

        Return info
    End Function

    Protected Overrides Function SerializeSpecific(info As ScheduledMessageTaskInfo) As XElement
        ' When polling is off, Poll is written as zero, which deserialization reads back as Polled
        ' False. This lets the flag survive a round trip without an element of its own.
        Return <ScheduledMessage>
                   <%= Serialize(info.Collection, "Collection") %>
                   <Poll><%= If(info.Polled, info.PollRate, TimeSpan.Zero).ToString(Nothing, CultureInfo.InvariantCulture) %></Poll>
                   <Controls>
                       <%= From c As ScheduledMessageControl In info.Controls
                           Select <Control>
                                      <Name><%= c.Name %></Name>
                                      <Directory><%= c.Directory %></Directory>
                                      <Duration><%= c.Duration.ToString(CultureInfo.InvariantCulture) %></Duration>
                                      <Bounds left=<%= c.Bounds.Left %>
                                          top=<%= c.Bounds.Top %>
                                          width=<%= c.Bounds.Width %>
                                          height=<%= c.Bounds.Height %>/>
                                      <PreserveMessages><%= c.PreserveExistingMessages %></PreserveMessages>
                                  </Control> %>
                   </Controls>
               </ScheduledMessage>
    End Function
End Class
