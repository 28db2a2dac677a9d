' Codes 0 to 18 implicitly, then adds aliases that reuse existing values, plus explicit codes.
Namespace QDAPI
Public Enum FromWhichTableEnum
    Minutes
    DataMinutesMT 
    DataMinutesWF
    DataMinutesExtended
    Currency
    Workforce
    MaterialKind
    ListBox
    DataMinutesGantt
    DataMinutesWBS_Obsolete
    VirtualMT
    VirtualWF
    WBS
    DataBoQFreeCols
    TreeTable
    Gantt
    DataMinutesPL
    DataMinutesPLDetail
    WorkForcePL

    ''' <summary>
    ''' Aliases share values, so 0 is Minutes, Articles and Groups alike and cannot tell them apart.
    ''' </summary>
    Articles = FromWhichTableEnum.Minutes
    ColumnsDataMT = FromWhichTableEnum.DataMinutesMT 
    ColumnsDataWF = FromWhichTableEnum.DataMinutesWF
    xTendedFieldData = FromWhichTableEnum.DataMinutesExtended

    Groups = FromWhichTableEnum.Minutes
    ''' <summary>
    ''' GanttRes and GanttConsolidated continue after WorkForcePL, which is 18.
    ''' </summary>
    GanttRes = 19
    GanttConsolidated = 20
    Unknown = -1
End Enum
End Namespace
