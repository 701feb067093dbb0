' Shows the live result of an Ethernet test for one target as three link statuses (hub, bank and
' display), plus packet counts and text fields, all raising PropertyChanged for bindings. Each
' sample from OnNextSpecific feeds a per-link rolling accumulator that compares the newest counts
' with the oldest kept. CalculateStatus turns that difference into Good, Bad or Broken. The status
' getters cascade: a Broken hub reports the bank and display as Broken, and a Broken bank does the
' same for the display. The setters raise the extra notifications this masking needs, and errors
' and completion are reported in message boxes.
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports System.Globalization

Friend Partial Class SshNetTestStatusDisplay
    Inherits TestStatusControl(Of SshNetTestStatusEventArgs)
    Implements INotifyPropertyChanged

#Region "Fields"

    Private ReadOnly _target As SshNetTargetInfo

    Private _lastStatus As SshNetTestStatusEventArgs

    ''' <summary>
    ''' Each accumulator keeps at most this many samples, so a status reflects the change across the
    ''' last 25 recorded samples.
    ''' </summary>
    Private Const StatusWindowSize As Integer = 25

    ''' <summary>
    ''' Each link has its own window, and all three use CalculateStatus as their change function.
    ''' </summary>
    Private ReadOnly _hubAccumulator As New RollingAccumulator(Of PacketCounts, LinkStatus)(StatusWindowSize, AddressOf CalculateStatus)
    Private ReadOnly _bankAccumulator As New RollingAccumulator(Of PacketCounts, LinkStatus)(StatusWindowSize, AddressOf CalculateStatus)
    Private ReadOnly _displayAccumulator As New RollingAccumulator(Of PacketCounts, LinkStatus)(StatusWindowSize, AddressOf CalculateStatus)

    Private _hubStatus As LinkStatus
    Private _hubCounts As PacketCounts
    Private _bankStatus As LinkStatus
    Private _bankCounts As PacketCounts
    Private _displayStatus As LinkStatus
    Private _displayCounts As PacketCounts
    Private _executable As String
    Private _collection As String
    Private _extraInfo As String
    Private _statusInfo As String

#End Region

#Region "Exported Constructors"

    Public Sub New(targetInfo As SshNetTargetInfo)
        If targetInfo Is Nothing Then
            Throw New ArgumentNullException("targetInfo")
        End If

        InitializeComponent()

        _target = targetInfo
    End Sub

#End Region

#Region "Exported Properties"

    ''' <summary>
    ''' Both Needs properties always return False.
    ''' </summary>
    Public ReadOnly Property NeedsHub As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property NeedsBank As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property HubStatus As LinkStatus
        Get
            Return _hubStatus
        End Get
        Set(ByVal value As LinkStatus)
            If value = _hubStatus Then
                Return
            End If

            ' Entering or leaving Broken changes what BankStatus and DisplayStatus report, so they
            ' are notified too. A link whose own field is already Broken is skipped, since it
            ' reports Broken either way.
            Dim shortCircuitOccurred As Boolean = (_hubStatus = LinkStatus.Broken OrElse value = LinkStatus.Broken)

            _hubStatus = value
            OnPropertyChanged("HubStatus")

            If shortCircuitOccurred Then
                If _bankStatus <> LinkStatus.Broken Then
                    OnPropertyChanged("BankStatus")
                End If

                If _displayStatus <> LinkStatus.Broken Then
                    OnPropertyChanged("DisplayStatus")
                End If
            End If
        End Set
    End Property

    Public Property HubCounts As PacketCounts
        Get
            Return _hubCounts
        End Get
        Set(ByVal value As PacketCounts)
            _hubCounts = value
            OnPropertyChanged("HubCounts")
        End Set
    End Property

    Public Property BankStatus As LinkStatus
        Get
            ' A Broken hub masks the bank's own status.
            If _hubStatus = LinkStatus.Broken Then
                Return LinkStatus.Broken
            Else
                Return _bankStatus
            End If
        End Get
        Set(ByVal value As LinkStatus)
            If value = _bankStatus Then
                Return
            End If

            ' The display getter reads the bank status, so entering or leaving Broken
            ' notifies it again.
            Dim shortCircuitOccurred As Boolean = (_bankStatus = LinkStatus.Broken OrElse value = LinkStatus.Broken)

            _bankStatus = value
            OnPropertyChanged("BankStatus")

            If shortCircuitOccurred AndAlso _displayStatus <> LinkStatus.Broken Then
                OnPropertyChanged("DisplayStatus")
            End If
        End Set
    End Property

    Public Property BankCounts As PacketCounts
        Get
            Return _bankCounts
        End Get
        Set(ByVal value As PacketCounts)
            _bankCounts = value
            OnPropertyChanged("BankCounts")
        End Set
    End Property

    Public Property DisplayStatus As LinkStatus
        Get
            ' A Broken hub or bank masks the display's own status.
            If BankStatus = LinkStatus.Broken Then
                Return LinkStatus.Broken
            Else
                Return _displayStatus
            End If
        End Get
        Set(ByVal value As LinkStatus)
            If value = _displayStatus Then
                Return
            End If

            _displayStatus = value
            OnPropertyChanged("DisplayStatus")
        End Set
    End Property

    Public Property DisplayCounts() As PacketCounts
        Get
            Return _displayCounts
        End Get
        Set(ByVal value As PacketCounts)
            _displayCounts = value
            OnPropertyChanged("DisplayCounts")
        End Set
    End Property

    Public Property Executable As String
        Get
            Return _executable
        End Get
        Set(value As String)
            ' The comparison ignores case, so a value that differs only in case is neither stored
            ' nor notified; the other text setters behave the same way.
            If String.Equals(value, _executable, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            _executable = value
            OnPropertyChanged("Executable")
        End Set
    End Property

    Public Property Collection As String
        Get
            Return _collection
        End Get
        Set(value As String)
            If String.Equals(value, _collection, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            _collection = value
            OnPropertyChanged("Collection")
        End Set
    End Property

    Public Property ExtraInfo As String
        Get
            Return _extraInfo
        End Get
        Set(value As String)
            If String.Equals(value, _extraInfo, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            _extraInfo = value
            OnPropertyChanged("ExtraInfo")
        End Set
    End Property

    Public Property StatusInfo As String
        Get
            Return _statusInfo
        End Get
        Set(value As String)
            If String.Equals(value, _statusInfo, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            _statusInfo = value
            OnPropertyChanged("StatusInfo")
        End Set
    End Property

#End Region

#Region "Overridden Methods"

    Public Overrides Sub OnNextSpecific(value As SshNetTestStatusEventArgs)
        ' The first sample sets every link unconditionally. Later samples update a link only when
        ' one of its four counts changed since the previous sample, so the accumulators hold only
        ' changed samples and a link whose counts stall keeps its last status.
        If _lastStatus Is Nothing Then
            HubCounts = value.Hub
            HubStatus = _hubAccumulator.Add(value.Hub)

            BankCounts = value.Bank
            BankStatus = _bankAccumulator.Add(value.Bank)

            DisplayCounts = value.Display
            DisplayStatus = _displayAccumulator.Add(value.Display)
        Else
            If IsCountDifferent(value.Hub, _lastStatus.Hub) Then
                HubCounts = value.Hub
                HubStatus = _hubAccumulator.Add(value.Hub)
            End If

            If IsCountDifferent(value.Bank, _lastStatus.Bank) Then
                BankCounts = value.Bank
                BankStatus = _bankAccumulator.Add(value.Bank)
            End If

            If IsCountDifferent(value.Display, _lastStatus.Display) Then
                DisplayCounts = value.Display
                DisplayStatus = _displayAccumulator.Add(value.Display)
            End If
        End If

        ' Text fields are copied on every sample, and their setters drop changes of case only.
        Executable = value.Executable
        Collection = value.Collection
        ExtraInfo = value.ExtraInfo
        StatusInfo = value.Message
        ' Kept so the next sample can be compared against this one.
        _lastStatus = value
        Return
    End Sub

    ''' <summary>
    ''' An error ends the test with a modal error box showing only the exception message.
    ''' </summary>
    Public Overrides Sub OnError(ByVal [error] As Exception)
        Dim message As String = "Test ended by error: {0}"
        MessageBox.Show(String.Format(CultureInfo.CurrentCulture, message, [error].Message), "Ethernet Display Test", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Public Overrides Sub OnCompleted()
        MessageBox.Show("Test completed", "Ethernet Display Test", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

#End Region

#Region "Helper Methods"

    Private Shared Function IsCountDifferent(left As PacketCounts, right As PacketCounts) As Boolean
        ' Counts differ when any one of Bad, Good, Missed or Sent differs.
        Return (left.Bad <> right.Bad OrElse left.Good <> right.Good OrElse left.Missed <> right.Missed OrElse left.Sent <> right.Sent)
    End Function

    Private Shared Function CalculateStatus(open As PacketCounts, close As PacketCounts) As LinkStatus
        ' The change is the field-by-field difference between the oldest kept sample and the
        ' newest one.
        Dim change As New PacketCounts() With {
        .Bad = close.Bad - open.Bad,
        .Good = close.Good - open.Good,
        .Missed = close.Missed - open.Missed,
        .Sent = close.Sent - open.Sent
        }

        ' Examples: Missed 4, Bad 1, Good 20 is Broken (4 > 2 and 4 > 1). Missed 2, Bad 3, Good 4
        ' is Bad (2 is not above 2, and 5 > 4). Missed 1, Bad 1, Good 10 is Good.
        If change.Missed > 2 AndAlso change.Missed > change.Bad Then
            Return LinkStatus.Broken
        ElseIf change.Missed + change.Bad > change.Good Then
            Return LinkStatus.Bad
        Else
            Return LinkStatus.Good
        End If
    End Function

#Region "INotifyPropertyChanged implementation"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Keeps a bounded queue of samples and reports the change between the oldest kept sample and
    ''' each new one.
    ''' </summary>
    Private NotInheritable Class RollingAccumulator(Of T, TChange)
        Private ReadOnly _windowSize As Integer

        Private ReadOnly _queue As Queue(Of T)

        Private ReadOnly _changeCalculator As Func(Of T, T, TChange)

        Public Sub New(windowSize As Integer, changeCalculator As Func(Of T, T, TChange))
            If windowSize <= 0 Then
                Throw New ArgumentOutOfRangeException("windowSize", "Window size must be positive.")
            End If

            _windowSize = windowSize

            _queue = New Queue(Of T)(windowSize)

            _changeCalculator = changeCalculator
        End Sub

        Public Function Add(item As T) As TChange
            Dim dequeued As T

            ' Once the queue is full, the oldest sample is removed and used as the base; before
            ' that, the oldest is only peeked. With size 25, the third Add compares sample 1 with
            ' sample 3, and the 26th Add removes sample 1 and compares it with sample 26.
            If _queue.Count >= _windowSize Then
                dequeued = _queue.Dequeue()
            ElseIf _queue.Count > 0 Then
                dequeued = _queue.Peek()
            End If

            _queue.Enqueue(item)

            ' On the first Add the queue is empty, so the base passed to the calculator is the
            ' default value of T.
            Return _changeCalculator(dequeued, item)
        End Function
    End Class

End Class
