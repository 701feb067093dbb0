''' <summary>
''' Flag values choosing which data to import: tasks (1), targets (2), or All, which combines both
''' bits into 3.
''' </summary>
<Flags>
Public Enum DataImportOptions
    Tasks = 1
    Targets = 2
    All = Tasks Or Targets
End Enum
