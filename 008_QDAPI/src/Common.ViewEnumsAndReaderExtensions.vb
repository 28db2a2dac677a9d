' Defines enumerations and small structures nested in the partial Common class, covering views,
' row kinds, BoQ column kinds, usage contexts and cell ranges. A separate module adds DbDataReader
' extension methods that read a column by ordinal or by name. GetDbString returns an empty string
' for database nulls and for a lone space.
Imports Qdv
Imports System.Data.Common
Imports LorsaTro.Common
Imports System.Text
Namespace QDAPI
Partial Public Class Common



    ''' <summary>
    ''' Members take the implicit values 0, 1, 2 and so on in declaration order, so inserting a
    ''' member shifts the value of every later one.
    ''' </summary>
    Public Enum QDVView
        BoQCondensed
        BoQExpanded
        Database
        OVH_Minutes
        Minutes
        Nomenclatures
        Overhead
        NoEstimateOpen
        PlannerG
        PlannerM
        PlannerRC
        PlannerR
        PlannerS
        BoQ1
        BoQ2
        GroupLeft
        GroupRight
        GroupShapes
        NativeWorkbook
        EmbeddedWorkbook
        BottomWorkbook
        Converter
        ArticleManager
        ReportWBS
        ReportWBSDetail
        ReportMinutes
        ReportNomen
        ReportOverhead
        ReportPivot
        ReportCallOffContract
        FirstHeader
        NextHeader
        Bottom
        WBSBottom
        OptionsHeader
        Management
    End Enum

    ''' <summary>
    ''' Holds four bounds and nothing else; no code here checks that a start comes before its end.
    ''' </summary>
    Public Structure Range
        Public StartRow As Integer
        Public StartColumn As Integer
        Public EndRow As Integer
        Public EndColumn As Integer
    End Structure

    Public Enum RowType
        Normal
        HeaderOfSet_NoWorkbook
        HeaderOfSet_FullWorkbook
        HeaderOfSet_InputFields
        HeaderOfSet_InputFieldsUS
        HeaderOfSet_InputFieldsInv
        HeaderOfSet_SerializedClass
    End Enum

    Public Enum TypeOfBoQColumn
        Condensed
        Field
        User
        ExpandedRef
    End Enum

    Public Enum Usage
        Main
        Converter
        Management
        DLL
        Pivot
        WebController
        QDVBrowser
        ''' <summary>
        ''' DirectQDV and Application alias Main, so all three share the value 0 and compare equal.
        ''' </summary>
        DirectQDV = Main
        Application = Main
    End Enum

    ''' <summary>
    ''' Pairs a column identifier and position with a wbsColumnType that says whether the column
    ''' holds text, numbers, dates or booleans.
    ''' </summary>
    Private Structure colDefForWBSData
        Dim columnID As String
        Dim columnType As wbsColumnType
        Dim columnPosition As Integer
    End Structure

    Private Enum wbsColumnType
        isText
        isNumeric
        isDate
        isBoolean
    End Enum


End Class

Module DbDataReaderExtensions
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetDbString(db As DbDataReader, ordinal As Integer) As String
        Dim temp = db.GetValue(ordinal)
        ' DBNull and Nothing both become an empty string instead of causing an error when ToString
        ' is called.
        Dim result As String = If(TypeOf temp Is System.DBNull OrElse temp Is Nothing, "", temp.ToString)
        ' A value of exactly one space is also returned as "", while two or more spaces pass
        ' through unchanged.
        If result <> " " Then
            Return result
        Else
            Return ""
        End If

    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetString(reader As DbDataReader, name As String) As String
        ' Resolves the name to an ordinal and calls the reader's own GetString, without the null
        ' handling that GetDbString applies.
        Return reader.GetString(reader.GetOrdinal(name))
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetInteger(reader As DbDataReader, name As String) As Integer
        Return reader.GetInt32(reader.GetOrdinal(name))
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetBooleanFromInteger(reader As DbDataReader, name As String) As Boolean
        ' Any nonzero value counts as True; for example, 2 gives True and 0 gives False.
        Return (reader.GetInt32(reader.GetOrdinal(name)) <> 0)
    End Function


End Module


End Namespace
