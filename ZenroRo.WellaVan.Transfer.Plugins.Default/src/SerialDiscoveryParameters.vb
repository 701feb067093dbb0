Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

''' <summary>
''' Only the DataMember-marked properties are serialized, and DataContract deserialization skips the
''' constructor, so a deserialized instance gets its ports through the Ports setter.
''' </summary>
<DataContract()> _
Public NotInheritable Class SerialDiscoveryParameters
    Inherits TargetDiscoveryParameters

    Private _fastSearch As Boolean
    Private _ports As ReadOnlyCollection(Of String)

    Public Sub New(ports As IEnumerable(Of String))
        MyBase.New("Serial")
        ' A null sequence is rejected here, before any copy is made.
        If ports Is Nothing Then
            Throw New ArgumentNullException("ports")
        End If

        ' Copies the ports so later changes to the caller's sequence leave Ports unchanged; an
        ' empty sequence is accepted.
        Me._ports = ports.ToList().AsReadOnly()
    End Sub

    <DataMember()> _
    Public Property FastSearch As Boolean
        Get
            Return _fastSearch
        End Get
        Set
            _fastSearch = Value
        End Set
    End Property

    <DataMember()> _
    Public Property Ports As ReadOnlyCollection(Of String)
        Get
            Return _ports
        End Get
        Private Set
            _ports = Value
        End Set
    End Property
End Class
