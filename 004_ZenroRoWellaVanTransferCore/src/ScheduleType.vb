Public Enum ScheduleType
    Burst
    Sustained
End Enum
