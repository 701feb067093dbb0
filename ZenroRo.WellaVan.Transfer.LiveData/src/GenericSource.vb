Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' A source read from one input through one transform, both given by the user as a task file or
''' an address.
''' </summary>
<DataContract()>
Public NotInheritable Class GenericSource
    Implements ISourceAddress

    Public Const SourceName = "Generic"

    Private _updateFrequency As TimeSpan = TimeSpan.FromMinutes(5)
    Private _customerId As String
    Private _input As MaybeFileAddress
    Private _transform As MaybeFileAddress

    <DataMember()>
    Public Property UpdateFrequency As TimeSpan Implements ISourceAddress.UpdateFrequency
        Get
            Return _updateFrequency
        End Get
        Set(value As TimeSpan)
            If value <> _updateFrequency Then
                _updateFrequency = value
                OnPropertyChanged("UpdateFrequency")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property CustomerId As String Implements ISourceAddress.CustomerId
        Get
            Return _customerId
        End Get
        Set(value As String)
            If String.Equals(value, _customerId, StringComparison.Ordinal) = False Then
                _customerId = value
                OnPropertyChanged("CustomerId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also reported as a change of Inputs.
    ''' </summary>
    <DataMember()>
    Public Property Input As MaybeFileAddress
        Get
            Return _input
        End Get
        Set(value As MaybeFileAddress)
            If value IsNot _input Then
                _input = value
                OnPropertyChanged("Input")
                OnPropertyChanged("Inputs")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also reported as a change of Transforms.
    ''' </summary>
    <DataMember()>
    Public Property Transform As MaybeFileAddress
        Get
            Return _transform
        End Get
        Set(value As MaybeFileAddress)
            If value IsNot _transform Then
                _transform = value
                OnPropertyChanged("Transform")
                OnPropertyChanged("Transforms")
            End If
        End Set
    End Property

    ''' <summary>
    ''' One address, or none while Input is unset.
    ''' </summary>
    Public ReadOnly Property Inputs As IEnumerable(Of String) Implements ISourceAddress.Inputs
        Get
            Return If(_input Is Nothing, New String() {}, {_input.Address})
        End Get
    End Property

    Public ReadOnly Property Transforms As IEnumerable(Of String) Implements ISourceAddress.Transforms
        Get
            Return If(_transform Is Nothing, New String() {}, {_transform.Address})
        End Get
    End Property

    Public ReadOnly Property Name As String Implements ISourceAddress.Name
        Get
            Return SourceName
        End Get
    End Property

    Private ReadOnly Property AdditionalVariables As IEnumerable(Of Tuple(Of String, Object)) Implements ISourceAddress.AdditionalVariables
        Get
            Return Enumerable.Empty(Of Tuple(Of String, Object))()
        End Get
    End Property

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
