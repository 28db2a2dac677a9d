' Declares the enumerations and plain data structures used by the Estimate class, together with
' serializable transfer objects and an event argument for WBS field-schema changes. The enums name
' what changed in an estimate, which users to offer by level, and which view, view type or usage
' applies, and several members are aliases sharing another member's value. The structures are
' field containers with no logic beyond two ToString overrides. Outside derived classes, a
' WbsFieldChangedEventArgs instance comes from one of its two shared factory functions, which set
' the unspecified-change flag and either store the three change lists or leave them as Nothing.
Imports LorsaTro.Common
Imports LorsaTro.Data.DTO

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Enumerations"
    ''' <summary>
    ''' Members take the implicit values 0 to 11 in declaration order, so inserting a member in the
    ''' middle shifts every later value wherever these values are stored or compared as numbers.
    ''' </summary>
    Public Enum WhatIsChanged
        UndefinedData
        UndefinedFormat
        TaskData
        TaskFormat
        RowData
        RowFormat
        MinutesFieldsSchema
        OverheadWorkbook
        Gantt
        SumGroupQty
        WBS_Structure
        WbsFieldsSchema
    End Enum

    ''' <summary>
    ''' Values run from 0 to 3, so AllLevels is the zero member and is what an uninitialized
    ''' variable of this type holds.
    ''' </summary>
    Public Enum UserInfoSelection
        AllLevels
        ''' <summary>
        ''' Only users assigned to the current level,
        ''' use this value when moving to a deeper level
        ''' </summary>
        CurrentLevelOnly
        ''' <summary>
        ''' Users assigned to the current or to higher (parent) level,
        ''' use this when appropriate to really limit the possible choices
        ''' </summary>
        CurrentAndParentLevels
        ''' <summary>
        ''' Users assigned to the current or lower lvels,
        ''' to be used (for exemple) when writting a value
        ''' in a WBS column
        ''' </summary>
        CurrentAndAllChildLevels
    End Enum
    Public Enum View
        ''' <summary>
        ''' The explicit -1 keeps General outside the zero-based run, so Minutes is 0, Nomenclatures
        ''' 1, Gantt 2 and WBS 3.
        ''' </summary>
        General = -1
        Minutes
        Nomenclatures
        Gantt
        WBS
        ''' <summary>
        ''' Comparative equals Gantt (2), so the two cannot be told apart by value and a Select Case
        ''' or ToString on the value treats them as one.
        ''' </summary>
        Comparative = Gantt
        ''' <summary>
        ''' Without the explicit 4, HubView would follow Comparative, take 3 and collide with WBS.
        ''' </summary>
        HubView = 4
    End Enum

    Public Enum ViewType
        Normal
        Gantt
        WBS
        ''' <summary>
        ''' ForTwoScreens and ForOneGantt are aliases of Normal (0) and Gantt (1), so they add no
        ''' new values.
        ''' </summary>
        ForTwoScreens = Normal
        ForOneGantt = Gantt
    End Enum

    Public Enum ViewUsage
        Normal
        ForPlannerSheet
        ForOtherSheets
        ForNomenclatures
        ForSummaryMinutes
        ForSummaryOther
        ForCalculation
        ''' <summary>
        ''' Gantt and BookKeeping reuse the values of ForPlannerSheet (1) and ForOtherSheets (2),
        ''' which keeps ForCalculation at 6.
        ''' </summary>
        Gantt = ForPlannerSheet
        BookKeeping = ForOtherSheets
    End Enum

#End Region

