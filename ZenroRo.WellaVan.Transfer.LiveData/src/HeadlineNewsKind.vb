''' <summary>
''' Five headline categories, numbered 0 to 4 in declaration order.
''' </summary>
Public Enum HeadlineNewsKind
    US
    World
    Top
    Political
    Business
End Enum
