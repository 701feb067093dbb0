' Shows the live result of a serial link test for one target, tracking the hub, bank and display
' links separately. Each reading passed to OnNextSpecific updates packet-count properties and
' feeds a per-link rolling accumulator. The accumulator's CalculateStatus verdict becomes that
' link's status, and the properties raise PropertyChanged so bound XAML can refresh. Link statuses
' cascade: a Broken hub makes the bank read Broken, and a Broken bank makes the display read
' Broken, so setters also notify dependents when Broken is entered or left. Errors and completion
' of the test are reported in message boxes.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows

Friend Class SerialTestStatusDisplay
    Inherits ZenroRo.WellaVan.Transfer.Client.Plugins.TestStatusControl(Of SerialTestStatusEventArgs)
    Implements INotifyPropertyChanged

#Region "Private Fields"

    '''<summary>
    ''' Target info for this active tab.
    '''</summary>
    Private ReadOnly _target As SerialTargetInfo

    '''<summary>
    '''       Last reading for the status test.  This is used to detect changes.
    '''</summary>
    Private _lastStatus As SerialTestStatusEventArgs

    '''<summary>
    '''       Size of the window used to calculate pass/fail status.
    '''</summary>
    Private Const StatusWindowSize As Integer = 25

    '''<summary>
    '''       Collects data used for determining hub network status.
    '''</summary>
    Private ReadOnly _hubAccumulator As RollingAccumulator(Of PacketCounts, LinkStatus) =
            New RollingAccumulator(Of PacketCounts, LinkStatus)(StatusWindowSize, AddressOf CalculateStatus)

    '''<summary>
    '''       Collects data used for determining bank network status.
    '''</summary>
    Private ReadOnly _bankAccumulator As RollingAccumulator(Of PacketCounts, LinkStatus) =
            New RollingAccumulator(Of PacketCounts, LinkStatus)(StatusWindowSize, AddressOf CalculateStatus)

    '''<summary>
    '''       Collects data used for determining display network status.
    '''</summary>
    Private ReadOnly _displayAccumulator As RollingAccumulator(Of PacketCounts, LinkStatus) =
            New RollingAccumulator(Of PacketCounts, LinkStatus)(StatusWindowSize, AddressOf CalculateStatus)

    ''' <summary>
    ''' Stored verdict for the hub link. The bank and display getters may report Broken over their
    ''' own stored values, but these fields always keep the raw verdicts.
    ''' </summary>
    Private _hubStatus As LinkStatus

    Private _hubCounts As PacketCounts

    Private _bankStatus As LinkStatus

    Private _bankCounts As PacketCounts

    Private _displayStatus As LinkStatus

    Private _displayCounts As PacketCounts

    Private _executable As String

    Private _collection As String

#End Region

#Region "Public Constructors"

    ''' <summary>
    ''' Rejects a null target before the XAML is built, since NeedsHub and NeedsBank read it without
    ''' a check.
    ''' </summary>
    Public Sub New(targetInfo As SerialTargetInfo)
        If targetInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(targetInfo))
        End If

        InitializeComponent()

        _target = targetInfo
    End Sub

#End Region