#Region "Private Structures"

    ''' <summary>
    ''' Being a value type, each assignment copies the whole record, so changing a copy taken from a
    ''' list element does not change the element until it is written back.
    ''' </summary>
    Public Structure VersionInfo
        Public ID As Integer
        Public VersionType As Estimate.TypeOfVersion
        Public Letter As String
        Public ProgressIndex As String
        Public CreationDate As DateTime
        Public WasFrozen As Boolean
        Public ValidationDate As DateTime
        Public ClosingComment As String
        Public OpeningComment As String
        Public UserWhoValidated As String
    End Structure

    ''' <summary>
    ''' Dim inside a Structure declares public fields, so these members are readable anywhere the
    ''' private structure itself is visible inside Estimate.
    ''' </summary>
    Private Structure infoOnOrphanRow
        Dim rowID As Long
        Dim lineNumber As Integer
        Dim setDepth As Integer
    End Structure

    Public Structure ViewInfo
        Public ViewName As String
        Public Progress As Integer
    End Structure

    Public Structure WBSInfoForAnalytics
        Public HexID As String
        Public IsAMinute As Boolean
        Public ByTotal As Boolean
        Public IsOption As Integer
        Public RowInWBSSource As Integer
    End Structure

    ''' <summary>
    ''' Carries the same three fields as infoOnOrphanRow plus two strings, and is public where that
    ''' one is private.
    ''' </summary>
    Public Structure infoFromBaseInternalName
        Public rowID As Long
        Public lineNumber As Integer
        Public setDepth As Integer
        Public internalName As String
        Public referenceToInternaName As String
    End Structure

    Public Structure WBSVarInfo
        Public VarName As String
        Public VarType As EGlobalVarType
        ''' <summary>
        ''' Declared as Object, so a number or date stored here is boxed and must be cast back by
        ''' the reader.
        ''' </summary>
        Public Value As Object
        Public HexIDItBelongs As String
        Public gUIDOFWorkbookWrittingIt As String
        ''' <summary>
        ''' Address of the cell in WBS minutes or in main Workbook
        ''' (not anymore in SpreadSheetGear sheet) destination for
        ''' the storage of the value coming from local or global
        ''' var included inside the formula or value of this cell.
        ''' </summary>
        Public addressWrittingIt As String
    End Structure

    Public Structure unitAndDescriptionFromWBS
        Public description As String
        Public unit As String
    End Structure

    Private Structure dataForRowToUpdate
        Dim taskindex As String
        Dim lineNumber As Integer
        Dim quantityPerUnit As Double
        Dim throughput As Double
    End Structure

    Private Structure articleGotFromDB
        Public fields As Dictionary(Of String, Object)
        Public errorMessage As String
    End Structure

    ''' <summary>
    ''' Pairs with updateFormulaQuery below: both identify a minutes row by line number and row ID,
    ''' one carrying a number and the other a text.
    ''' </summary>
    Private Structure updateQuantityQuery
        Public minuteLineNumber As Integer
        Public rowIDInMinutes As Long
        Public quantityToAdapt As Double
    End Structure

    Private Structure updateFormulaQuery
        Public minuteLineNumber As Integer
        Public rowIDInMinutes As Long
        Public textToAdapt As String
    End Structure

    Private Structure extendedData
        Dim NumericValues As Double
        Dim TextValue As String
        Dim AnyDocument As String
    End Structure

    Private Structure forComputingSets
        Dim rowIDInMinutes As Long
        Dim referenceToInternalArticle As String
        Dim setDepth As Integer
        Dim quantityPerUnit As Double
        Dim quantity As Double
        Dim throughput As Double
        Dim variablesForSets As String
        Dim quantityEvaluation As Double
        Dim formulaForQuantity As String
        Dim IsHeaderOfSet As Double
        Dim quantityfactor As Double
        Dim localThroughput As Double
    End Structure

    ''' <summary>
    ''' In a default instance variables is Nothing, so a dictionary must be assigned before entries
    ''' are added.
    ''' </summary>
    Public Structure fastComputationVariablesBuffer
        Public variables As Dictionary(Of String, String)
        Public valueForQEval As Double
    End Structure

#End Region

End Class

#Region "EstimateDTO classes"
    ''' <summary>
    ''' The Serializable attribute lets the runtime serialize every public field, including the
    ''' three lists.
    ''' </summary>
    <Serializable>
    Public Class EstimateDTO

#Region "Properties"
        ''' <summary>
        ''' Full path (path+name+extension) at which
        ''' the estimate file is written on current disk
        ''' </summary>
        Public FullPathOnDisk As String
        Public WBSColumnsList As List(Of Common.ColumnsWBS)
        Public WBSCommentsList As List(Of WbsCommentDTO)
        Public MinutesColumnsList As List(Of ColumnDefinerDTO)

        Public DisplayNegotiationAsPercent As Boolean
        Public DisplayEfficiencyAsPercent As Boolean

        ''' <summary>
        ''' The empty constructor leaves all three lists as Nothing and both flags False, so callers
        ''' must create the lists themselves.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region


    End Class


    Public Structure ColumnDefinerDTO
        Public HardColumnName As String 'name of the HARD column in the database
        Public ColumnId As String 'a string identifying that column amongst (for exemple) 1_1 or 2_14 
        Public Comment As String 'the comment in WBS
        Public FromWhichTable As FromWhichTableEnum 'the table wich the column comes from
        Public SetOfFields As String
        Public FieldFormat As Qdv.CommonApi.FieldFormat
        Public FieldSize As Integer
        Public AllowEntry As Integer
        Public DefaultValue As Object
        Public IsVisible As Boolean
        Public SetOfFieldNameL As String
        Public ShownFieldNameL As String
        Public ShownName As String
        Public TimeFrameIndex As Integer
        ''' <summary>
        ''' if TimeFrame a string, this is the FramePeriod1 info
        ''' </summary>
        Public TimeFramePeriod1 As String
        ''' <summary>
        ''' if TimeFrame a string, this is the FramePeriod2 info
        ''' </summary>
        Public TimeFramePeriod2 As String

        ''' <summary>
        ''' Returning ColumnId makes lists and the debugger show identifiers such as 1_1 or 2_14
        ''' instead of the structure type name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ColumnId
        End Function
    End Structure

    Public Structure WbsCommentDTO
        Public ColumnKey As Integer
        Public Comment As String

        Public Overrides Function ToString() As String
            ' For example, ColumnKey 3 with Comment "Cost" gives "3: Cost".
            Return $"{ColumnKey}: {Comment}"
        End Function

    End Structure


