Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.Reactive.Linq
Imports System.Runtime.Serialization
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

' A plug-in of type "Fake" for tasks and targets, found by the service's catalog beside it.

<DataContract>
Public Class FakeInfo
    Implements INotifyPropertyChanged
    Private _value As String
    <DataMember>
    Public Property Value As String
        Get
            Return _value
        End Get
        Set(v As String)
            _value = v
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

<TargetInfoProvider("Fake")>
Public Class FakeTargetProvider
    Inherits TargetInfoProvider(Of FakeInfo)

    Public Overrides Function Discover(parameters As TargetDiscoveryParameters, requestTransmission As Func(Of String, ITargetInfoProvider, IObservable(Of Object)), transmissionCompleted As Action(Of IObservable(Of Object))) As IProgressObservable(Of String, Target)
        Return ProgressObservable.Empty(Of String, Target)()
    End Function
    Protected Overrides Sub UpdateSpecific(currentInfo As FakeInfo, newInfo As FakeInfo)
        currentInfo.Value = newInfo.Value
    End Sub
    Protected Overrides Function IsValidSpecific(info As FakeInfo) As Boolean
        Return info.Value IsNot Nothing
    End Function
    Protected Overrides Function InfoMatchesSpecific(existingInfo As FakeInfo, newInfo As FakeInfo) As Boolean
        Return existingInfo.Value = newInfo.Value
    End Function
    Protected Overrides Function GetQueueNameSpecific(info As FakeInfo) As String
        Return "fake"
    End Function
    Public Overrides Function CreateQueuePort(queueName As String) As ConfiguredPort
        Return New ConfiguredPort(New Object(), Function(p) False)
    End Function
End Class

<TaskInfoProvider("Fake")>
Public Class FakeTaskProvider
    Inherits TaskInfoProvider(Of FakeInfo)
    Protected Overrides Sub UpdateSpecific(currentInfo As FakeInfo, newInfo As FakeInfo)
        currentInfo.Value = newInfo.Value
    End Sub
End Class

<XmlTargetSerializer("Fake")>
Public Class FakeTargetSerializer
    Inherits XmlItemSerializer(Of Target, FakeInfo)
    Protected Overrides Function DeserializeSpecific(data As XElement, version As Version) As FakeInfo
        Return New FakeInfo With {.Value = data.@value}
    End Function
    Protected Overrides Function SerializeSpecific(info As FakeInfo) As XElement
        Return <Fake value=<%= info.Value %>/>
    End Function
End Class

<XmlTaskSerializer("Fake")>
Public Class FakeTaskSerializer
    Inherits XmlItemSerializer(Of Task, FakeInfo)
    Protected Overrides Function DeserializeSpecific(data As XElement, version As Version) As FakeInfo
        Return New FakeInfo With {.Value = data.@value}
    End Function
    Protected Overrides Function SerializeSpecific(info As FakeInfo) As XElement
        Return <Fake value=<%= info.Value %>/>
    End Function
End Class

<TransferExecutor("Fake", "Fake")>
Public Class FakeExecutor
    Inherits TransferExecutor(Of FakeInfo, FakeInfo, Object)
    Protected Overrides Function ExecuteSpecific(taskInfo As FakeInfo, targetInfo As FakeInfo, targetPort As Object, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
        Return Observable.Return(New TargetProgressEventArgs("sent " & taskInfo.Value & " to " & targetInfo.Value, TransferStatus.Sending))
    End Function
End Class

<Export(GetType(ITargetTester)), ExportMetadata("Type", "Fake")>
Public Class FakeTester
    Implements ITargetTester
    Public Function Execute(targetInfo As Object, port As Object) As IObservable(Of TestStatusEventArgs) Implements ITargetTester.Execute
        Return Observable.Return(New TestStatusEventArgs("answered " & DirectCast(targetInfo, FakeInfo).Value))
    End Function
End Class

<TargetMonitor("Fake", "Fake")>
Public Class FakeMonitor
    Implements ITargetMonitor
    Public Function Monitor(target As Target, events As IObservable(Of TransferProgressEventArgs)) As IObservable(Of String) Implements ITargetMonitor.Monitor
        Return events.Select(Function(e) target.Name & ": " & e.Message)
    End Function
End Class

<Notifier("Fake"), XmlConfigurable>
Public Class FakeNotifier
    Implements INotifier, IXmlConfigurable
    Public Shared ReadOnly Sent As New List(Of String)
    Public Property Address As String = "nobody"
    Public Sub Send(notification As String) Implements INotifier.Send
        SyncLock Sent
            Sent.Add(Address & " <- " & notification)
        End SyncLock
    End Sub
    Public Function SendTestMessage() As Exception Implements INotifier.SendTestMessage
        Return New InvalidOperationException("no route to " & Address)
    End Function
    Public ReadOnly Property ElementName As String Implements IXmlConfigurable.ElementName
        Get
            Return "FakeNotifier"
        End Get
    End Property
    Public Function Serialize(session As XElement) As XElement Implements IXmlConfigurable.Serialize
        Return <FakeNotifier address=<%= Address %>/>
    End Function
    Public Sub Deserialize(data As XElement, session As XElement) Implements IXmlConfigurable.Deserialize
        Address = data.@address
    End Sub
End Class

<TaskInfoProvider("Fake Sustained", ScheduleType.Sustained)>
Public Class FakeSustainedTaskProvider
    Inherits FakeTaskProvider
End Class
