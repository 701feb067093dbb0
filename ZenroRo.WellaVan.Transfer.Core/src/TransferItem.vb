Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.Serialization

<DataContract()>
<DebuggerDisplay("{Name}:{Type} ({Id})")>
Public MustInherit Class TransferItem
    Implements INotifyPropertyChanged

    Protected Sub New(ByVal type As String,
                      ByVal info As Object)
        Me.New(type, info, Guid.NewGuid)
    End Sub

    Protected Sub New(ByVal type As String,
                      ByVal info As Object,
                      ByVal id As Guid)
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        If (String.IsNullOrWhiteSpace(type)) Then
            Throw New ArgumentException("Item type cannot be empty.")
        End If

        If (info Is Nothing) Then
            Throw New ArgumentNullException("info")
        End If

        _id = id
        _type = type
        _info = info

        Dim infoNotify = TryCast(_info, INotifyPropertyChanged)

        If (infoNotify IsNot Nothing) Then
            AddHandler infoNotify.PropertyChanged, AddressOf HandleInfoPropertyChanged
        End If
    End Sub

    Private _id As Guid
    <DataMember()>
    Public Property Id As Guid
        Get
            Return _id
        End Get
        Private Set(value As Guid)
            _id = value
        End Set
    End Property

    Private _name As String
    <DataMember()>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If (Not String.Equals(value, _name, StringComparison.Ordinal)) Then
                _name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    Private _type As String
    <DataMember()>
    Public Property Type As String
        Get
            Return _type
        End Get
        Private Set(value As String)
            _type = value
        End Set
    End Property

    Private _info As Object
    <DataMember()>
    Public Property Info As Object
        Get
            Return _info
        End Get
        Private Set(value As Object)
            Dim remove = TryCast(_info, INotifyPropertyChanged)
            If (remove IsNot Nothing) Then RemoveHandler remove.PropertyChanged, AddressOf HandleInfoPropertyChanged

            _info = value

            Dim add = TryCast(_info, INotifyPropertyChanged)
            If (add IsNot Nothing) Then AddHandler add.PropertyChanged, AddressOf HandleInfoPropertyChanged
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return String.Format(CultureInfo.InvariantCulture, "{0}:{1} ({2})", _name, _type, _id)
    End Function

    Protected Sub IgnoreInfoPropertyChanged()
        Dim infoNotify = TryCast(_info, INotifyPropertyChanged)

        If (infoNotify IsNot Nothing) Then
            RemoveHandler infoNotify.PropertyChanged, AddressOf HandleInfoPropertyChanged
        End If
    End Sub

    Private Sub HandleInfoPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        RaiseEvent InfoPropertyChanged(Me, e)
    End Sub

    Public Event InfoPropertyChanged As EventHandler(Of PropertyChangedEventArgs)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