#End Region

    <Serializable()>
    Public Class WBSImage
        ''' <summary>
        ''' Tasks is created with the object, so new images start with an empty list instead of
        ''' Nothing.
        ''' </summary>
        Public Tasks As New List(Of WBSImg)
        Public Name As String = ""
        ''' <summary>
        ''' The nested class also needs the attribute, since serializing a WBSImage serializes each
        ''' WBSImg in its Tasks list.
        ''' </summary>
        <Serializable()>
        Public Class WBSImg
            Public TaskID As String
            Public Key As String
            Public Percent As Double
            Public FirstField As Boolean
        End Class
    End Class

    Public Class WbsFieldChangedEventArgs
        Inherits Estimate.EstimateChangedEventArgs

        ''' <summary>
        ''' When true, as set by CreateWithUnspecifiedChange, all three change lists are Nothing, so
        ''' handlers must test this flag before enumerating them.
        ''' </summary>
        Private _UnspecifiedChange As Boolean ' this flag can be used, even almost all other object properties are null
        Public ReadOnly Property UnspecifiedChange As Boolean
            Get
                Return _UnspecifiedChange
            End Get
        End Property

        Private _DeletedFields As IEnumerable(Of Integer)
        Public ReadOnly Property DeletedFields As IEnumerable(Of Integer)
            Get
                Return _DeletedFields
            End Get
        End Property

        ''' <summary>
        ''' Holds the new and the old definition of one changed field, and neither can be replaced
        ''' after construction.
        ''' </summary>
        Public Class UpdatedFieldInfo

            Private _NewFieldDefinition As WbsField
            Public ReadOnly Property NewFieldDefinition As WbsField
                Get
                    Return _NewFieldDefinition
                End Get
            End Property

            Private _OldFieldDefinition As WbsField
            Public ReadOnly Property OldFieldDefinition As WbsField
                Get
                    Return _OldFieldDefinition
                End Get
            End Property

            Public Sub New(newFieldDefinition As WbsField, oldFieldDefinition As WbsField)
                _NewFieldDefinition = newFieldDefinition
                _OldFieldDefinition = oldFieldDefinition
            End Sub

        End Class

        Private _UpdatedFields As IEnumerable(Of UpdatedFieldInfo)
        Public ReadOnly Property UpdatedFields As IEnumerable(Of UpdatedFieldInfo)
            Get
                Return _UpdatedFields
            End Get
        End Property

        Private _AddedFields As IEnumerable(Of WbsField)
        Public ReadOnly Property AddedFields As IEnumerable(Of WbsField)
            Get
                Return _AddedFields
            End Get
        End Property


        Protected Sub New()
            ' Always reports the WbsFieldsSchema change kind to the base class, with fixed values
            ' for the other two base arguments.
            MyBase.New(Estimate.WhatIsChanged.WbsFieldsSchema, "", 0)

            _UnspecifiedChange = False
            ' Empty lists here mean an instance made by this constructor alone never exposes
            ' Nothing for the change collections.
            _DeletedFields = New List(Of Integer)
            _UpdatedFields = New List(Of UpdatedFieldInfo)
            _AddedFields = New List(Of WbsField)

        End Sub

        Protected Sub New(deletedFields As IEnumerable(Of Integer), updatedFields As IEnumerable(Of UpdatedFieldInfo), addedFields As IEnumerable(Of WbsField))
            ' Chaining to the parameterless constructor runs the base initialization first; the
            ' lines after it then replace the empty lists with the arguments exactly as passed,
            ' Nothing included.
            Me.New()

            _DeletedFields = deletedFields
            _UpdatedFields = updatedFields
            _AddedFields = addedFields

        End Sub

        Public Shared Function CreateWithSpecifiedChanges(deletedFields As IEnumerable(Of Integer), updatedFields As IEnumerable(Of UpdatedFieldInfo), addedFields As IEnumerable(Of WbsField)) As WbsFieldChangedEventArgs
            ' The caller's sequences are stored by reference, not copied, and the object
            ' initializer can set the private flag because it runs inside the class.
            Return New WbsFieldChangedEventArgs(deletedFields:=deletedFields, updatedFields:=updatedFields, addedFields:=addedFields) _
            With {._UnspecifiedChange = False}

        End Function

        Public Shared Function CreateWithUnspecifiedChange() As WbsFieldChangedEventArgs
            ' Passing Nothing for all three replaces the empty lists created by the parameterless
            ' constructor, so only the flag carries information here.
            Return New WbsFieldChangedEventArgs(deletedFields:=Nothing, updatedFields:=Nothing, addedFields:=Nothing) _
            With {._UnspecifiedChange = True}

        End Function

    End Class

End Namespace
