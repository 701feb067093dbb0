Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>Defines the base class for data needed, by a <see cref="Target"/>, to search for additional targets.</summary>
<DataContract()> _
Public MustInherit Class TargetDiscoveryParameters
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Creates a new instance of <see cref="TargetDiscoveryParameters"/>.
    ''' </summary>
    ''' <param name="type">The type of <see cref="Target"/> discovered using these parameters.</param>
    ''' <exception cref="ArgumentNullException">type is Nothing.</exception>
    ''' <exception cref="ArgumentException">type is an empty string.</exception>
    Protected Sub New(ByVal type As String)
        ' Whitespace-only types are rejected as well as empty strings. The data contract
        ' serializer does not run constructors, so deserialized instances skip these checks.
        If type Is Nothing Then
            Throw New ArgumentNullException("type")
        ElseIf String.IsNullOrWhiteSpace(type) Then
            Throw New ArgumentException("Type cannot be blank.", "type")
        Else
            Me._type = type
        End If
    End Sub
    Private _type As String
    ''' <summary>Gets the string used to look up the pertinent <see cref="Driver"/>.</summary>
    <DataMember()> _
    Public Property Type() As String
        Get
            Return Me._type
        End Get
        Private Set(ByVal value As String)
            Me._type = value
        End Set
    End Property
    ''' <summary>Raises the PropertyChanged event for a specific property name.</summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' With no handlers attached, RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
