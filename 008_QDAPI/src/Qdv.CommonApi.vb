' The user-API contract of the estimating engine (namespace Qdv.CommonApi), as its callers in this
' part use it. Several enums are named under two or three schemes by their callers: the names that
' mean the same thing stand for one value.
Imports System.Drawing

Namespace Qdv.CommonApi

    ''' <summary>
    ''' Format of a field, stored as an integer in MinColsDefinition.FieldFormat: 1 integer,
    ''' 2 numeric, 3 text, 4 date, 7 boolean (Estimate.AdaptValueToFieldFormat).
    ''' </summary>
    Public Enum FieldFormat
        ''' <summary>
        ''' Zero is also what an unset FieldFormat variable holds. Where several names share a
        ''' value, parsing any of them gives that value, but ToString or Enum.GetName returns only
        ''' one of them, and .NET does not promise which, so compare by value, not by name text.
        ''' </summary>
        Empty = 0
        NotDefined = 0
        [Integer] = 1
        Integer_fmt = 1
        AsInteger = 1
        NumericInteger = 1
        IsInteger = 1
        Geheel_Getal = 1
        BigInteger = 1
        Numeric = 2
        Number = 2
        NumberN = 2
        NumberQ = 2
        Numeric2 = 2
        NumericField = 2
        NumericFloat = 2
        [Double] = 2
        DoubleValue = 2
        AsDouble = 2
        DefaultDouble = 2
        FLOAT = 2
        Komma_Getal = 2
        FFNum = 2
        ANumeric = 2
        AANummer = 2
        aaaFINumericField = 2
        aaaFIFractionField = 2
        IsNumeric = 2
        FixedNumber = 2
        NumberFormat = 2
        Text = 3
        TextField = 3
        [String] = 3
        String_fmt = 3
        AsString = 3
        AText = 3
        aaText = 3
        aaTextUni = 3
        aaaATextField = 3
        FFTexte = 3
        Alfa = 3
        Alphanumeric = 3
        IsText = 3
        TextFormat = 3
        [Lib] = 3
        FreeText = 3
        Vrije_Tekst = 3
        [Date] = 4
        Datefmt = 4
        Dato = 4
        DateField = 4
        DateType = 4
        AsDate = 4
        ADate = 4
        aaDate = 4
        aaaFIDateField = 4
        FFDate = 4
        Date_DD_MM_YYYY = 4
        ''' <summary>
        ''' Memo (5) is separate from Text (3), so code that tests for text fields must list both
        ''' values.
        ''' </summary>
        Memo = 5
        Blob = 6
        OleObject = 6
        PictureField = 6
        File = 6
        [Boolean] = 7
        Boolean_fmt = 7
        ABoolean = 7
        AsCheckbox = 7
        CheckBox = 7
        CheckField = 7
        Logical = 7
        YesNo = 7
        FFBool = 7
        IsBoolean = 7
        NotTranslatedText = 8
        Time = 9
        Uren = 9
        Currency = 10
        money = 10
        Price = 10
        Percent = 11
        TreeQuantity = 12
        TreeQuantityMutation = 13
        ''' <summary>
        ''' DateTime and DateHour share 4 with Date, so a field with a time part cannot be told from
        ''' a plain date by its stored integer.
        ''' </summary>
        DateTime = 4
        DateHour = 4
        Progress = 15
        ProgressField = 15
        TextList = 16
        TEXT_LIST = 16
        TextEnum = 16
        FFListeExclusive = 16
        FFListeInclusive = 16
        FFListeTextePartage = 16
        FFListeNumPartage = 17
        StandardValue = 18
        CopyValue = 19
        Qualification_String_fmt = 20
        Date_String_fmt = 21
        FreeField = 22
        IsF = 23
        IsRDV = 24
        Area = 25
        Length = 26
        Volume = 27
        ''' <summary>
        ''' Cost and Revenue reuse the numeric value 2, so they behave as Numeric wherever the
        ''' format is matched by number.
        ''' </summary>
        Cost = 2
        Revenue = 2
        Num1 = 30
        Num2 = 31
        Created = 32
        FFNumGUID = 33
        AsObject = 34
    End Enum

    ''' <summary>
    ''' Being a Byte enum, 255 (Undefined) is the largest value it can hold.
    ''' </summary>
    Public Enum ColumnHalign As Byte
        General = 0
        halign_General = 0
        X = 0
        Left = 1
        halign_Left = 1
        Center = 2
        Centre = 2
        halign_Center = 2
        Right = 3
        Fill = 4
        Justify = 5
        CenterAcrossSelection = 6
        Distributed = 7
        Undefined = 255
    End Enum

    Public Enum ColumnValign As Byte
        Top = 0
        Center = 1
        Bottom = 2
        ''' <summary>
        ''' Here X means Bottom (2), while ColumnHalign.X means General (0). Center is also 1 here
        ''' but 2 in ColumnHalign, so a horizontal value must never be cast straight to a vertical
        ''' one.
        ''' </summary>
        X = 2
        Justify = 3
        Distributed = 4
        Undefined = 255
    End Enum

    ''' <summary>
    ''' Stored in WbsFieldsDefinition.FieldKind as 0 native, 1 user, 2 special, 3 breakdown.
    ''' </summary>
    Public Enum WbsFieldKind
        wfk_Native = 0
        NativeField = 0
        NativeWbsField = 0
        wfk_Specific = 1
        UserField = 1
        FreeColumn = 1
        wfk_Special = 2
        SpecialField = 2
        SpecialColumn = 2
        wfk_Breakdown = 3
        BreakdownField = 3
        Breakdown = 3
        ''' <summary>
        ''' Beyond the four kinds in the summary, 4 marks progress fields, and 10 to 12 hold
        ''' mnemonic references after a gap.
        ''' </summary>
        wfk_ProgressLevel = 4
        ProgressField = 4
        ProgressStatement = 4
        MnemonicReference = 10
        MnemonicReferenceSet = 11
        TotalOfAreaMnemonicReferences = 12
    End Enum

    ''' <summary>
    ''' A breakdown field is either the master that breaks a field down, or one of its discrete values.
    ''' </summary>
    Public Enum WbsBreakdownFieldKind
        MasterBreakdown = 1
        bfk_MasterField = 1
        BreakdownByField = 1
        StandaloneBreakdown = 1
        DiscreteValue = 2
        bfk_DiscreteValueField = 2
        BreakdownByDiscreteValue = 2
        BreakdownSubfield = 2
    End Enum

    ''' <summary>
    ''' Each member is one bit, so contexts combine with Or: Tasks Or Formula gives 1 + 16 = 17.
    ''' WbsAll (63) is all six bits together. Test a bit with And rather than HasFlag(None), which
    ''' is True for any value because None is 0.
    ''' </summary>
    <Flags>
    Public Enum WbsFieldAllowedContext
        None = 0
        NotAllowed = 0
        Tasks = 1
        WbsEstimate = 2
        Estimate = 2
        Wbs = 2
        Meetings = 4
        Accounting = 8
        Formula = 16
        WbsFormulas = 16
        WbsText = 32
        WbsAll = 63
    End Enum

    Public Enum WbsFieldDataType
        None = 0
        NativeDefault = 0
        Text = 1
        Numeric = 2
        Number = 2
        [Date] = 3
    End Enum

    ''' <summary>
    ''' Stored as 0 to 4 in WbsFieldsDefinition.ShowInTotals (WbsFieldsRepository).
    ''' </summary>
    Public Enum FieldShowInTotalsKind
        No = 0
        Sum = 1
        WBS_ShowInSubtotalAndTotal = 1
        Formula = 2
        Total = 3
        WBS_ShowInTotalOnly = 3
        ''' <summary>
        ''' The brackets let the keyword Nothing serve as a member name. This member is 4, not the
        ''' enum's zero value, which is No.
        ''' </summary>
        [Nothing] = 4
        WBS_ShowInEstimateOnlyTotalAndSubtotal = 5
        WBS_ShowInProgressOnlyTotalAndSubtotal = 6
    End Enum

    Public Enum FieldPlacementPosition
        Before = 0
        After = 1
    End Enum

    Public Enum FieldUserScope
        PublicOnly = 0
        UserOnly = 1
    End Enum

    ''' <summary>
    ''' Unit of a period of a repartition curve, stored as 0 to 7 in the curve's points (clReadCurves).
    ''' </summary>
    Public Enum PeakCurveUnit
        Day = 0
        Daily = 0
        Week = 1
        Weekly = 1
        Month = 2
        Monthly = 2
        Months = 2
        Quarter = 3
        Quarterly = 3
        Quarters = 3
        ''' <summary>
        ''' A quadrimester is four months and a semester six, so 3, 4 and 5 are three-, four- and
        ''' six-month periods.
        ''' </summary>
        Quadrimester = 4
        Semester = 5
        Year = 6
        Yearly = 6
        Years = 6
        Decade = 7
        Decades = 7
    End Enum

    Public Enum TypeOfFldConfig
        WBS = 0
        enmQDVMccProperty = 0
        Minutes = 1
        enmBOQDetailCellName = 1
        DefinedInDevOverhead = 2
        enmOverheadRange = 2
        OverheadGlobalVariable = 3
        enmGlobalVariable = 3
    End Enum

    Public Class FieldForQdvFldConfigFile
        Public FieldMnemonicOrSheetName As String
        ''' <summary>
        ''' An unset field is 0, which reads as WBS (and its alias enmQDVMccProperty).
        ''' </summary>
        Public SourceOfField As TypeOfFldConfig
        Public UseEightLevels As Boolean
    End Class

    Public Enum ScenarioApplyToQuantityResult
        ''' <summary>
        ''' Only 0 means success. Each other value names the reason the scenario could not be
        ''' applied.
        ''' </summary>
        Succeeded = 0
        NoScenariosSheetImported = 1
        ParseError = 2
        ScenarioNotFound = 3
        ErrorInApplyingOrSomeDataNotPresentInScenario = 4
    End Enum

    ''' <summary>
    ''' With no explicit values, members are numbered from 0 in the order declared. Inserting or
    ''' reordering one renumbers all those after it, which changes any stored integer.
    ''' </summary>
    Public Enum WbsFieldValidationErrorKind
        BbfieldPointsToNonExistingField
        BmfieldIsNotDefined
        BmfieldPointsToNonExistingField
        CannotKeepMultiColumnWithNativeCurrency
        ConditionalFormulaContainsReferenceToFieldToBeDeleted
        ConditionalFormulaContainsReferenceToInvalidField
        CurrencyFieldNotAllowedBecauseMinuteIsNotCurrency
        DiscreteValuesSpecifiedForNullBBfield
        FormulaContainsReferenceToFieldToBeDeleted
        FormulaContainsReferenceToInvalidField
        InvalidDiscreteValue
        InvalidDisplayContext
        InvalidEntryContext
        InvalidProgressStatement
        InvalidSpecialFieldMnemonic
        MnemonicCannotBeginWithNumber
        MnemonicClashesWithMinuteFieldMnemonic
        MnemonicIsEmpty
        MnemonicMustBeAlphanumeric
        MnemonicMustBeUnique
        NoSpecifiedDiscreteValue
        ProgressFieldFieldPoinsToNonExistingField
        ProgressFieldIsUndefined
        ShowTotalsAndUseUnitAreBothSetToTrue
        ShowTotalsAndUseUnitNotAllowedForBmfield
        SpecialFieldAlreadyDefined
        TooManyMinutesFields
        ViewForEntry
    End Enum

    Public Class WbsFieldValidationError
        ''' <summary>
        ''' All four values are fixed here; the read-only auto-properties cannot be set afterwards.
        ''' </summary>
        Public Sub New(text As String, kind As WbsFieldValidationErrorKind, fieldNumericID As Integer, data As Object)
            Me.Text = text
            Me.Kind = kind
            Me.FieldNumericID = fieldNumericID
            Me.Data = data
        End Sub
        Public ReadOnly Property Text As String
        Public ReadOnly Property Kind As WbsFieldValidationErrorKind
        Public ReadOnly Property FieldNumericID As Integer
        Public ReadOnly Property Data As Object
        ''' <summary>
        ''' Returning Text lets a list or message box show the error without further formatting.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>
    ''' An error of the user API, with its number.
    ''' </summary>
    Public Class QdvApiException
        Inherits Exception
        ''' <summary>
        ''' The message becomes Exception.Message, and the number stays readable through Code.
        ''' </summary>
        Public Sub New(message As String, code As Integer)
            MyBase.New(message)
            Me.Code = code
        End Sub
        Public ReadOnly Property Code As Integer
    End Class

    Public Class ColumnReference
        Public Enum ComputeSumKind
            Auto = 0
            AllText = 1
            FirstValue = 2
            AllSameText = 3
            FirstValueForProgressItems = 4
            AllSameTextInProgressItems = 5
        End Enum
        ''' <summary>
        ''' NoList is the only member, so zero is the one defined list mode.
        ''' </summary>
        Public Enum ListMode
            NoList = 0
        End Enum
    End Class

    Namespace SetImageManagement
        Public Class InputFieldFromSetImage
            Public ControlSheetIndex As Integer
            Public ControlAddress As String
            Public FieldName As String
            Public Value As String
        End Class
        Public Class InputFieldsFromSetImage
            ''' <summary>
            ''' The list is created with the object, so Fields starts empty rather than Nothing,
            ''' though the public field can still be reassigned.
            ''' </summary>
            Public Fields As New List(Of InputFieldFromSetImage)
        End Class
    End Namespace

    Namespace Sharing
        ''' <summary>
        ''' Options handed to the sharing engine (QDAPI.Sharing.IEstimateSharing, which the host supplies).
        ''' </summary>
        Public Class TaskSharingOptions
        End Class
        Public Class PlannerSharingOptions
        End Class
        Public Class ChildEstimateImportOptions
        End Class
    End Namespace

    Namespace BlobManagement
        ''' <summary>
        ''' One line of the description of a BoQ task as stored in a blob (BlobManager).
        ''' </summary>
        Public Structure BoQTaskBufferLine
            ''' <summary>
            ''' As a Structure, a line is copied whole on assignment. An unset line has empty
            ''' strings as Nothing, FontSize 0 and both colours Color.Empty.
            ''' </summary>
            Public Item As String
            Public Description As String
            Public Unit As String
            Public FontName As String
            Public FontSize As Single
            Public FontBold As Boolean
            Public FontItalic As Boolean
            Public FontUnderlined As Boolean
            Public FontStrikeThrough As Boolean
            Public BackColor As Color
            Public ForeColor As Color
            Public WrapText As Boolean
            Public Halign As Integer
            Public Valign As Integer
            Public Orientation As Integer
            Public Quantity As String
        End Structure

        Public Structure BoQTaskImage
            ''' <summary>
            ''' Stays Nothing until SetSize is called. The array is a reference, so copies of a
            ''' BoQTaskImage share the same lines.
            ''' </summary>
            Public BoQTaskBuffer() As BoQTaskBufferLine
            ''' <summary>
            ''' ReDim without Preserve makes a new array of upperBound + 1 elements and drops any
            ''' lines already there. SetSize(9) gives 10 empty lines, indices 0 to 9. Called on a
            ''' copy of the structure, such as one read from a list, it resizes only that copy.
            ''' </summary>
            Public Sub SetSize(upperBound As Integer)
                ReDim BoQTaskBuffer(upperBound)
            End Sub
        End Structure
    End Namespace

End Namespace
