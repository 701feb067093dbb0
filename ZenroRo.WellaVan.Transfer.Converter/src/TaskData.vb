''' <summary>
''' One converted task: its kind, its info and its schedule, under a new id.
''' </summary>
Friend NotInheritable Class TaskData
    Private ReadOnly _id As Guid = Guid.NewGuid()
    Private ReadOnly _type As String
    Private ReadOnly _info As XElement
    Private ReadOnly _schedule As XElement


    ''' <summary>
    ''' A sustained task carries its schedule inside the info; it is moved out to Schedule,
    ''' where the service reads it.
    ''' </summary>
    Public Sub New(ByVal type As String, ByVal info As XElement)
        Me.New(type, info, info.Element("Sustained"))
        If _schedule IsNot Nothing Then _schedule.Remove()
    End Sub
    Public Sub New(ByVal type As String, ByVal info As XElement, ByVal schedule As XElement)
        _type = type
        _info = info
        _schedule = schedule
    End Sub


    Public ReadOnly Property Id As Guid
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Type As String
        Get
            Return _type
        End Get
    End Property
    Public ReadOnly Property Info As XElement
        Get
            Return _info
        End Get
    End Property
    Public ReadOnly Property Schedule As XElement
        Get
            Return _schedule
        End Get
    End Property
End Class
