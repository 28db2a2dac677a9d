' Holds the backing fields of WbsField and its public properties. Most setters first pass through
' ThrowOnPropertyNotEditable, so the kind-based hidden and disabled lists and the validator decide
' whether a write is accepted. Several getters derive their value instead of returning storage:
' ConstructedID and PartialColumnIdFromRow7 build identifiers from the progress or breakdown data,
' while EditContext, ShowInTotals, DataType, IsTotalField and IsImportable depend on Kind, numeric
' id or validator answers.
Imports System.ComponentModel
Imports System.Text
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports Qdv.UserApi.Fields

Namespace QDAPI
Partial Public Class WbsField

#Region "Private members"

    ''' <summary>
    ''' Identifier with no public setter; only the constructor and SetNumericID write it.
    ''' </summary>
    Private _NumericID As Integer

    Private _Kind As WbsFieldKind

    ''' <summary>
    ''' Starts empty, which remains the value for fields built without a mnemonic, such as
    ''' discrete-value breakdown fields.
    ''' </summary>
    Private _Mnemonic As String = ""

    ''' <summary>
    ''' Both multilingual strings are created lazily by their getters, which also attach the change
    ''' handlers.
    ''' </summary>
    Private _FieldNameMultilingual As MultilanguageString = Nothing

    Private _SubHeaderMultilingual As MultilanguageString = Nothing

    Private _Comment As String = ""

    Private _HasFormula As Boolean = False

    Private _ConditionalFormula As String = ""

    Private _Formula As String = ""

    ''' <summary>
    ''' The default counts the field in both subtotals and totals, which IsTotalField treats as a
    ''' total field for specific and special kinds.
    ''' </summary>
    Private _ShowInTotals As FieldShowInTotalsKind = FieldShowInTotalsKind.WBS_ShowInSubtotalAndTotal

    Private _ReturnValueToQuantityOfEstimate As Boolean = False

    Private _ReturnValueToQuantityOfProgress As Boolean = False

    Private _ProgressField As String = ""

    Private _ProgressStatement As Integer = 0

    Private _VisibleInEstimate As Boolean = True

    Private _VisibleInProgress As Boolean = True

    ''' <summary>
    ''' Both contexts default to Estimate until the repository's default allowed contexts are
    ''' applied during construction.
    ''' </summary>
    Private _EditContext As WbsFieldAllowedContext = WbsFieldAllowedContext.Estimate

    Private _DisplayContext As WbsFieldAllowedContext = WbsFieldAllowedContext.Estimate

    ''' <summary>
    ''' Set only for breakdown fields, as a master or a discrete-value info; other kinds keep
    ''' Nothing.
    ''' </summary>
    Private _BreakdownInfo As WbsFieldBreakdownInfo = Nothing

    Private _Formatting As New ColumnFormatting()

    ''' <summary>
    ''' Only read back for specific fields; the DataType getter derives the value for every other
    ''' kind.
    ''' </summary>
    Private _DataType As WbsFieldDataType = WbsFieldDataType.None

#End Region

#Region "Public properties & methods"

    Public ReadOnly Property NumericID As Integer Implements IWbsField.NumericID
        Get
            Return _NumericID
        End Get
    End Property

    Public ReadOnly Property Kind As WbsFieldKind Implements IWbsField.Kind
        Get
            Return _Kind
        End Get
    End Property

    ''' <summary>
    ''' Field mnemonic
    ''' </summary>
    Public Property Mnemonic As String Implements IWbsField.Mnemonic
        Get
            Return _Mnemonic
        End Get
        Set(ByVal value As String)
            ' This only checks editability. Formula references in other fields are rewritten
            ' separately, through UpdateWithChangedMnemonic.
            ThrowOnPropertyNotEditable(WbsFieldProperty.Mnemonic)
            _Mnemonic = value
        End Set
    End Property

    ''' <summary>
    ''' Full Field mnemonic : contains breakdown information (master and sub-breakdown)
    ''' </summary>
    Public ReadOnly Property ConstructedID As String Implements IWbsField.ConstructedID
        Get
            ' Builds the full identifier. Progress-level fields use name$statement pairs,
            ' breakdown fields use main+by+discrete values, and all other kinds use the plain
            ' mnemonic.
            Select Case Kind
                Case WbsFieldKind.wfk_ProgressLevel
                    ' Progress level
                    If Not String.IsNullOrEmpty(Me.ProgressField) Then
                        Dim fieldProgressID As String
                        ' When the repository resolves the referenced field, its own ConstructedID
                        ' is used, so nested breakdown identifiers carry through.
                        Dim firstField As WbsField = repository.GetReferencedFieldOfProgressField(Me)
                        If firstField IsNot Nothing Then
                            fieldProgressID = firstField.ConstructedID
                        Else
                            fieldProgressID = Me.ProgressField
                        End If
                        ' Only the first two parts get a statement suffix, the third is appended
                        ' bare, and any further parts are dropped. For example "A+B" with
                        ' statement -2 gives "A$_2+B$_2".
                        Dim progressFields As String() = fieldProgressID.Split("+"c)
                        Dim stringBuilder As New Text.StringBuilder

                        stringBuilder.Append(progressFields(0))
                        stringBuilder.Append("$")
                        stringBuilder.Append(Me.ProgressStatement.ToString().Replace("-"c, "_"c))
                        If progressFields.Count > 1 Then
                            stringBuilder.Append("+")
                            stringBuilder.Append(progressFields(1))
                            stringBuilder.Append("$")
                            stringBuilder.Append(Me.ProgressStatement.ToString().Replace("-"c, "_"c))
                            If progressFields.Count > 2 Then
                                stringBuilder.Append("+")
                                stringBuilder.Append(progressFields(2))
                            End If
                        End If
                        Return stringBuilder.ToString
                    Else
                        Return _Mnemonic
                    End If

                Case WbsFieldKind.wfk_Breakdown
                    ' Breakdown field
                    Dim stringBuilder As New StringBuilder
                    ' Main and by-field names always come from the master field, so a
                    ' discrete-value field and its master share that prefix.
                    Dim masterField As WbsField = BreakdownInfo.GetMasterField
                    stringBuilder.Append(masterField.BreakdownInfo.MasterBreakdown.BreakdownMainField)
                    ' Without a by-field the identifier is just the main field name, and discrete
                    ' values are not appended.
                    If Not String.IsNullOrEmpty(masterField.BreakdownInfo.MasterBreakdown.BreakdownByField) Then
                        stringBuilder.Append("+")
                        stringBuilder.Append(masterField.BreakdownInfo.MasterBreakdown.BreakdownByField)

                        ' Discrete values associated, width "+" separator
                        Dim discreteValues As String = ""
                        ' A discrete-value field appends its single value; a master field appends
                        ' all of its values as one string. For example main "Lot", by "Loc" and
                        ' value "A" give "Lot+Loc+A".
                        If BreakdownInfo.Kind = WbsBreakdownFieldKind.bfk_DiscreteValueField Then
                            discreteValues = BreakdownInfo.DiscreteValue.Value
                        Else
                            discreteValues = BreakdownInfo.MasterBreakdown.GetDiscreteValuesAsString
                        End If

                        If Not String.IsNullOrEmpty(discreteValues) Then
                            stringBuilder.Append("+")
                            stringBuilder.Append(discreteValues)
                        End If
                    End If
                    Return stringBuilder.ToString

                Case WbsFieldKind.wfk_Native,
                         WbsFieldKind.wfk_Special,
                         WbsFieldKind.wfk_Specific
                    ' All other cases
                    Return _Mnemonic
                Case Else
                    'Unsupported fields (Future ...)
                    Return _Mnemonic
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Adapted ConstructedID for Row 7, as it contains only the first progress field, even if progress field is a collection of fields
    ''' </summary>
    Public ReadOnly Property PartialColumnIdFromRow7 As String Implements IWbsField.PartialColumnIdFromRow7
        Get
            ' For progress and breakdown fields only the part before the first "+" is kept. For
            ' example "A$3+B$3" gives "A$3" and "Lot+Loc+A" gives "Lot"; other kinds return
            ' ConstructedID unchanged.
            Dim prop As String = ConstructedID
            Select Case Kind
                Case WbsFieldKind.wfk_ProgressLevel, WbsFieldKind.wfk_Breakdown
                    If Not String.IsNullOrEmpty(prop) Then
                        prop = prop.Split("+"c)(0)
                    End If
            End Select
            Return prop
        End Get
    End Property

    ''' <summary>
    ''' Field customized name
    ''' </summary>
    Public Property FieldName As String Implements IWbsField.FieldName
        Get
            ' Reads only the language captured at construction; other languages stay reachable
            ' through FieldNameMultilingual.
            Return FieldNameMultilingual.GetText(Me.CurrentUILanguageCode)
        End Get
        Set(ByVal value As String)
            ' The check runs before the text is written, so a rejected call leaves the name
            ' unchanged.
            ThrowOnPropertyNotEditable(WbsFieldProperty.ShownName)
            FieldNameMultilingual.SetText(value, Me.CurrentUILanguageCode)

            ' For Multicolumn field on master breakdown field : we update name for all discrete value fields
            If IsMulticolumnBreakdownMasterField Then
                ' Each discrete-value field's name is disabled, so the validator is switched off
                ' around each assignment and its previous state restored afterwards. This lets the
                ' master's name flow to every column of a multicolumn breakdown.
                For Each discreteValueField As WbsField In BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues
                    Dim validatorEnabled As Boolean = repository.Validator.Enabled
                    repository.Validator.Enabled = False
                    discreteValueField.FieldName = value
                    repository.Validator.Enabled = validatorEnabled
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Field customized name in all languages
    ''' </summary>    
    Public ReadOnly Property FieldNameMultilingual As MultilanguageString Implements IWbsField.FieldNameMultilingual
        Get
            ' The handler is attached only when the instance is created here, so later edits
            ' through this object are routed to the editability check.
            If Me._FieldNameMultilingual Is Nothing Then
                Me._FieldNameMultilingual = New MultilanguageString("")

                AddHandler Me._FieldNameMultilingual.PropertyChanged, AddressOf FieldNameMultilingual_PropertyChanged
            End If
            Return _FieldNameMultilingual
        End Get
    End Property

    ''' <summary>
    ''' Field subheader
    ''' </summary>
    Public Property SubHeader As String Implements IWbsField.SubHeader
        Get
            Return SubHeaderMultilingual.GetText(Me.CurrentUILanguageCode)
        End Get
        Set(ByVal value As String)
            ' Writes the current language only; the change handler also fires, and checks
            ' SubHeader editability a second time.
            ThrowOnPropertyNotEditable(WbsFieldProperty.SubHeader)
            SubHeaderMultilingual.SetText(value, Me.CurrentUILanguageCode)
        End Set
    End Property

    ''' <summary>
    ''' Field subheader in all languages
    ''' </summary>
    Public ReadOnly Property SubHeaderMultilingual As MultilanguageString Implements IWbsField.SubHeaderMultilingual
        Get
            If Me._SubHeaderMultilingual Is Nothing Then
                Me._SubHeaderMultilingual = New MultilanguageString("")

                AddHandler Me._SubHeaderMultilingual.PropertyChanged, AddressOf SubHeaderMultilingual_PropertyChanged
            End If
            Return _SubHeaderMultilingual
        End Get
    End Property

    ''' <summary>
    ''' Field comment
    ''' </summary>
    Public Property Comment As String Implements IWbsField.Comment
        Get
            Return _Comment
        End Get
        Set(ByVal value As String)
            ThrowOnPropertyNotEditable(WbsFieldProperty.Comment)
            _Comment = value
        End Set
    End Property

    ''' <summary>
    ''' Indicate if field value is returned by its formula (if forumla has no error)
    ''' </summary>
    Public Property HasFormula As Boolean Implements IWbsField.HasFormula
        Get
            Return _HasFormula
        End Get
        Set(ByVal value As Boolean)
            ThrowOnPropertyNotEditable(WbsFieldProperty.HasFormula)
            _HasFormula = value
        End Set
    End Property

    ''' <summary>
    ''' Field formula to execute if its value must depends on the value of other fields
    ''' </summary>
    Public Property ConditionalFormula As String Implements IWbsField.ConditionalFormula
        Get
            Return _ConditionalFormula
        End Get
        Set(ByVal value As String)
            ThrowOnPropertyNotEditable(WbsFieldProperty.ConditionalFormula)
            _ConditionalFormula = value
        End Set
    End Property

    ''' <summary>
    ''' Field formula to execute if it is not a free value field
    ''' </summary>
    Public Property Formula As String Implements IWbsField.Formula
        Get
            Return _Formula
        End Get
        Set(ByVal value As String)
            ThrowOnPropertyNotEditable(WbsFieldProperty.Formula)
            _Formula = value
        End Set
    End Property

    ''' <summary>
    ''' Indicate if and how field value is shown in total
    ''' </summary>
    Public Property ShowInTotals As FieldShowInTotalsKind Implements IWbsField.ShowInTotals
        Get
            ' Reading normalises the two context-specific totals kinds to subtotal-and-total and
            ' writes that back. A value set to either kind is therefore never read back as set.
            If _ShowInTotals = FieldShowInTotalsKind.WBS_ShowInProgressOnlyTotalAndSubtotal OrElse
                _ShowInTotals = FieldShowInTotalsKind.WBS_ShowInEstimateOnlyTotalAndSubtotal Then
                _ShowInTotals = FieldShowInTotalsKind.WBS_ShowInSubtotalAndTotal
            End If

            Return _ShowInTotals
        End Get
        Set(ByVal value As FieldShowInTotalsKind)
            ThrowOnPropertyNotEditable(WbsFieldProperty.ShowInTotal)
            _ShowInTotals = value
        End Set
    End Property

    ''' <summary>
    ''' Indicate that we must returned the quantity value into quantity of estimate column
    ''' </summary>
    Public Property ReturnValueToQuantityOfEstimate As Boolean Implements IWbsField.ReturnValueToQuantityOfEstimate
        Get
            Return _ReturnValueToQuantityOfEstimate
        End Get
        Set(ByVal value As Boolean)
            ThrowOnPropertyNotEditable(WbsFieldProperty.ReturnValueToQuantityOfEstimate)
            _ReturnValueToQuantityOfEstimate = value
        End Set
    End Property

    ''' <summary>
    ''' Indicate that we must returned the quantity value into quantity of progress column
    ''' </summary>
    Public Property ReturnValueToQuantityOfProgress As Boolean Implements IWbsField.ReturnValueToQuantityOfProgress
        Get
            Return _ReturnValueToQuantityOfProgress
        End Get
        Set(ByVal value As Boolean)
            ThrowOnPropertyNotEditable(WbsFieldProperty.ReturnValueToQuantityOfProgress)
            _ReturnValueToQuantityOfProgress = value
        End Set
    End Property

    ''' <summary>
    ''' Field name of field processed by progress statement
    ''' </summary>
    Public Property ProgressField As String Implements IWbsField.ProgressField
        Get
            Return _ProgressField
        End Get
        Set(ByVal value As String)
            ThrowOnPropertyNotEditable(WbsFieldProperty.ProgressField)
            _ProgressField = value
        End Set
    End Property

    ''' <summary>
    ''' Indirect progress statement on other field
    ''' </summary>
    Public Property ProgressStatement As Integer Implements IWbsField.ProgressStatement
        Get
            Return _ProgressStatement
        End Get
        Set(ByVal value As Integer)
            ThrowOnPropertyNotEditable(WbsFieldProperty.ProgressLevel)
            _ProgressStatement = value
        End Set
    End Property

    ''' <summary>
    ''' Indicate if field must be shown in estimate sheet
    ''' </summary>
    Public Property VisibleInEstimate As Boolean Implements IWbsField.VisibleInEstimate
        Get
            Return _VisibleInEstimate
        End Get
        Set(ByVal value As Boolean)
            ThrowOnPropertyNotEditable(WbsFieldProperty.VisibleInEstimate)
            _VisibleInEstimate = value
        End Set
    End Property

    ''' <summary>
    ''' Indicate if field must be shown in progress sheet
    ''' </summary>
    Public Property VisibleInProgress As Boolean Implements IWbsField.VisibleInProgress
        Get
            Return _VisibleInProgress
        End Get
        Set(ByVal value As Boolean)
            ThrowOnPropertyNotEditable(WbsFieldProperty.VisibleInProgress)
            _VisibleInProgress = value
        End Set
    End Property

    ''' <summary>
    ''' Asks the validator for the default allowed contexts each time; a None edit context means the
    ''' field cannot be edited in any context.
    ''' </summary>
    Public ReadOnly Property EditAllowed As Boolean
        Get
            'Need to test in case of Breakdown number
            Dim defaultAllowedContexts As WbsFieldValidator.FieldAllowedContexts = repository.Validator.GetDefaultFieldAllowedContexts(Me)

            Return defaultAllowedContexts.EditContext <> WbsFieldAllowedContext.None
        End Get
    End Property

    ''' <summary>
    ''' Context(s) in which field is allowed for input
    ''' </summary>
    Public Property EditContext As WbsFieldAllowedContext Implements IWbsField.EditContext
        Get
            ' The stored context is masked, not changed: it reads as None while editing is not
            ' allowed and reappears if that changes.
            If Not Me.EditAllowed Then Return WbsFieldAllowedContext.None

            Return _EditContext
        End Get
        Set(ByVal value As WbsFieldAllowedContext)
            ThrowOnPropertyNotEditable(WbsFieldProperty.EntryAllowed)

            _EditContext = value
        End Set
    End Property

    ''' <summary>
    ''' Context(s) in which field is shown or not in the estimate/progress sheet
    ''' </summary>
    Public Property DisplayContext As WbsFieldAllowedContext Implements IWbsField.DisplayContext
        Get
            ' Unlike EditContext, the stored display context is returned without consulting the
            ' validator.
            Return _DisplayContext
        End Get
        Set(ByVal value As WbsFieldAllowedContext)
            ThrowOnPropertyNotEditable(WbsFieldProperty.DisplayAllowed)

            _DisplayContext = value
        End Set
    End Property

    ''' <summary>
    ''' Indicate if  field must be used to compute totals or subtotals.
    ''' </summary>
    Public ReadOnly Property IsTotalField As Boolean
        Get
            ' Specific and special fields count with WBS_ShowInTotalOnly or with subtotal and
            ' total. Progress level fields never count.
            Select Case Kind
                ' Native fields count only for numeric ids 5, 8, 16 and 19; other native ids fall
                ' through to False.
                Case WbsFieldKind.wfk_Native
                    Select Case NumericID
                        Case 5 'Cout total
                            Return True
                        Case 8 'Prix de vente HC total
                            Return True
                        Case 16 'Prix de vente total
                            Return True
                        Case 19 'Prix de vente calculé
                            Return True
                    End Select
                Case WbsFieldKind.wfk_Breakdown
                    ' Breakdown fields follow their breakdown info's ShowTotals flag.
                    If BreakdownInfo.ShowTotals Then
                        Return True
                    End If
                Case WbsFieldKind.wfk_Specific,
                    WbsFieldKind.wfk_Special
                    ' ShowInTotals is read through its normalising getter, so the context-specific
                    ' kinds count as subtotal and total here. Progress-level fields and unlisted
                    ' kinds reach the final False.
                    If ShowInTotals = FieldShowInTotalsKind.WBS_ShowInTotalOnly OrElse
                        ShowInTotals = FieldShowInTotalsKind.WBS_ShowInSubtotalAndTotal Then Return True

            End Select
            Return False
        End Get
    End Property

    Friend ReadOnly Property IsImportable As Boolean
        Get

            ' Native fields are importable only for numeric ids 0 to 3, 6 and 7. Special and
            ' specific fields are importable only when they have no formula; any other kind is not
            ' importable.
            Select Case Kind
                Case WbsFieldKind.wfk_Native
                    Select Case NumericID
                        Case 0 To 3, 6, 7
                            Return True
                    End Select

                Case WbsFieldKind.wfk_Special,
                    WbsFieldKind.wfk_Specific
                    Return Not HasFormula
            End Select
            Return False
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property IsMulticolumnBreakdownMasterField As Boolean
        Get
            ' AndAlso stops before BreakdownInfo is read for non-breakdown fields, where it is
            ' Nothing.
            Return Me.Kind = WbsFieldKind.wfk_Breakdown AndAlso Me.BreakdownInfo.Kind = WbsBreakdownFieldKind.bfk_MasterField AndAlso
                Me.BreakdownInfo.MasterBreakdown.ShowMultipleFields
        End Get
    End Property

    ''' <summary>
    ''' Structure that contains breakdown information ; it is only set if Field is a Breakdown field
    ''' </summary>
    Public ReadOnly Property BreakdownInfo As WbsFieldBreakdownInfo
        Get
            ' Returns Nothing for non-breakdown fields, so callers must check Kind first.
            Return _BreakdownInfo
        End Get
    End Property

    ''' <summary>
    ''' Private explicit interface implementation that exposes the same instance under the interface
    ''' type; Formatting below follows the same pattern.
    ''' </summary>
    Private ReadOnly Property BreakdownInfoImpl As IWbsFieldBreakdownInfo Implements IWbsField.BreakdownInfo
        Get
            Return BreakdownInfo
        End Get
    End Property

    ''' <summary>
    ''' The instance is created with the field and never replaced; defaults and copies write into
    ''' it.
    ''' </summary>
    Public ReadOnly Property Formatting As ColumnFormatting
        Get
            Return Me._Formatting
        End Get
    End Property

    Private ReadOnly Property FormattingImpl As IColumnFormatting Implements IWbsField.Formatting
        Get
            Return Formatting
        End Get
    End Property

    ''' <summary>
    ''' Indicate the type of data (text or numeric) supported by the current field
    ''' </summary>
    Public Property DataType As WbsFieldDataType Implements IWbsField.DataType
        Get
            ' Only specific fields return the stored type. Native and special fields derive it
            ' from their mnemonic, and every other kind reads None.
            Select Case Kind
                Case WbsFieldKind.wfk_Specific
                    Return _DataType
                Case WbsFieldKind.wfk_Native
                    Return GetNativeFieldDataType(Me)
                Case WbsFieldKind.wfk_Special
                    Return GetSpecialFieldDataType(Me)
                Case Else
                    Return WbsFieldDataType.None
            End Select
        End Get
        Set(ByVal value As WbsFieldDataType)
            ' The setter stores the value for any kind that passes the check, but only specific
            ' fields ever read it back.
            ThrowOnPropertyNotEditable(WbsFieldProperty.DataType)

            _DataType = value
        End Set
    End Property

#End Region

End Class
End Namespace
