Public Enum ScheduleType
    Burst
    Sustained
    ''' <summary>The schedule of a task whose provider names no other: Burst.</summary>
    [Default] = Burst
End Enum
