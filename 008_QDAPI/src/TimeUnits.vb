' Implicit codes from Second = 0 to Unknown = 9; HalfDay is 8.
Namespace QDAPI
Public Enum TimeUnits
    Second
    HundredthOfHour
    Minute
    Hour
    Day
    Week
    Month
    Year
    HalfDay
    Unknown
End Enum
End Namespace
