Imports System.Runtime.Serialization

''' <summary>
''' Only the DataMember properties are serialized, and deserialization assigns them through their
''' setters. The PropertyChanged event is not part of the contract.
''' </summary>
<DataContract()> _
Public NotInheritable Class ScheduledMessageControl
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Constructors"
#Region "Clone"
    ''' <summary>
    ''' Creates a copy of this Message with the same settings
    ''' </summary>
    Public Function Clone() As ScheduledMessageControl
        ' Assigns the backing fields directly, so the copy raises no PropertyChanged and carries
        ' none of the original's subscribers. Rect is a value type and strings are immutable, so a
        ' shallow copy shares nothing mutable.
        Return New ScheduledMessageControl() With {._name = _name, ._bounds = _bounds, ._duration = _duration, ._directory = _directory, ._preserveExistingMessages = _preserveExistingMessages}
    End Function
#End Region
#End Region

#Region "Properties"
    Private _name As String
    ''' <summary>
    ''' Gets or Sets the text to show in the Scheduled Message list on the Communication Tool.
    ''' </summary>
    ''' <value>Text to use for the message in the control.</value>
    ''' <returns>Text used to show the message in the control.</returns>
    <DataMember()> _
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' Compared ordinally, so a rename that changes only letter case still counts as a
            ' change and notifies.
            If Not String.Equals(value, _name, StringComparison.Ordinal) Then
                _name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    Private _bounds As System.Windows.Rect
    ''' <summary>
    ''' Gets or Sets the screen area to display while showing the message on the PI Control.
    ''' </summary>
    ''' <value>Area of the Control to use for the message.</value>
    ''' <returns>Area of the Message used to display on the screen.</returns>
    ''' <remarks>Coordinates are based on the screen resolution</remarks>
    <DataMember()> _
    Public Property Bounds() As System.Windows.Rect
        Get
            Return _bounds
        End Get
        Set(ByVal value As System.Windows.Rect)
            ' Rect equality compares X, Y, Width and Height. No range or size check is applied.
            If value <> _bounds Then
                _bounds = value
                OnPropertyChanged("Bounds")
            End If
        End Set
    End Property

    Private _duration As Integer
    ''' <summary>
    ''' Gets or Sets the length of time (seconds) during which the Message is displayed.
    ''' </summary>
    ''' <value>Number of seconds to display the Message</value>
    ''' <returns>Number of seconds that the Message should be displayed.</returns>
    <DataMember()> _
    Public Property Duration() As Integer
        Get
            Return _duration
        End Get
        Set(ByVal value As Integer)
            ' Any integer is accepted, including zero and negatives.
            If value <> _duration Then
                _duration = value
                OnPropertyChanged("Duration")
            End If
        End Set
    End Property

    Private _directory As String
    ''' <summary>
    ''' Gets or Sets the path to the source images for the Scheduled Message.
    ''' </summary>
    ''' <value>Directory containing the groups of images for the Scheduled Message</value>
    ''' <returns>Directory where the Scheduled Message images are stored; null otherwise.</returns>
    <DataMember()> _
    Public Property Directory() As String
        Get
            Return _directory
        End Get
        Set(ByVal value As String)
            ' Compared ignoring case, so changing "C:\Pics" to "c:\pics" keeps the old stored text
            ' and raises no notification.
            If Not String.Equals(value, _directory, StringComparison.OrdinalIgnoreCase) Then
                _directory = value
                OnPropertyChanged("Directory")
            End If
        End Set
    End Property

    Private _preserveExistingMessages As Boolean
    ''' <summary>
    ''' Gets or Sets a value indicating whether existing messages are kept instead of starting with empty storage.
    ''' </summary>
    <DataMember()> _
    Public Property PreserveExistingMessages() As Boolean
        Get
            Return _preserveExistingMessages
        End Get
        Set(ByVal value As Boolean)
            If value <> _preserveExistingMessages Then
                _preserveExistingMessages = value
                OnPropertyChanged("PreserveExistingMessages")
            End If
        End Set
    End Property

#End Region

    Private Sub OnPropertyChanged(propertyName As String)
        ' Raised after the field is assigned, so handlers read the new value. With no subscribers
        ' this does nothing.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
