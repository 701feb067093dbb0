''' <summary>
''' Status values listed with Unknown first, so Unknown is the default value.
''' </summary>
Public Enum DirectoryStatus
    Unknown
    Updating
    Success
    TooLargePictures
    Failed
    SkippedPictures
End Enum