#Region "Public Properties"

    Public ReadOnly Property NeedsHub As Boolean
        Get
            Return _target.Network.IsHub
        End Get
    End Property

    Public ReadOnly Property NeedsBank As Boolean
        Get
            Return _target.Bank <> 0
        End Get
    End Property

    Public Property HubStatus As LinkStatus
        Get
            Return _hubStatus
        End Get
        Set(value As LinkStatus)
            If value = _hubStatus Then Return
            ' Only a move into or out of Broken changes what the bank and display getters return,
            ' so only then are they re-announced. For example, Good to Bad leaves them alone,
            ' while Bad to Broken refreshes both.
            Dim needUpdateBank As Boolean = (_hubStatus = LinkStatus.Broken OrElse value = LinkStatus.Broken)
            _hubStatus = value
            OnPropertyChanged(NameOf(HubStatus))
            If Not needUpdateBank Then Return
            ' A dependent whose own stored status is already Broken reads Broken either way, so
            ' its notification is skipped.
            If _bankStatus <> LinkStatus.Broken Then OnPropertyChanged(NameOf(BankStatus))
            If _displayStatus <> LinkStatus.Broken Then OnPropertyChanged(NameOf(DisplayStatus))
        End Set
    End Property

    Public Property HubCounts As PacketCounts
        Get
            Return _hubCounts
        End Get
        Set(value As PacketCounts)
            ' Counts are announced on every set with no equality check; OnNextSpecific only sets
            ' them when a counter changed.
            _hubCounts = value
            OnPropertyChanged(NameOf(HubCounts))
        End Set
    End Property

    Public Property BankStatus As LinkStatus
        Get
            ' The hub mask applies whether or not the target needs a hub.
            If _hubStatus = LinkStatus.Broken Then
                Return LinkStatus.Broken
            Else
                Return _bankStatus
            End If
        End Get
        Set(value As LinkStatus)
            If value = _bankStatus Then Return
            ' Same cascade rule as HubStatus, one level down: entering or leaving Broken changes
            ' what DisplayStatus returns.
            Dim needUpdateDisplay As Boolean = (_bankStatus = LinkStatus.Broken OrElse value = LinkStatus.Broken)
            _bankStatus = value
            OnPropertyChanged(NameOf(BankStatus))
            If needUpdateDisplay AndAlso _displayStatus <> LinkStatus.Broken Then OnPropertyChanged(NameOf(DisplayStatus))
        End Set
    End Property

    Public Property BankCounts As PacketCounts
        Get
            Return _bankCounts
        End Get
        Set(value As PacketCounts)
            _bankCounts = value
            OnPropertyChanged(NameOf(BankCounts))
        End Set
    End Property

    Public Property DisplayStatus As LinkStatus
        Get
            ' A Broken hub or bank masks the display's own reading.
            If BankStatus = LinkStatus.Broken Then
                Return LinkStatus.Broken
            Else
                Return _displayStatus
            End If
        End Get
        Set(value As LinkStatus)
            If value = _displayStatus Then Return
            _displayStatus = value
            OnPropertyChanged(NameOf(DisplayStatus))
        End Set
    End Property

    Public Property DisplayCounts As PacketCounts
        Get
            Return _displayCounts
        End Get
        Set(value As PacketCounts)
            _displayCounts = value
            OnPropertyChanged(NameOf(DisplayCounts))
        End Set
    End Property

    Public Property Executable As String
        Get
            Return _executable
        End Get
        Set(value As String)
            ' The comparison ignores case, so a change in letter case alone keeps the old text and
            ' raises nothing; Nothing equals only Nothing.
            If String.Equals(value, _executable, StringComparison.OrdinalIgnoreCase) Then Return
            _executable = value
            OnPropertyChanged(NameOf(Executable))
        End Set
    End Property

    Public Property Collection As String
        Get
            Return _collection
        End Get
        Set(value As String)
            If String.Equals(value, _collection, StringComparison.OrdinalIgnoreCase) Then Return
            _collection = value
            OnPropertyChanged(NameOf(Collection))
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Applies one reading. The first reading is always applied to all three links; later ones only
    ''' to links whose counters moved.
    ''' </summary>
    Public Overrides Sub OnNextSpecific(value As SerialTestStatusEventArgs)
        If _lastStatus Is Nothing Then
            HubCounts = value.Hub
            HubStatus = _hubAccumulator.Add(value.Hub)
            BankCounts = value.Bank
            BankStatus = _bankAccumulator.Add(value.Bank)
            DisplayCounts = value.Display
            DisplayStatus = _displayAccumulator.Add(value.Display)
        Else
            ' Skipping unchanged readings keeps repeated identical samples out of the 25-slot
            ' window, so the window spans the last 25 distinct readings of that link, not the last
            ' 25 notifications.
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
        Executable = value.Executable
        Collection = value.Collection
        ' Kept for comparison with the next reading; it is Nothing only until the first call.
        _lastStatus = value
    End Sub

    Public Overrides Sub OnError([error] As Exception)
        ' Shows a modal error box with the exception message; no property is reset.
        MessageBox.Show(String.Format(CultureInfo.CurrentCulture, "Test ended by error: {0}", [error].Message),
                        "Serial Display Test", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Public Overrides Sub OnCompleted()
        MessageBox.Show("Test completed", "Serial Display Test", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

#End Region

#Region "Private Methods"

    '''<summary>
    '''       Determines if the packet counts have changed.
    '''</summary>
    Private Shared Function IsCountDifferent(left As PacketCounts, right As PacketCounts) As Boolean
        ' True when any of the four counters differs, Sent included.
        Return left.Bad <> right.Bad OrElse left.Good <> right.Good OrElse left.Missed <> right.Missed OrElse
               left.Sent <> right.Sent
    End Function

    '''<summary>
    '''       Calculates the link status for the given open and close packet counts.
    '''</summary>
    Private Shared Function CalculateStatus(open As PacketCounts, close As PacketCounts) As LinkStatus
        ' Subtracts the baseline counters from the newest ones, so the verdict covers only what
        ' happened inside the window.
        Dim delta As New PacketCounts()
        delta.Bad = close.Bad - open.Bad
        delta.Good = close.Good - open.Good
        delta.Missed = close.Missed - open.Missed
        delta.Sent = close.Sent - open.Sent

        ' Broken needs more than two misses that also outnumber bad packets: deltas Missed 5, Bad
        ' 1 give Broken. Missed 2, Bad 3, Good 4 is not Broken, but 5 exceeds 4, so it is Bad.
        ' Missed 1, Bad 1, Good 10 is Good. Sent never affects the verdict.
        If delta.Missed > 2 AndAlso delta.Missed > delta.Bad Then Return LinkStatus.Broken
        If delta.Missed + delta.Bad > delta.Good Then Return LinkStatus.Bad
        Return LinkStatus.Good
    End Function

#End Region

#Region "INotifyPropertyChanged"

    '''<summary>
    '''       Event raised when a property has changed.
    '''</summary>
    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    '''<summary>
    '''       Raises the <see cref="PropertyChanged" /> event for the specified property name.
    '''</summary>
    Protected Overloads Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "RollingAccumulator"

    ''' <summary>
    ''' Fixed-size queue of readings that reports, for each added item, the change computed between
    ''' the window's baseline and that item.
    ''' </summary>
    Private NotInheritable Class RollingAccumulator(Of T, TChange)
        Private ReadOnly _windowSize As Integer
        Private ReadOnly _queue As Queue(Of T)
        Private ReadOnly _changeCalculator As Func(Of T, T, TChange)


        Public Sub New(windowSize As Integer, changeCalculator As Func(Of T, T, TChange))
            If windowSize <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(windowSize), "Window size must be positive.")
            _windowSize = windowSize
            _queue = New Queue(Of T)(windowSize)
            _changeCalculator = changeCalculator
        End Sub

        ''' <summary>
        ''' When the queue is full (25 here), the oldest item is removed and used as the baseline,
        ''' so the window stays full and compares against the reading 25 additions back. While the
        ''' queue is filling, the first item ever added stays the baseline. On the very first call
        ''' the baseline is the type's default value.
        ''' </summary>
        Public Function Add(item As T) As TChange
            Dim baseline As T
            If _queue.Count >= _windowSize Then
                baseline = _queue.Dequeue()
            ElseIf _queue.Count > 0 Then
                baseline = _queue.Peek()
            Else
                baseline = Nothing
            End If
            _queue.Enqueue(item)
            Return _changeCalculator(baseline, item)
        End Function
    End Class

#End Region

End Class
