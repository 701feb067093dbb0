Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

''' <summary>Represents a Task linking one and ony one <see cref="Schedule"/> and zero or more <see cref="Target"/>s.</summary>
<DataContract(), _
    KnownType(GetType(BurstTask)), _
    KnownType(GetType(SustainedTask))> _
Public MustInherit Class Task
    Inherits TransferItem
    ''' <summary>Creates a new Task.</summary>
    ''' <param name="type">A <see cref="String"/> used to correlate the task with hardware.</param>
    ''' <param name="info">Provides additional and optional data that describes the task.</param>
    ''' <param name="schedule">The <see cref="Schedule"/> controlling when the task runs.</param>
    Friend Sub New(ByVal type As String, ByVal info As Object, ByVal schedule As Schedule)
        ' Friend constructors keep types outside this assembly from deriving from Task. The
        ' schedule is stored without a Nothing check.
        MyBase.New(type, info)
        Me._schedule = schedule
    End Sub
    Friend Sub New(ByVal type As String, ByVal info As Object, ByVal schedule As Schedule, ByVal id As Guid)
        MyBase.New(type, info, id)
        Me._schedule = schedule
    End Sub

    ''' <summary>
    ''' DateTime.MinValue until a completion is recorded.
    ''' </summary>
    Private _lastRunCompletion As DateTime
    ''' <summary>Gets or sets when this Task last completed running.</summary>
    <DataMember()> _
    Public Property LastRunCompletion() As DateTime
        Get
            Return Me._lastRunCompletion
        End Get
        Set(ByVal value As DateTime)
            If value <> Me._lastRunCompletion Then
                Me._lastRunCompletion = value
                OnPropertyChanged("LastRunCompletion")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the constructors and deserialization set this field. SustainedTask.UpdateSchedule
    ''' changes the schedule's contents in place instead.
    ''' </summary>
    Private _schedule As Schedule
    <DataMember()> _
    Public Property Schedule() As Schedule
        Get
            Return Me._schedule
        End Get
        Private Set(ByVal value As Schedule)
            Me._schedule = value
        End Set
    End Property
    ''' <summary>Updates the schedule for this Task.</summary>
    ''' <param name="schedule">The new <see cref="Schedule"/>.</param>
    Public MustOverride Sub UpdateSchedule(ByVal schedule As Schedule)
    ''' <summary>
    ''' SustainedTask.UpdateSchedule calls this after the new periods have been applied.
    ''' </summary>
    Protected Sub OnScheduleChanged()
        RaiseEvent ScheduleChanged(Me, New EventArgs)
    End Sub
    Public Event ScheduleChanged As EventHandler
    ''' <summary>
    ''' Holds Target ids only, not Target objects. Editing the collection raises
    ''' CollectionChanged but no PropertyChanged on the task.
    ''' </summary>
    Private _targets As New ObservableCollection(Of Guid)
    ''' <summary>Gets a <see cref="IEnumerable(Of Guid)"/> of the ids of <see cref="Target"/>s associated with this <see cref="Task"/>.</summary>
    <DataMember()> _
    Public Property Targets As ObservableCollection(Of Guid)
        Get
            Return Me._targets
        End Get
        Private Set(value As ObservableCollection(Of Guid))
            Me._targets = value
        End Set
    End Property
    Private _runsWithoutTargets As Boolean
    ''' <summary>Gets or sets whether this Task runs even if no <see cref="Target"/> exists.</summary>
    <DataMember()> _
    Public Property RunsWithoutTargets As Boolean
        Get
            Return Me._runsWithoutTargets
        End Get
        Set(value As Boolean)
            If value <> Me._runsWithoutTargets Then
                Me._runsWithoutTargets = value
                OnPropertyChanged("RunsWithoutTargets")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to a Color with all channels at 0, which is fully transparent.
    ''' </summary>
    Private _uiBackgroundColor As System.Windows.Media.Color
    <DataMember()> _
    Public Property UIBackgroundColor() As System.Windows.Media.Color
        Get
            Return Me._uiBackgroundColor
        End Get
        Set(ByVal value As System.Windows.Media.Color)
            If value <> Me._uiBackgroundColor Then
                Me._uiBackgroundColor = value
                OnPropertyChanged("UIBackgroundColor")
            End If
        End Set
    End Property
End Class

''' <summary>
''' Carries only a task's name and colour.
''' </summary>
<DataContract()> _
Public NotInheritable Class TaskConfig
    ''' <summary>
    ''' Leaves Name as Nothing and the colour at its default.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal task As Task)
        If task Is Nothing Then Throw New ArgumentNullException("task")
        Me._name = task.Name
        Me._uiBackgroundColor = task.UIBackgroundColor
    End Sub
    Private _name As String
    <DataMember()> _
    Public Property Name As String
        Get
            Return Me._name
        End Get
        Set(value As String)
            Me._name = value
        End Set
    End Property
    Private _uiBackgroundColor As System.Windows.Media.Color
    <DataMember()> _
    Public Property UIBackgroundColor() As System.Windows.Media.Color
        Get
            Return Me._uiBackgroundColor
        End Get
        Set(ByVal value As System.Windows.Media.Color)
            Me._uiBackgroundColor = value
        End Set
    End Property
End Class
