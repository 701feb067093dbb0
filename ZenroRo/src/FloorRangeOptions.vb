''' <summary> Flags to dictate behavior while parsing a list of floors</summary>
<Flags()>
Public Enum FloorRangeOptions
    ''' <summary> Specifies use of the default settings.</summary>
    None = 0
    ''' <summary> Allows you to specify a range that goes from a higher number to a lower number. Ex: 5-2</summary>
    AllowReverseRanges = 1
    ''' <summary> Allows you to specify an alpha prefix string. Ex: ABC10-15</summary>
    AllowAlphaPrefix = 2
    ''' <summary> Requires that when you specify a range the prefix is the same on both ends. Ex: ABC10-15 is OK, ABC10-ABC15 is OK, ABC10-XYZ15 is not OK. This option is only valid when used in conjunction with AllowAlphaPrefix. Ex: ABC1 is not OK.</summary>
    RequireMatchingPrefix = 4
    ''' <summary> Specifies that empty entries should not exist in the parsed list. Ex: (5-2).Remove(3) would be (5,4).</summary>
    RemoveEmptyEntries = 8
    ''' <summary> Specifies that Invalid ranges should not exist in the parsed list. Those that do not exist in the list will be removed. Ex: A10-A5 (if reverse ranges are not allowed), ABC1-XYZ2 (if a mismatched prefix is not allowed).</summary>
    RemoveInvalidRanges = 16
    ''' <summary> Specifies to throw InvalidDataException if an invalid range is encountered. Ex: A1-A2 will throw InvalidDataException when reverse ranges are not allowed.</summary>
    ThrowOnInvalidRange = 32
End Enum
