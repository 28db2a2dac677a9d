' Declares the nested types of the partial Estimate class: enums, structures, delegates and small
' classes with little or no behaviour of their own. TaskInfo holds one task's values, and TaskMask
' holds a matching Boolean flag for each of them, with ReturnAll and ReturnNone setting every flag
' at once. ImportMinutesImage holds a list of imported minute rows and can split it into groups
' keyed by the text of one field. Several enums give extra names to a value another member already
' has, so those names compare equal and can't be told apart at run time.
#Region "Imports"

Imports System.Data.SQLite
Imports LorsaTro.Common
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Shapes
Imports QdvSystem
Imports System.Security.Permissions
Imports Stimulsoft.Report
Imports QDAPI
Imports Dispatcher
Imports Stimulsoft.Report.Components
Imports QDNetwork
Imports LorsaTro.Data


#End Region 'Imports

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


#Region "Global Variables"

    ''' <summary>
    ''' The four values 0 to 3 are separate members, so a value of KindsAndNames never equals
    ''' NamesAndKinds even though both names cover kinds and names.
    ''' </summary>
    Public Enum EKinds
        KindsOnly = 0
        NamesOnly = 1
        KindsAndNames = 2
        NamesAndKinds = 3
    End Enum

    ''' <summary>
    ''' These are plain values, not bit flags: KindsAndCurrencies is 0, so testing with And masks
    ''' can't detect it, and value 2 has to be compared directly rather than as 0 combined with 1.
    ''' </summary>
    Public Enum CheckKinds
        KindsAndCurrencies = 0
        References = 1
        KindsCurrenciesAndReferences = 2
    End Enum

#End Region 'Global Variables

