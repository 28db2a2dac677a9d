' Holds a fixed array of Rules records for numbering, with Type_NB choosing numeric, text or roman
' numbering in each record.
Namespace QDAPI
Public Class NumberingRules
    ''' <summary>
    ''' Bound 6 gives seven elements, indexes 0 to 6.
    ''' </summary>
    Public NumberingArray(6) As Rules
    Enum Type_NB
        NB_Numeric = 1
        NB_Text = 2
        NB_Roman = 3
    End Enum
    Structure Rules
        Dim Alphanumeric As Boolean
        Dim LowerCasing As Boolean
        Dim Separator As String
        Dim NB_Level As Integer
        Dim NB_start As String
        Dim NB_Variable As String
        Dim NB_Ucase As Boolean
        Dim NB_Type As Type_NB
        Dim NB_Pas As Integer
        Dim NB_End As String
    End Structure
End Class
End Namespace
