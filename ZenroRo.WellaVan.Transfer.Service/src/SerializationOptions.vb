''' <summary>
''' Combinable serialization flags: Load is 1, SaveOnExit is 2 and SaveOnChange is 4, so All equals
''' 7.
''' </summary>
<Flags>
Friend Enum SerializationOptions
    None = 0
    Load = 1
    SaveOnExit = 2
    SaveOnChange = 4
    All = Load Or SaveOnExit Or SaveOnChange
End Enum
