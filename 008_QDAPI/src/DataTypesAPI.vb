' Groups small enums of exclusive values, apart from EAllowEntryDef, which is a bit set.
Namespace QDAPI
Public Enum WhichTotal2
    [Nothing]
    Sum
    Result
End Enum
Public Enum UseWhat2
    numeric = 0
    text = 1
    excel = 2
    word = 3
    anyfile = 4
    formula = 5
    datum = 6
    list = 7
End Enum
Public Enum DBidx
    None = 0
    Header = 1
    Body = 2
End Enum

Public Enum ColorIdx
    White = 0
    Green = 1
    Yellow = 2
    Red = 3
    Blue = 4
    Orange = 5
    Purple = 6
    Pink = 7

End Enum
Public Enum GroupIdx
    None = 0
    Header = 1
    Body = 2
End Enum

''' <summary>
''' Values start at Decade = 0, so an unset EPeriod reads as Decade, not None (6).
''' </summary>
public Enum EPeriod
    Decade 
    Year 
    Quarter 
    Month
    Week 
    Day
    None 
End Enum

''' <summary>
''' Powers of two combine with Or, e.g. Minutes Or WBS = 9.
''' </summary>
<Flags()> Public Enum EAllowEntryDef
    NotAllowed = 0
    Minutes = 1
    Nomenclatures = 2
    NoPropagationInWBS = 4
    WBS = 8
    MinutesPriority = 16
End Enum
End Namespace