#Region "Nested classes"

    ''' <summary>
    ''' A field holder with no behaviour. Numbers start at 0, flags at False and most strings at the
    ''' empty string. The five cost-of-change pairs and the five alternate quantities are separate
    ''' numbered fields, not arrays.
    ''' </summary>
    Public Class TaskInfo
        ''' <summary>
        ''' UseTaskMask starts False and TaskMaskObject starts as Nothing, so code must check that
        ''' the mask object is set before reading its flags.
        ''' </summary>
        Public UseTaskMask As Boolean = False
        Public TaskMaskObject As TaskMask = Nothing
        Public RowID As Long = 0
        Public HexIndex As String = ""
        Public PosOnScreen As String = ""
        Public Label As String = ""
        Public Unit As String = ""
        Public Quantity As Double = 0
        Public PricePerUnit As Double = 0
        Public TotalPrice As Double = 0
        Public Coeff As Double = 0
        Public ByTotal As Boolean = False
        Public ForcedMode As Integer = 0
        Public ForcedPrice As Double = 0
        Public ForcedCoeff As Double = 0
        Public DataIsWrong As Boolean = False
        Public CostDataFromMinute As Double = 0
        Public IsAMinute As Boolean = False
        Public SellingPricePerUnit As Double = 0
        Public SellingTotalPrice As Double = 0
        Public ForcedSellingPricePerUnit As Double = 0
        Public ForcedSellingTotalPrice As Double = 0
        Public InternalQuantity As Double = 0
        Public InternalQuantityWithOptions As Double = 0
        ''' <summary>
        ''' DataMemo and Description have no initializer, so they start as Nothing, not as an empty
        ''' array or string like the fields around them, and readers must allow for null.
        ''' </summary>
        Public DataMemo As Byte()
        Public Description As String
        Public SellingDataIsWrong As Boolean = False
        Public SheetInExcel As Integer = 0
        Public LineInExcel As Integer = 0
        Public ColumnInExcel As Integer = 0
        ''' <summary>
        ''' IsAnOption is an Integer, not a Boolean, so it can hold values other than 0 and 1.
        ''' </summary>
        Public IsAnOption As Integer = 0
        Public SellingDataFromMinute As Double = 0
        Public SPPerUnitAfterCoeffs As Double = 0
        Public SPTotalAfterCoeffs As Double = 0
        Public TheTaskOwner As String = ""
        Public Guid As String = ""
        Public LinkedToParent As String = ""
        Public TypeOfLink As Integer = 0
        Public LinkID As Integer = 0
        ''' <summary>
        ''' The texts and values 00 to 04 are each covered by a single TaskMask flag (CoCTexts,
        ''' CoCValues), so the mask selects them as a group of five and not one by one.
        ''' </summary>
        Public CoCText00 As String = ""
        Public CoCValue00 As Double = 0
        Public CoCText01 As String = ""
        Public CoCValue01 As Double = 0
        Public CoCText02 As String = ""
        Public CoCValue02 As Double = 0
        Public CoCText03 As String = ""
        Public CoCValue03 As Double = 0
        Public CoCText04 As String = ""
        Public CoCValue04 As Double = 0
        ''' <summary>
        ''' All five alternate quantities share the single TaskMask flag AlternateQuantities.
        ''' </summary>
        Public AlternateQty00 As Double = 0
        Public AlternateQty01 As Double = 0
        Public AlternateQty02 As Double = 0
        Public AlternateQty03 As Double = 0
        Public AlternateQty04 As Double = 0
    End Class

    ''' <summary>
    ''' Has one Boolean for each TaskInfo field from RowID to LinkID; the numbered TaskInfo fields
    ''' are folded into the three group flags at the end. UseTaskMask and TaskMaskObject have no
    ''' flag. Every flag starts False, so a new mask selects nothing until flags are set one by one
    ''' or through ReturnAll.
    ''' </summary>
    Public Class TaskMask
        Public RowID As Boolean = False
        Public HexIndex As Boolean = False
        Public PosOnScreen As Boolean = False
        Public Label As Boolean = False
        Public Unit As Boolean = False
        Public Quantity As Boolean = False
        Public PricePerUnit As Boolean = False
        Public TotalPrice As Boolean = False
        Public Coeff As Boolean = False
        Public ByTotal As Boolean = False
        Public ForcedMode As Boolean = False
        Public ForcedPrice As Boolean = False
        Public ForcedCoeff As Boolean = False
        Public DataIsWrong As Boolean = False
        Public CostDataFromMinute As Boolean = False
        Public IsAMinute As Boolean = False
        Public SellingPricePerUnit As Boolean = False
        Public SellingTotalPrice As Boolean = False
        Public ForcedSellingPricePerUnit As Boolean = False
        Public ForcedSellingTotalPrice As Boolean = False
        Public InternalQuantity As Boolean = False
        Public InternalQuantityWithOptions As Boolean = False
        Public DataMemo As Boolean = False
        Public Description As Boolean = False
        Public SellingDataIsWrong As Boolean = False
        Public SheetInExcel As Boolean = False
        Public LineInExcel As Boolean = False
        Public ColumnInExcel As Boolean = False
        Public IsAnOption As Boolean = False
        Public SellingDataFromMinute As Boolean = False
        Public SPPerUnitAfterCoeffs As Boolean = False
        Public SPTotalAfterCoeffs As Boolean = False
        Public TheTaskOwner As Boolean = False
        Public Guid As Boolean = False
        Public LinkedToParent As Boolean = False
        Public TypeOfLink As Boolean = False
        Public LinkID As Boolean = False
        Public CoCTexts As Boolean = False
        Public CoCValues As Boolean = False
        Public AlternateQuantities As Boolean = False

        ''' <summary>
        ''' Sets every flag True. ReturnNone below sets the same list back to False, so a flag added
        ''' to the class must be added to both subs, or it keeps its old value when the mask is
        ''' reset.
        ''' </summary>
        Public Sub ReturnAll()
            RowID = True
            HexIndex = True
            PosOnScreen = True
            Label = True
            Unit = True
            Quantity = True
            PricePerUnit = True
            TotalPrice = True
            Coeff = True
            ByTotal = True
            ForcedMode = True
            ForcedPrice = True
            ForcedCoeff = True
            DataIsWrong = True
            CostDataFromMinute = True
            IsAMinute = True
            SellingPricePerUnit = True
            SellingTotalPrice = True
            ForcedSellingPricePerUnit = True
            ForcedSellingTotalPrice = True
            InternalQuantity = True
            InternalQuantityWithOptions = True
            DataMemo = True
            Description = True
            SellingDataIsWrong = True
            SheetInExcel = True
            LineInExcel = True
            ColumnInExcel = True
            IsAnOption = True
            SellingDataFromMinute = True
            SPPerUnitAfterCoeffs = True
            SPTotalAfterCoeffs = True
            TheTaskOwner = True
            Guid = True
            LinkedToParent = True
            TypeOfLink = True
            LinkID = True
            CoCTexts = True
            CoCValues = True
            AlternateQuantities = True
        End Sub

        ''' <summary>
        ''' Leaves the mask in the same all-False state as a new instance, so one mask object can be
        ''' reused instead of making a new one.
        ''' </summary>
        Public Sub ReturnNone()
            RowID = False
            HexIndex = False
            PosOnScreen = False
            Label = False
            Unit = False
            Quantity = False
            PricePerUnit = False
            TotalPrice = False
            Coeff = False
            ByTotal = False
            ForcedMode = False
            ForcedPrice = False
            ForcedCoeff = False
            DataIsWrong = False
            CostDataFromMinute = False
            IsAMinute = False
            SellingPricePerUnit = False
            SellingTotalPrice = False
            ForcedSellingPricePerUnit = False
            ForcedSellingTotalPrice = False
            InternalQuantity = False
            InternalQuantityWithOptions = False
            DataMemo = False
            Description = False
            SellingDataIsWrong = False
            SheetInExcel = False
            LineInExcel = False
            ColumnInExcel = False
            IsAnOption = False
            SellingDataFromMinute = False
            SPPerUnitAfterCoeffs = False
            SPTotalAfterCoeffs = False
            TheTaskOwner = False
            Guid = False
            LinkedToParent = False
            TypeOfLink = False
            LinkID = False
            CoCTexts = False
            CoCValues = False
            AlternateQuantities = False
        End Sub
    End Class

    ''' <summary>
    ''' Marked Serializable along with its nested row class; serializing it also serializes each
    ''' Fields dictionary, so every object stored there must itself be of a serializable type.
    ''' Minutes starts as an empty list, so splitting a new image gives an empty dictionary.
    ''' </summary>
    <Serializable>
    Public Class ImportMinutesImage
        Public Minutes As New List(Of ImportMinutesImg)

        ''' <summary>
        ''' Groups the minutes by the text of one field. Each minute's Fields must not be Nothing,
        ''' because ContainsKey is called on it directly, and the value found under the key must not
        ''' be Nothing, because ToString is called on it. Minutes that lack the field are left out
        ''' of every group, not put in a group of their own. Example: Family values "A", "B", "A"
        ''' give key "A" with the first and third minutes in that order, and key "B" with the
        ''' second.
        ''' </summary>
        Public Function SplitAccordingToField(field As String) As Dictionary(Of String, ImportMinutesImage)
            Dim grouped As New Dictionary(Of String, List(Of ImportMinutesImg))
            Dim result As Dictionary(Of String, ImportMinutesImage)
            Dim key As String

            ' Keys are compared as text with the default case-sensitive string comparison, so an
            ' Integer 1 and a String "1" land in the same group, while "a" and "A" form two
            ' groups.
            For Each minute As ImportMinutesImg In Minutes
                If minute.Fields.ContainsKey(field) Then
                    key = minute.Fields(field).ToString()
                    If Not grouped.ContainsKey(key) Then
                        grouped.Add(key, New List(Of ImportMinutesImg))
                    End If
                    grouped(key).Add(minute)
                End If
            Next

            ' A second pass wraps each list in a new image once grouping is done. The groups hold
            ' the same ImportMinutesImg objects as this image, not copies, so a change made to a
            ' minute through a group also shows here.
            result = New Dictionary(Of String, ImportMinutesImage)
            For Each groupKey As String In grouped.Keys
                Dim image As New ImportMinutesImage
                ' This replaces the empty list the field initializer created with the grouped
                ' list.
                image.Minutes = grouped(groupKey)
                result.Add(groupKey, image)
            Next
            Return result
        End Function

        ''' <summary>
        ''' One imported row. SheetName and RowIdx record the row's source position. Fields has no
        ''' initializer and stays Nothing until assigned, which SplitAccordingToField needs to be
        ''' done.
        ''' </summary>
        <Serializable>
        Public Class ImportMinutesImg
            Public Fields As Dictionary(Of String, Object)
            Public DescriptionFieldBold As Boolean
            Public DescriptionFieldItalic As Boolean
            Public DescriptionFieldUnderline As Boolean
            Public DescriptionFieldStrikethrough As Boolean
            Public SheetName As String
            Public RowIdx As Integer
        End Class
    End Class

    ''' <summary>
    ''' Depth tracker for one article. The constructor sets the starting, current and maximum depths
    ''' to the same value, so MaxDepth begins equal to StartingDepth.
    ''' </summary>
    Private Class BusyArticle
        Public StartingDepth As Integer
        Public CurrentDepth As Integer
        Public MaxDepth As Integer
        Public StartLineNr As Integer

        ''' <summary>
        ''' The parameter StartLineNr has the same name as the field, and VB resolves the bare name
        ''' to the parameter, so Me. is needed; without it the field would stay 0.
        ''' </summary>
        Public Sub New(StartLineNr As Integer, startDepth As Integer)
            Me.StartLineNr = StartLineNr
            StartingDepth = startDepth
            CurrentDepth = startDepth
            MaxDepth = startDepth
        End Sub
    End Class

    ''' <summary>
    ''' Successors, Predecessors and SpecialSuccessors start as empty lists and can be added to at
    ''' once. SpecialPredecessor has no initializer and starts as Nothing.
    ''' </summary>
    Private Class DependencyInfo
        Public CostSource As Boolean = False
        Public SellingSource As Boolean = False
        Public ReportsSource As Boolean = False
        Public calc As calculation = calculation.NoCalc
        Public Successors As New List(Of String)
        Public Predecessors As New List(Of String)
        Public ForNomen As Boolean = False
        Public ForNomenCoeff As Boolean = False
        Public SpecialPredecessor As String
        Public SpecialSuccessors As New List(Of String)
        Public ResultOfHostOrientedCalc As Boolean = False
        Public ResultOfWBSOrientedCalc As Boolean = False

        ''' <summary>
        ''' Uses Or, not OrElse, so both fields are read. Since they are plain fields this has no
        ''' side effects, and the result is True when either one is set.
        ''' </summary>
        Public ReadOnly Property ResultOfHostOrWBSOrientedCalc As Boolean
            Get
                Return ResultOfHostOrientedCalc Or ResultOfWBSOrientedCalc
            End Get
        End Property

        ''' <summary>
        ''' A new DependencyInfo starts with calc set to NoCalc (0).
        ''' </summary>
        Public Enum calculation As Integer
            NoCalc = 0
            Costs = 1
            Selling = 2
            OverheadResultCost = 3
            OverheadResultSelling = 4
            ReportsOnly = 5
        End Enum
    End Class

    ''' <summary>
    ''' Result holder whose flags all start False. RecordArticleAllowed has no explicit initializer
    ''' but gets the same False default.
    ''' </summary>
    Public Class RecordArticleReturn
        Public DbaseNotExisting As Boolean = False
        Public DbaseFullPath As String = ""
        Public ExcelBlob As Boolean = False
        Public WordBlob As Boolean = False
        Public AlreadyExists As Boolean = False
        Public ExcelInArticle As Boolean = False
        Public WordInArticle As Boolean = False
        Public Description As String = ""
        Public Reference As String = ""
        Public Family As String = ""
        Public Manufacturer As String = ""
        Public UserField As String = ""
        Public ReferenceRecognitionFlag As Boolean = False
        Public WrongReferences As Boolean = False
        Public RecordArticleAllowed As Boolean
    End Class

    ''' <summary>
    ''' The only constructor takes all three values, so the -1 and empty-string initializers are
    ''' always overwritten and never seen on an instance.
    ''' </summary>
    Private Class WriteCommandInfo
        Public RowID As Long = -1
        Public ColumnID As String = ""
        Public SetOfField As String = ""

        ''' <summary>
        ''' Each parameter has the same name as its field, so Me. is what makes the assignment reach
        ''' the field rather than the parameter.
        ''' </summary>
        Public Sub New(RowID As Long, ColumnID As String, SetOfField As String)
            Me.RowID = RowID
            Me.ColumnID = ColumnID
            Me.SetOfField = SetOfField
        End Sub
    End Class

    ''' <summary>
    ''' The only way to set the three values is through the constructor, and the properties are
    ''' read-only, so the arguments can't change after the event is raised.
    ''' </summary>
    Public Class EstimateChangedEventArgs
        Inherits EventArgs

        Private _ChangedPart As WhatIsChanged
        Private _TaskHexID As String = ""
        Private _MinuteLineNr As Integer = 0

        Public ReadOnly Property ChangedPart As WhatIsChanged
            Get
                Return _ChangedPart
            End Get
        End Property

        Public ReadOnly Property TaskHexID As String
            Get
                Return _TaskHexID
            End Get
        End Property

        Public ReadOnly Property MinuteLineNr As Integer
            Get
                Return _MinuteLineNr
            End Get
        End Property

        ''' <summary>
        ''' VB names are case-insensitive, so inside this constructor changedPart hides the
        ''' ChangedPart property; the values go to the underscore fields, which the read-only
        ''' properties return.
        ''' </summary>
        Public Sub New(changedPart As WhatIsChanged, taskHexID As String, minuteLineNr As Integer)
            _ChangedPart = changedPart
            _TaskHexID = taskHexID
            _MinuteLineNr = minuteLineNr
        End Sub
    End Class

    ''' <summary>
    ''' StartDate's initializer calls Now each time an instance is made, so a new instance holds its
    ''' creation time. The other defaults give a yearly main period split into quarters, over 2
    ''' periods.
    ''' </summary>
    Public Class SetOfFieldInfo
        Public StartDate As DateTime = Now
        Public DataType As Common.EDataType = Common.EDataType.Time
        Public Curves As Boolean = False
        Public UseWhat As Common.EShowInHeader = Common.EShowInHeader.FullName
        Public MainPeriod As EPeriod = EPeriod.Year
        Public SubPeriod As EPeriod = EPeriod.Quarter
        Public Periods As Integer = 2
        Public NameOfTimeFrameFields As String = ""
        Public IsPartOfCost As Boolean = True
        Public StartDateFollowsPlanner As Boolean = False
        Public TimeFrameFollowsPlanner As Boolean = False
        Public DefaultCurve As String = ""

        ''' <summary>
        ''' Copies every field into a new instance. All members are value types or strings, so the
        ''' copy shares nothing mutable with the original. A field added to the class must be added
        ''' here too, or the clone gets that field's default; for StartDate that would be the time
        ''' of cloning.
        ''' </summary>
        Public Function Clone() As SetOfFieldInfo
            Return New SetOfFieldInfo With {.StartDate = StartDate, .DataType = DataType, .Curves = Curves, .UseWhat = UseWhat, .MainPeriod = MainPeriod, .SubPeriod = SubPeriod, .Periods = Periods, .NameOfTimeFrameFields = NameOfTimeFrameFields, .IsPartOfCost = IsPartOfCost, .StartDateFollowsPlanner = StartDateFollowsPlanner, .TimeFrameFollowsPlanner = TimeFrameFollowsPlanner, .DefaultCurve = DefaultCurve}
        End Function
    End Class

#End Region 'Nested classes

#Region "Structures, enums and delegates"

    ''' <summary>
    ''' byTotal and forcedMode are Integers here, whereas TaskInfo.ByTotal is a Boolean, so copying
    ''' between the two needs a conversion.
    ''' </summary>
    Private Structure AllocateSYSOverheadAmount
        Public sellingPrice As Double
        Public allocatePercent As Double
        Public byTotal As Integer
        Public forcedMode As Integer
        Public sellingPricePerUnit As Double
        Public forcedSellingPricePerUnit As Double
        Public internalQuantity As Double
        Public quantity As Double
    End Structure

    ''' <summary>
    ''' A structure, so reading one out of a collection and setting Changed or Visible changes only
    ''' the copy, and the changed copy must be written back.
    ''' </summary>
    Public Structure ButtonMacros
        Public Visible As Boolean
        Public ButtonName As String
        Public ButtonTooltip As String
        Public FullPathToPNGImage As String
        Public ButtonSize As SizeForMacroButton
        Public Changed As Boolean
    End Structure

    ''' <summary>
    ''' Private modes numbered 0 to 7 with no aliases.
    ''' </summary>
    Private Enum CalcMode As Integer
        Costs = 0
        SellingPrices = 1
        All = 2
        CollapsedGroups = 3
        CollapsedSets = 4
        Row0 = 5
        Reports = 6
        AllReports = 7
    End Enum

    Public Enum ChildOptions As Integer
        BranchOnly = 0
        BranchAndSubBranches = 1
        BranchAndSubBranchesAndMinutes = 2
    End Enum

    ''' <summary>
    ''' CoefficientCols is a reference inside a structure: copying the structure copies the
    ''' reference, so both copies share one dictionary, and it is Nothing in a default instance.
    ''' </summary>
    Private Structure ColInfoStruct
        Public SetOfField As String
        Public ColPublicCost As Integer
        Public ColCostAfterRebate As Integer
        Public ColTotalCost As Integer
        Public ColGrossTime As Integer
        Public ColTotalTime As Integer
        Public CoefficientCols As Dictionary(Of Integer, String)
    End Structure

    ''' <summary>
    ''' DontChange is -1, kept apart from NoColor 0, so an uninitialized value of this enum means
    ''' NoColor, not DontChange.
    ''' </summary>
    Public Enum ColorMarking As Integer
        DontChange = -1
        NoColor = 0
        Yellow = 1
        Green = 2
        Blue = 3
        Pink = 4
        Orange = 5
        Purple = 6
        Red = 7
    End Enum

    ''' <summary>
    ''' The values skip 3 and 6, so a loop from Id to TotalSellingUSD passes through values that
    ''' have no name.
    ''' </summary>
    Public Enum ColsCurrency As Integer
        Id = 0
        Name = 1
        CurrencyVSMaster = 2
        TotalAmountCurrency = 4
        TotalAmountUSD = 5
        TotalSellingCurrency = 7
        TotalSellingUSD = 8
    End Enum

    ''' <summary>
    ''' The values skip 7 and 8 between NetCost and SellingCoefficientMT.
    ''' </summary>
    Public Enum ColsMaterial As Integer
        Id = 0
        Name = 1
        PublicCost = 2
        Rebate = 3
        CostAfterRebate = 4
        Negotiation = 5
        NetCost = 6
        SellingCoefficientMT = 9
    End Enum

    ''' <summary>
    ''' The values run from 0 to 14 with no gap, then skip 15 before SellingCoefficientWF.
    ''' </summary>
    Public Enum ColsWorkforce As Integer
        Id = 0
        Name = 1
        TimeUnit = 2
        TimePerBasicUnit = 3
        WorkforceRate = 4
        CurrencyWF = 5
        TimeRate = 6
        GrossTimeUnit = 7
        GrossTimeHour = 8
        Efficiency = 9
        NetTimeUnit = 10
        NetTimeHour = 11
        RepartitionOfTime = 12
        NetCostUSD = 13
        RepartitionOfcosts = 14
        SellingCoefficientWF = 16
    End Enum

    ''' <summary>
    ''' TextAlign is another name for Left (1). When two names share a value, .NET does not say
    ''' which one Enum.ToString returns, so text made from a value may read Left or TextAlign.
    ''' </summary>
    Public Enum ColumnHalign As Byte
        General = 0
        Left = 1
        Center = 2
        Right = 3
        Fill = 4
        Justify = 5
        CenterAcrossSelection = 6
        Distributed = 7
        TextAlign = Left
    End Enum

    Public Enum ColumnValign As Byte
        Top = 0
        Center = 1
        Bottom = 2
        Justify = 3
        Distributed = 4
    End Enum

    Public Enum ContinueResult As Integer
        ContinueOnce = 0
        ContinueAlways = 1
        No = 2
        RemoveReference = 3
        RemoveReferenceAlways = 4
    End Enum

    ''' <summary>
    ''' Called with the data row, an error number, the database name and the row position; the
    ''' ContinueResult it returns tells the caller whether to go on, stop or remove a reference,
    ''' once or for every later row.
    ''' </summary>
    Public Delegate Function ContinueUpdate(drow As DataRow, ErrorNumber As Integer, dbaseFullname As String, CurrentRow As Integer, LastRow As Boolean, IdentifyOn As Integer) As ContinueResult

    Private Structure DbaseInfo
        Public MinLineNr As Integer
        Public MaxLineNr As Integer
        Public MaxDepth As Integer
    End Structure

    ''' <summary>
    ''' Minutes is -1, not 1, and value 1 has no name. NoGantt has five further aliases and Minutes
    ''' has one (MinutesAndResult), so comparing with None or Disabled is the same as comparing with
    ''' NoGantt.
    ''' </summary>
    Public Enum EGantt As Integer
        NoGantt = 0
        Minutes = -1
        WBS = 2
        MinutesNoHost = 3
        WBSAndMinutes = 4
        None = NoGantt
        Disabled = NoGantt
        NotInUse = NoGantt
        NotPermitted = NoGantt
        GanttDsable = NoGantt
        MinutesAndResult = Minutes
    End Enum

    ''' <summary>
    ''' Four real values, 0 to 3; every other name is an alias. Access_WriteOnly (2) has no alias.
    ''' ReadOnly is a VB keyword, so that member has to be written in brackets.
    ''' </summary>
    Public Enum EGlobalVarAccess As Integer
        Access_ReadWrite = 0
        Access_ReadOnly = 1
        Access_WriteOnly = 2
        Access_NoChange = 3
        ReadWrite = Access_ReadWrite
        PlainAccess = Access_ReadWrite
        FullAccess = Access_ReadWrite
        AllUsers = Access_ReadWrite
        eaReadWriteEvenOnDevis = Access_ReadWrite
        [ReadOnly] = Access_ReadOnly
        Read = Access_ReadOnly
        unprotected_read = Access_ReadOnly
        GlbVar_MustBeWriten = Access_ReadOnly
        Admin = Access_NoChange
        EAcReadAndWriteProtected = Access_NoChange
    End Enum

    ''' <summary>
    ''' Only three real values exist: 0 string, 1 numeric, 2 date. All the other names share one of
    ''' them, so for example Int and FloatVariable are the same value and a Select Case can't tell
    ''' them apart.
    ''' </summary>
    Public Enum EGlobalVarType As Integer
        TypeString = 0
        TypeNumeric = 1
        TypeDate = 2
        StringVariable = TypeString
        EString = TypeString
        VarString = TypeString
        str = TypeString
        SimpleValue = TypeString
        TextOrNumber = TypeNumeric
        FloatVariable = TypeNumeric
        etNumber = TypeNumeric
        Int = TypeNumeric
        GVT_Value = TypeNumeric
        FormulaWithOneValueOrAll = TypeNumeric
        Frozenstate = TypeNumeric
        CompensationFactorMinutes = TypeNumeric
        GVT_Date = TypeDate
    End Enum

    Public Enum ESynchroMode As Integer
        Master = 0
        Slave = 1
        SlaveThenMaster = 2
        Prompt = 3
    End Enum

    ''' <summary>
    ''' OldValue and NewValue are typed Object, so value-type contents are boxed and must be cast
    ''' back when read.
    ''' </summary>
    Public Structure EmbeddedChanges
        Public WBS_item As String
        Public LineNumber As Integer
        Public ColumnID As String
        Public OldValue As Object
        Public NewValue As Object
    End Structure

    Private Enum FieldsPartOf As Integer
        Material = 0
        Workforce = 1
        Extended = 2
        TimeFrameM = 3
        TimeFrameW = 4
    End Enum

    Public Enum ForceWhat As Integer
        WBSPrices = 0
        WBSIncidence = 1
        MinutesPrices = 2
        MinutePricesWithGroups = 3
        MinutePricesUndefined = 4
    End Enum

    Public Enum FormulaFrom As Integer
        Minute = 0
        WBS = 1
        WBSExtended = 2
        Overhead = 3
    End Enum

    ''' <summary>
    ''' In a default instance FromWhere is Minute (0) and the strings are Nothing.
    ''' </summary>
    Public Structure FormulaInfo
        Public FromWhere As FormulaFrom
        Public NameInOverhead As String
        Public Guid As String
        Public ColumnRef As Integer
        Public Reference As String
        Public RefValue As String
        Public FieldToSum As String
        Public UseTreeQuantities As Boolean
        Public UseOptions As Boolean
        Public SHowGrouped As Boolean
        Public BoQGuid As String
    End Structure

    Public Structure GanttAssignationInfo
        Public GUIDofGanttTask As String
        Public PercentAssigned As Double
    End Structure

    ''' <summary>
    ''' In a default instance StartDate and EndDate are DateTime.MinValue, not a real date.
    ''' </summary>
    Public Structure GanttInfo
        Public KeyInGantt As String
        Public TextInGantt As String
        Public StartDate As DateTime
        Public EndDate As DateTime
        Public Duration As Double
        Public RowIndex As Integer
        Public IsGroup As Boolean
        Public ParentKey As String
        Public OutlineLevel As Integer
    End Structure

    Public Enum GetRowInfoMode As Integer
        All = 0
        Fields = 1
        SumFields = 2
    End Enum

    ''' <summary>
    ''' In a default instance VarType is TypeString and Access is Access_ReadWrite, since both enums
    ''' give their first member the value 0; Value is an untyped Object.
    ''' </summary>
    Public Structure GlobalVarInfo
        Public VarName As String
        Public VarType As EGlobalVarType
        Public Value As Object
        Public Access As EGlobalVarAccess
    End Structure

    ''' <summary>
    ''' None is an alias of NoIdiq (0), which is also the default value.
    ''' </summary>
    Public Enum IdiqModeKind As Integer
        NoIdiq = 0
        WholeEstimate = 1
        PerTask = 2
        PerFamily = 3
        None = NoIdiq
    End Enum

    Public Structure ImageOfDataBOQFreeCols
        Public rowinWBS As Long
        Public textValue As String
        Public numericValue As Double
        Public useWhat As Integer
    End Structure

    Public Structure InfoForLocalVars
        Public rowID As Long
        Public varName As String
        Public type As Integer
        Public varText As String
        Public varValue As Double
        Public idInWBS As Long
        Public theHexIndexOfVariable As String
    End Structure

    Private Structure InfoForLocalVarsFromWorkbook
        Public rowID As Long
        Public hexIndexOfWorkbookTask As String
        Public gUIDOfWrittingWorkbook As String
        Public hexIndexOfVariableTask As String
        Public varName As String
        Public writtenFrom As String
        Public type As Integer
        Public varText As String
        Public varValue As Double
    End Structure

    Public Structure InfoForWBSIndexes
        Public gUID As String
        Public hexID As String
        Public rowID As Long
        Public ordinalPosition As Integer
    End Structure

    Public Enum InsertRowMode As Integer
        KeepWithNextRow = 0
        KeepWithRow = 1
        Standalone = 2
    End Enum

    ''' <summary>
    ''' One member has the same name as the enum, and FullText is another name for it (0).
    ''' </summary>
    Public Enum KindAndNames As Integer
        KindAndNames = 0
        NameOnly = 1
        MnemonicOnly = 2
        AlwaysKindAndNamesForFreeLists = 3
        FullText = KindAndNames
    End Enum

    Public Enum KindOfColumns As Byte
        ReturnDataColumn = 0
        SetFactorsColumn = 1
        SetOfFieldsColumns = 2
        SlaveListColumn = 3
        FreeColumn = 4
    End Enum

    ''' <summary>
    ''' Entries in a SortedList are kept in ascending order of their Integer keys, whatever order
    ''' they were added in.
    ''' </summary>
    Private Structure LoadCurrencyStruc
        Public query As String
        Public fields As SortedList(Of Integer, String)
    End Structure

    ''' <summary>
    ''' Numbering starts at 1, so the default value 0 has no name and should be treated as unset.
    ''' </summary>
    Public Enum NomenFilterIDs As Integer
        ArticlesWithCostAndQuantity = 1
        ArticlesFromDatabasesWithQuantity = 2
        AllRowsWithValuesAndQuantities = 3
        AllRowsWithQuantity = 4
        ArticlesWithCost = 5
        ArticlesFromDatabases = 6
        AllRowsWithValues = 7
        AllRows = 8
    End Enum

    ''' <summary>
    ''' Each _OVH mode is its base mode plus 3: TotalsOnly 1 gives 4, UngroupedRows 2 gives 5,
    ''' GroupedRows 3 gives 6.
    ''' </summary>
    Public Enum NomenModeIds As Integer
        TotalsOnly = 1
        UngroupedRows = 2
        GroupedRows = 3
        TotalsOnly_OVH = 4
        UngroupedRows_OVH = 5
        GroupedRows_OVH = 6
    End Enum

    ''' <summary>
    ''' NoError is 0, so a default value of this enum reads as no error.
    ''' </summary>
    Public Enum OverheadErrorNumber As Integer
        NoError = 0
        DoubleEntry = 1
        Currency3Digits = 2
        InvalidTimeUnit = 3
        InvalidQtyPerTimeUnit = 4
        DefaultCurrency = 5
        NotAlphaNumeric = 6
        NotCapitals = 7
        StartsOrEndsWithBlank = 8
        StartsWithNumber = 9
        InvalidSlaveListValues = 10
        CompensateQuantityNot1 = 11
        CompensateBoQQuantityNot1 = 12
        CompensateMultipleRows = 13
        CompensateOutsideRange = 14
        CompensateRoundings = 15
        CompensateOnOption = 16
        CompensateOnForced = 17
        CompensateOnLinkedTask = 18
        ToLong = 19
        CurrencyToLong = 20
        DefaultValueInvalid = 21
    End Enum

    Public Delegate Sub OverheadSavedEventHandler()

    Public Structure ParentListInfo
        Public ParentColumnID As String
        Public AllowedChildValues As Dictionary(Of String, String)
    End Structure

    Public Enum PlannerSharing As Integer
        NoSharing = 0
        Complete = 1
        ChildTasks = 2
        ChildTasksAndMyTasks = 3
        ChildTasksAndRelatedTasks = 4
    End Enum

    ''' <summary>
    ''' Private, four positions numbered 0 to 3.
    ''' </summary>
    Private Enum PositionOfHexIndex As Integer
        sameAsMeSameIndex = 0
        belowMeInMyBranch = 1
        aboveMeInHigherBranch = 2
        soweWhereElse = 3
    End Enum

    Public Delegate Sub ProgressEventHandler(ProgressId As ProgressEvents, Text As String)

    ''' <summary>
    ''' Numbers run from 0 to 16 with no gaps.
    ''' </summary>
    Public Enum ProgressEvents As Integer
        ArticleInsertRows = 0
        ArticleImport = 1
        ArticleGetInfo = 2
        ArticleOpenDbase = 3
        ArticleWriteInEstimate = 4
        ComputeRows = 5
        ComputeBoQ = 6
        ComputeCompensateTargetRow = 7
        ComputeCustomerBoQ = 8
        OverheadLoadSheet = 9
        OverheadReadCoeff = 10
        CalculateRowsReadFromDbase = 11
        CalculateRows = 12
        CalculateMinutesTotals = 13
        CalculateEmbeddedWorkbooks = 14
        LoadData = 15
        StopShowing = 16
    End Enum

    Public Delegate Function PromptSynchroMode() As ESynchroMode

    Public Delegate Sub QuantityChangedInSetEventHandler(taskindex As String, linenumber As Integer)

    ''' <summary>
    ''' ProportionalRoundings is an array reference, Nothing in a default instance; copying the
    ''' structure shares the array instead of copying it.
    ''' </summary>
    Public Structure RoundingsStruc
        Public RoundingDecimalsInDetail As Integer
        Public RoundingDecimalsInBoQ As Integer
        Public ShownDecimalsInDetail As Integer
        Public ShownDecimalsInBoQ As Integer
        Public NoRoundInMinutes As Boolean
        Public ProportionalRounding As Boolean
        Public ProportionalRoundings As Integer()
        Public ProportionalRoundingsNew As Boolean
    End Structure

    ''' <summary>
    ''' All three parameters are typed Object, so handlers must convert them before use.
    ''' </summary>
    Public Delegate Sub RowsDeletedInMinutesEventHandler(taskindex As Object, linenumber As Object, NrOfRows As Object)

    ''' <summary>
    ''' The members are declared out of numeric order but cover 1 to 5; there is no 0, so a default
    ''' value has no name.
    ''' </summary>
    Public Enum SelectWorkbook As Integer
        OverheadWorkbook = 1
        OriginalBOQWorkbookWithFormulas = 5
        OriginalBOQWorkbook = 4
        BOQWorkbook = 3
        WBSWorkbook = 2
    End Enum

    ''' <summary>
    ''' The values are 0, 50 and 100, not 0, 1 and 2, so they can't be used as a plain index.
    ''' </summary>
    Public Enum SizeForMacroButton As Integer
        Small = 0
        SmallWithText = 50
        Large = 100
    End Enum

    ''' <summary>
    ''' Hard and ReturnField both equal FreeColumnWhichReturnsCostFactor (2); VariableHard,
    ''' TimeframeBL and FreeColumnWhichReturnsSellingPrice all equal 3. A Select Case that names two
    ''' of these in separate branches only ever reaches the first.
    ''' </summary>
    Public Enum SortOfColumn As Integer
        NativeColumn = 0
        FreeColumn = 1
        FreeColumnWhichReturnsCostFactor = 2
        FreeColumnWhichReturnsSellingFactor = 3
        BelongsToOfAFreeSetOfField = 4
        SlaveList = 5
        UserColumn = 6
        ' The columns a list sheet returns (cost or selling factor): the list table is made of them
        ' (CreateListTables), the check of the sheet (Hard, VariableHard) and its read (ReturnField,
        ' TimeframeBL) fill them.
        Hard = FreeColumnWhichReturnsCostFactor
        VariableHard = FreeColumnWhichReturnsSellingFactor
        ReturnField = FreeColumnWhichReturnsCostFactor
        FreeColumnWhichReturnsSellingPrice = FreeColumnWhichReturnsSellingFactor
        TimeframeBL = FreeColumnWhichReturnsSellingFactor
    End Enum

    ''' <summary>
    ''' Values of the current row are held as strings, quantities included. The four lists are
    ''' Nothing in a default instance and must be created before items are added.
    ''' </summary>
    Public Structure SpecialinfoOnSetForTooltip
        Public currentRowDescription As String
        Public currentRowUnit As String
        Public currentRowQuantity As String
        Public currentRowReferenceToArticle As String
        Public currentRowThroughPut As String
        Public currentRowUnitOfThroughput As String
        Public descriptionsOfParents As List(Of String)
        Public unitsOfParents As List(Of String)
        Public quantitiesOfParents As List(Of String)
        Public rowNumbersMatchingHeadings As List(Of Integer)
    End Structure

    Private Structure SynchronizeInfo
        Public RowID As Long
        Public Taskindex As String
        Public LineNumber As Integer
    End Structure

    ''' <summary>
    ''' Holds both a line number and a base line number with its row ID, so one task can be found
    ''' either on screen or in the base.
    ''' </summary>
    Public Structure TaskReference
        Public Taskindex As String
        Public Linenumber As Integer
        Public BoQHexIndex As String
        Public KeyInGanttOrWBS As String
        Public RowIDInBase As Long
        Public BaseLineNumber As Integer
    End Structure

    ''' <summary>
    ''' Three row positions are stored separately: the main area, the overhead area and the optional
    ''' area.
    ''' </summary>
    Public Structure TimeFramesKinds
        Public TimeFrameID As String
        Public KindID As String
        Public HasCashFlow As Boolean
        Public MustListTimeResources As Boolean
        Public RowPositionInSourceSheet As Integer
        Public RowPositionInSourceSheetForOverhead As Integer
        Public RowPositionInSourceSheetForOptionalArea As Integer
        Public StartDate As DateTime
        Public NrOfPeriods As Integer
        Public SortOfPeriod As EPeriod
        Public ShiftPaymentInDays As Integer
        Public ShiftEndOfMonth As Boolean
        Public StartColumnForCosts As String
        Public EndColumnForCosts As String
    End Structure

    Public Enum TypeOfVersion As Integer
        Version = 0
        Estimate = 1
        Progress = 2
        UnknownYet = 3
    End Enum

    Public Enum UniqueFieldHandling As Integer
        No = 0
        NewRowIsMaster = 1
        NewRowIsSlave = 2
    End Enum

    ''' <summary>
    ''' Pairs each update query with exactly one SQLiteParameter.
    ''' </summary>
    Private Structure UpdateInfo
        Public updQuery As String
        Public param As SQLiteParameter
    End Structure

    ''' <summary>
    ''' cancel is passed ByRef, so a handler can set it to True and the caller sees the change after
    ''' the call.
    ''' </summary>
    Public Delegate Sub UpgradeEstimateEventHandler(estimate As Estimate, ByRef cancel As Boolean)

    ''' <summary>
    ''' LastMerged and LastShared are DateTime.MinValue in a default instance.
    ''' </summary>
    Public Structure UserInfo
        Public UserName As String
        Public UserPath As String
        Public LastMerged As DateTime
        Public LastShared As DateTime
        Public IsProtected As Boolean
    End Structure

#End Region 'Structures, enums and delegates

End Class
End Namespace
