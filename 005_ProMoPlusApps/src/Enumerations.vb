' Names the codes for each part of a project number and the rules for which earlier part a
' sequential number counts from.
Imports ProMoPlus.Common

Public Enum NumerationOption
    None = 0
    number = 1
    ''' <summary>
    ''' Aucun has the same value, 1, as number, so both names parse to the same empty-segment case.
    ''' </summary>
    Aucun = 1
    NomDuGroupe
    LoginDeLUtilisateur
    MM_AA
    MM_AAAA
    JJ_MM_AA
    JJ_MM_AAAA
    MMAA
    MMAAAA
    JJMMAA
    JJMMAAAA
    JJ
    MM
    AA
    AAAA
    MM_DD_YYYY
    MM_DD_YY
    YYYY_MM_DD
    YY_MM_DD
    FixedText
    stringlib = FixedText
End Enum
Public Enum NumberOption
    Number_Absolute
    Number_RelativeToPrefix
    Number_RelativeToNext1
    Number_RelativeToNext2
    Number_RelativeToSuffix
End Enum
