' Defines a field (column) of a WBS sheet and controls which of its properties may be changed.
' Fields are built through the shared CreateInstance factories. The constructor stores the
' identity values, gets defaults and formatting from the owning repository, then builds the
' per-kind hidden and disabled property lists. Property setters check those lists through
' ThrowOnPropertyNotEditable, unless the repository validator is disabled. The class also compares
' field definitions, rewrites bracketed mnemonic references when a mnemonic is renamed, and copies
' user-editable settings to another field.
Imports System.ComponentModel
Imports System.Reflection
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports Qdv.UserApi.Fields

Namespace QDAPI
Partial Public Class WbsField
    Implements IWbsField

#Region "Private members"

    ''' <summary>
    ''' API entry point; only its CommonSettings language code is read here, and it is passed on to
    ''' breakdown info creation.
    ''' </summary>
    Private qdvApi As Common
    ''' <summary>
    ''' Owning repository, used for defaults, formatting, field lookups and the validator.
    ''' IsPropertyEditable reads repository.Validator, so every checked setter needs this to be
    ''' non-null.
    ''' </summary>
    Private repository As WbsFieldsRepository

    ''' <summary>
    ''' Properties hidden and disabled for the current kind, kept duplicate-free by
    ''' SetPropertyHidden and SetPropertyDisabled. They stay empty until
    ''' RecalculateHiddenAndDisabledProperties runs, so setters called earlier in construction pass
    ''' the editability check.
    ''' </summary>
    Private hiddenProperties As New List(Of WbsFieldProperty)
    Private disabledProperties As New List(Of WbsFieldProperty)

    ''' <summary>
    ''' Captured once in the constructor; FieldName and SubHeader read and write the multilingual
    ''' strings in this language only.
    ''' </summary>
    Private ReadOnly Property CurrentUILanguageCode As String

#End Region

#Region "Constructors"


    ''' <summary>
    ''' Identity values are taken as given, without validation. The order matters: kind and
    ''' breakdown info are set first, because SetDefaultValues and the property-state computation
    ''' both branch on Kind and dereference BreakdownInfo for breakdown fields.
    ''' </summary>
    Protected Sub New(ByVal api As Common, repository As WbsFieldsRepository, ByVal numericId As Integer, ByVal mnemonic As String,
                      fieldKind As WbsFieldKind)
        ' Only api is null-checked; a null repository fails later, at the first defaulting call
        ' that uses it.
        If api Is Nothing Then Throw New ArgumentNullException(NameOf(api))
        qdvApi = api
        Me.repository = repository

        'Critical values set in constructor (numeric id, mnemonic and field kind) are not validated
        '(by validation logic to check their compliance with general rules) here
        '(for performance issues)
        '... We rely on the fact that they are already validated elsewhere: this constructor
        'is accessed internally in a code controlled way only ...

        '@ Used internally during fields repository loading only

        ' Compute computed properties and set calculated default values
        _NumericID = numericId
        ' A null mnemonic (used for discrete-value breakdown fields) leaves _Mnemonic at its empty
        ' default and skips mnemonic parsing.
        If mnemonic IsNot Nothing Then
            _Mnemonic = mnemonic
            ComputePropertiesFromMnemonic(mnemonic)
        End If
        _Kind = fieldKind

        ' The language is fixed here, so a later change of the interface language is not seen by
        ' this instance.
        CurrentUILanguageCode = qdvApi.CommonSettings.UserInterfaceLanguageCode

        ' Create instance of sub-structures
        Select Case fieldKind
            ' Breakdown fields start as master fields; the discrete-value factory replaces this
            ' info afterwards.
            Case WbsFieldKind.wfk_Breakdown
                _BreakdownInfo = WbsFieldBreakdownInfo.CreateInstanceForMasterField(api, repository, Me)
        End Select

        ' Set default values (reload default values)
        SetDefaultValues()

        ' Call properties state computation
        RecalculateHiddenAndDisabledProperties()
    End Sub

    ''' <summary>
    ''' Plain factory over the protected constructor; each instance goes through the full defaulting
    ''' sequence.
    ''' </summary>
    Protected Friend Shared Function CreateInstance(ByVal api As Common, repository As WbsFieldsRepository, ByVal numericId As Integer, ByVal mnemonic As String,
                                                    ByVal fieldKind As WbsFieldKind) As WbsField
        Dim newField As New WbsField(api, repository, numericId, mnemonic, fieldKind)
        Return newField
    End Function


    ''' <summary>
    ''' Create instance of breakdown field only known by its associated discrete value
    ''' </summary>
    Protected Friend Shared Function CreateInstanceForBreakdownDiscreteValueField(ByVal api As Common, repository As WbsFieldsRepository, ByVal numericId As Integer,
                                                                                  ByVal discreteValue As String, ByVal masterBreakdownField As WbsField) As WbsField
        ' Builds a breakdown field whose identity is a single discrete value of an existing master
        ' breakdown field. The constructor first runs with master-field info and no mnemonic.
        If masterBreakdownField Is Nothing Then Throw New ArgumentNullException("masterBreakdownField")

        ' Case where the breakdown only contains the discrete value to create
        Dim newField As WbsField = CreateInstance(api, repository, numericId, Nothing, WbsFieldKind.wfk_Breakdown)

        ' Associate master breakdown info instance
        newField._BreakdownInfo = WbsFieldBreakdownInfo.CreateInstanceForDiscreteValueField(newField, discreteValue, masterBreakdownField)

        ' Set default values (reload default values)
        newField.SetDefaultValues()

        ' Call properties state computation
        newField.RecalculateHiddenAndDisabledProperties()

        ' The returned field has an empty mnemonic; its identity comes from ConstructedID via the
        ' master field.
        Return newField
    End Function

    ''' <summary>
    ''' Parses a progress-level mnemonic of the form name$statement joined by "+". An underscore in
    ''' the statement stands for a minus sign. For example "A$3+B$_2" gives ProgressField "A+B" and
    ''' ProgressStatement -2. Parts without "$" only contribute their name. Kinds other than
    ''' wfk_ProgressLevel are left untouched.
    ''' </summary>
    Protected Sub ComputePropertiesFromMnemonic(ByVal mnemonic As String)

        Select Case Kind

            Case WbsFieldKind.wfk_ProgressLevel
                ' Analyse mnemonic to retrieve progressfield and progressstatement information from it
                Dim progressStatement As Integer = 0
                Dim progressField As String = ""
                ' Each "+" part is one referenced field; the names are re-joined with "+" in the
                ' same order.
                Dim progressFieldsParts As String() = mnemonic.Split("+"c)
                For Each progressFieldsPart As String In progressFieldsParts
                    Dim progressFieldInfo As String() = progressFieldsPart.Split("$"c)
                    ' A separator is added only once a name is already present, so no leading "+"
                    ' is produced.
                    If progressField <> "" Then
                        progressField &= "+"
                    End If
                    progressField &= (progressFieldInfo(0))
                    If (progressFieldInfo.Length > 1) Then
                        ' When several parts carry a statement, the last one wins. A non-numeric
                        ' statement makes Convert.ToInt32 throw a FormatException.
                        progressStatement = Convert.ToInt32(progressFieldInfo(1).Replace("_"c, "-"c))
                    End If
                Next

                ' Assign progress field and progress statement
                Me.ProgressField = progressField
                ' Both assignments go through the checked setters; during construction the lists
                ' are still empty, so they are not rejected.
                Me.ProgressStatement = progressStatement

        End Select

    End Sub

    ''' <summary>
    ''' Reset field default values
    ''' </summary>
    Protected Sub SetDefaultValues()

        ' Set default allowed contexts (not the names, which relies on existing field testing, that is not 
        ' already available at this point of the construction ; names will be retrieved after that)
        repository.SetFieldDefaultAllowedContexts(Me)

        ' Set default name and subheader 
        Dim nullFieldsList As IEnumerable(Of WbsField) = New List(Of WbsField)
        ' Allowed contexts are set before names because name defaulting relies on them. An empty
        ' field list is passed so no other field is considered while choosing the default name and
        ' subheader.
        repository.SetFieldDefaultNameAndSubheader(Me, nullFieldsList, True)

        ' The defaulting runs in a fixed order: contexts, names, visibility, repository
        ' formatting, then per-kind formatting overrides. Each later step overwrites what an
        ' earlier one set.
        If Me.Kind = WbsFieldKind.wfk_ProgressLevel Then
            VisibleInEstimate = False
        End If

        ' Retrieve the default column formatting from fields repository
        repository.SetFieldDefaultFormatting(Me)

        ' Both header rows are centred for every kind, on top of whatever the repository
        ' formatting supplied.
        Formatting.Header1Formatting.HorizontalAlign = ColumnHalign.halign_Center
        Formatting.Header2Formatting.HorizontalAlign = ColumnHalign.halign_Center

        Select Case Me.Kind
            Case WbsFieldKind.wfk_Specific, WbsFieldKind.wfk_Special, WbsFieldKind.wfk_ProgressLevel
                ' This mnemonic gets a fixed width of 18, a date-time number format and centred
                ' data; every other specific, special or progress column gets general format and
                ' alignment with a minimum width.
                If Me.Mnemonic = "_MergingDate" Then
                    Formatting.ColumnWidth = 18
                    Formatting.DataFormatting.NumberFormat = "dd/MM/yyyy hh:mm:ss"
                    Formatting.DataFormatting.HorizontalAlign = ColumnHalign.halign_Center
                    Formatting.Header1Formatting.HorizontalAlign = ColumnHalign.halign_Center
                Else
                    ' The width is only raised, never reduced: a repository width of 6 becomes 10,
                    ' while 25 stays 25.
                    If Formatting.ColumnWidth < 10 Then Formatting.ColumnWidth = 10
                    Formatting.DataFormatting.NumberFormat = "General"
                    Formatting.DataFormatting.HorizontalAlign = ColumnHalign.halign_General
                End If

                ' These mnemonics override the general alignment set just above with centred data.
                Select Case Me.Mnemonic
                    Case "_Document", "_Workbook", "_HasWBSVariables", "_VariablesWorkbook"
                        Formatting.DataFormatting.HorizontalAlign = ColumnHalign.halign_Center
                End Select

            Case WbsFieldKind.wfk_Breakdown
                ' Breakdown formatting follows the minutes field named as the master breakdown's
                ' main field. If that name is not in MinutesFields, the repository default
                ' formatting is kept.
                Dim name As String = BreakdownInfo.GetMasterField.BreakdownInfo.MasterBreakdown.BreakdownMainField
                If repository.MinutesFields.ContainsKey(name) Then
                    Dim minuteField As ColumnDefiner = repository.MinutesFields(name)
                    Dim numberFormat As String

                    ' In case of breakdown we alwasys want the align to left even if for breakdown on location for example
                    Formatting.DataFormatting.HorizontalAlign = If(minuteField.ListBox = 5, ColumnHalign.halign_Left, minuteField.HAlign)

                    ' The minutes number format is first converted to its global form, then stored
                    ' in US form in the column formatting.
                    numberFormat = clGlobalization.FormatNumberToGlobal(minuteField.FieldFormat, minuteField.NumberFormat)
                    Formatting.DataFormatting.NumberFormat = clGlobalization.FormatNumberToUS(numberFormat)
                End If
        End Select

        ' Special language columns copy their width and all three formatting blocks from a
        ' reference field: GetField(1) for description-language columns and GetField(2) for
        ' unit-language columns. Other special mnemonics keep the formatting set above.
        If Me.Kind = WbsFieldKind.wfk_Special Then
            Dim formatReferenceField As WbsField = Nothing
            Dim column_Language As String = Nothing
            ' column_Language receives the language part of the mnemonic but is not used here.
            Select Case WbsFieldValidator.GetMinuteSpecialLangColumnType(Me.Mnemonic, column_Language)

                Case WbsFieldValidator.MinuteSpecialLangColumnType.DescriptionLanguage
                    formatReferenceField = repository.GetField(1)

                Case WbsFieldValidator.MinuteSpecialLangColumnType.UnitLanguage
                    formatReferenceField = repository.GetField(2)
            End Select

            ' If the reference field is not found, the formatting computed so far is kept.
            If formatReferenceField IsNot Nothing Then
                Formatting.ColumnWidth = formatReferenceField.Formatting.ColumnWidth

                formatReferenceField.Formatting.DataFormatting.CopyTo(Formatting.DataFormatting)
                formatReferenceField.Formatting.Header1Formatting.CopyTo(Formatting.Header1Formatting)
                formatReferenceField.Formatting.Header2Formatting.CopyTo(Formatting.Header2Formatting)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Changes the identifier without any editability check; it is hidden from editors and
    ''' reachable only from the assembly or subclasses.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Protected Friend Sub SetNumericID(ByVal newNumericId As Integer)
        _NumericID = newNumericId
    End Sub

#End Region

#Region "Public properties & methods"

    ''' <summary>
    ''' Returns the plain mnemonic, not ConstructedID, so breakdown and progress-level fields give
    ''' their stored mnemonic text.
    ''' </summary>
    Public Function GetMnemonicForFormulas() As String
        Return Mnemonic
    End Function

    ''' <summary>
    ''' Typed public entry point that delegates to the interface implementation.
    ''' </summary>
    Public Function FieldDefinitionEquals(otherField As WbsField) As Boolean
        Return FieldDefinitionEqualsImpl(otherField)
    End Function

    ''' <summary>
    ''' Compares definitions property by property, through the public getters. Derived values are
    ''' compared as seen: EditContext reads None when editing is not allowed, and ShowInTotals is
    ''' normalised. Formatting is not compared.
    ''' </summary>
    Private Function FieldDefinitionEqualsImpl(otherField As IWbsField) As Boolean Implements IWbsField.FieldDefinitionEquals

        If otherField Is Nothing Then
            Return False
        End If

        If Object.ReferenceEquals(Me, otherField) Then
            Return True
        End If

        ' Kind is checked first, because the other comparisons assume the same kind of field.
        If Me.Kind <> otherField.Kind Then Return False
        ' Exactly one side having breakdown info means the definitions differ; both null counts as
        ' equal.
        If (Me.BreakdownInfo Is Nothing) <> (otherField.BreakdownInfo Is Nothing) Then Return False
        If Me.BreakdownInfo IsNot Nothing AndAlso Not Me.BreakdownInfo.Equals(otherField.BreakdownInfo) Then Return False
        If Me.Comment <> otherField.Comment Then Return False
        If Me.DataType <> otherField.DataType Then Return False
        ' Conditional formulas are compared loosely through FormulasEqual; Formula below is
        ' compared as exact text.
        If Not WbsField.FormulasEqual(Me.ConditionalFormula, otherField.ConditionalFormula) Then Return False
        If Me.DisplayContext <> otherField.DisplayContext Then Return False
        If Me.EditContext <> otherField.EditContext Then Return False
        ' Names and subheaders are compared on their raw multilingual strings, so every language
        ' counts, not only the current one.
        If Me.FieldNameMultilingual.RawString <> otherField.FieldNameMultilingual.RawString Then Return False
        If Me.Formula <> otherField.Formula Then Return False
        If Me.HasFormula <> otherField.HasFormula Then Return False
        If Me.Mnemonic <> otherField.Mnemonic Then Return False
        If Me.NumericID <> otherField.NumericID Then Return False
        If Me.ProgressField <> otherField.ProgressField Then Return False
        If Me.ProgressStatement <> otherField.ProgressStatement Then Return False
        If Me.ReturnValueToQuantityOfEstimate <> otherField.ReturnValueToQuantityOfEstimate Then Return False
        If Me.ReturnValueToQuantityOfProgress <> otherField.ReturnValueToQuantityOfProgress Then Return False
        If Me.ShowInTotals <> otherField.ShowInTotals Then Return False
        If Me.SubHeaderMultilingual.RawString <> otherField.SubHeaderMultilingual.RawString Then Return False
        If Me.VisibleInEstimate <> otherField.VisibleInEstimate Then Return False
        If Me.VisibleInProgress <> otherField.VisibleInProgress Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Ignores leading whitespace and one leading "=" on each side. For example " = [A]*2" equals
    ''' "[A]*2", but "[A]*2 " does not, since trailing whitespace is kept.
    ''' </summary>
    Private Shared Function FormulasEqual(formula1 As String, formula2 As String) As Boolean
        formula1 = formula1.TrimStart
        If formula1.StartsWith("=") Then
            formula1 = formula1.Substring(1).TrimStart
        End If

        formula2 = formula2.TrimStart
        If formula2.StartsWith("=") Then
            formula2 = formula2.Substring(1).TrimStart
        End If

        Return (formula1 = formula2)
    End Function

    ''' <summary>
    ''' Modify field such as navigational and formulas are adapted, in case of
    ''' Mnemonic change
    ''' </summary>
    Friend Function UpdateWithChangedMnemonic(oldMnemonic As String, newMnemonic As String, changeWasInMinutesField As Boolean) As Boolean
        ' Returns True if anything was rewritten. A rename that only changes letter case is
        ' ignored. For non-minutes changes it rewrites formula references and the progress field.
        ' For minutes-field changes it only rewrites the main and by-field names of a master
        ' breakdown field.
        Dim applied As Boolean = False

        ' Example: renaming "qty" to "QTY" changes nothing and returns False.
        If Not oldMnemonic.Equals(newMnemonic, StringComparison.OrdinalIgnoreCase) Then
            If Not changeWasInMinutesField Then
                Dim fixedFormula As String

                ' Replace references within value formulas
                If HasFormula Then
                    ' The value formula is rewritten only when HasFormula is set; the conditional
                    ' formula below is rewritten regardless.
                    fixedFormula = FixFormulaOnMnemonicChange(Formula, oldMnemonic, newMnemonic)
                    If fixedFormula <> Formula Then
                        Formula = fixedFormula
                        applied = True
                    End If
                End If
                ' Replace references within conditional formulas
                fixedFormula = FixFormulaOnMnemonicChange(ConditionalFormula, oldMnemonic, newMnemonic)
                ' The assignment happens only when the text actually changed, so unchanged fields
                ' do not pass through the checked setter.
                If fixedFormula <> ConditionalFormula Then
                    ConditionalFormula = fixedFormula
                    applied = True
                End If

                ' This matches only when ProgressField is exactly the old name, ignoring case. A
                ' combined value such as "A+B" is not rewritten when "A" is renamed.
                If Kind = WbsFieldKind.wfk_ProgressLevel AndAlso ProgressField.Equals(oldMnemonic, StringComparison.OrdinalIgnoreCase) Then
                    ProgressField = newMnemonic
                    applied = True
                End If
            End If

            ' The short-circuit AndAlso ensures BreakdownInfo is only read for breakdown fields.
            If changeWasInMinutesField AndAlso Kind = WbsFieldKind.wfk_Breakdown AndAlso BreakdownInfo.Kind = WbsBreakdownFieldKind.bfk_MasterField Then
                If BreakdownInfo.MasterBreakdown.BreakdownMainField.Equals(oldMnemonic, StringComparison.OrdinalIgnoreCase) Then
                    BreakdownInfo.MasterBreakdown.BreakdownMainField = newMnemonic
                    applied = True
                End If

                Dim byFieldName As String = BreakdownInfo.MasterBreakdown.BreakdownByField
                ' A trailing "#" on the by-field is ignored for matching and kept after the
                ' rename. For example "Loc#" with old name "loc" and new name "Site" becomes
                ' "Site#".
                If byFieldName.TrimEnd("#"c).Equals(oldMnemonic, StringComparison.OrdinalIgnoreCase) Then
                    BreakdownInfo.MasterBreakdown.BreakdownByField = newMnemonic
                    If byFieldName.EndsWith("#") Then
                        BreakdownInfo.MasterBreakdown.BreakdownByField &= "#"
                    End If
                    applied = True
                End If
            End If
        End If

        Return applied
    End Function

    ''' <summary>
    ''' Replaces every bracketed occurrence of the old mnemonic, ignoring case. For example
    ''' "=[qty]*[Qty]" with old "QTY" and new "Count" gives "=[Count]*[Count]". Unbracketed text is
    ''' left alone.
    ''' </summary>
    Private Shared Function FixFormulaOnMnemonicChange(formula As String, oldMnemonic As String, newMnemonic As String) As String
        Dim newValue As String = formula
        ' CompareMethod.Text makes the Microsoft.VisualBasic Replace match without regard to case.
        newValue = Replace(newValue, String.Format("[{0}]", oldMnemonic), String.Format("[{0}]", newMnemonic), compare:=CompareMethod.Text)
        ' Replace can return Nothing; the original text is then returned, so callers comparing
        ' with <> see no change.
        If newValue Is Nothing Then
            newValue = formula
        End If
        Return newValue
    End Function

    ''' <summary>
    ''' Copies the user-editable definition but not Kind, breakdown info, ProgressField,
    ''' ProgressStatement or DataType. Each assignment goes through the destination's checked
    ''' setters, so it throws QdvApiException when a property is not editable on the destination
    ''' while its validator is enabled.
    ''' </summary>
    Public Overridable Sub CopyCommonPropertiesTo(destField As WbsField)
        ' We do not feed Mnemonic, NumericID and mnemonic
        destField.Comment = Comment
        destField.ConditionalFormula = ConditionalFormula
        destField.DisplayContext = DisplayContext
        destField.EditContext = EditContext
        destField.FieldNameMultilingual.RawString = FieldNameMultilingual.RawString
        ' Formatting is copied into the destination's existing ColumnFormatting instance rather
        ' than replacing it.
        Formatting.CopyTo(destField.Formatting)
        destField.Formula = Formula
        destField.HasFormula = HasFormula
        destField.ReturnValueToQuantityOfEstimate = ReturnValueToQuantityOfEstimate
        destField.ReturnValueToQuantityOfProgress = ReturnValueToQuantityOfProgress
        destField.ShowInTotals = ShowInTotals
        destField.SubHeaderMultilingual.RawString = SubHeaderMultilingual.RawString
        destField.VisibleInEstimate = VisibleInEstimate
        destField.VisibleInProgress = VisibleInProgress
    End Sub

#End Region

#Region "Private properties & methods"

    ''' <summary>
    ''' Native field types are fixed by mnemonic. Listed text and numeric mnemonics map accordingly;
    ''' any other native mnemonic and any non-native field give None.
    ''' </summary>
    Private Shared Function GetNativeFieldDataType(ByVal nativeField As WbsField) As WbsFieldDataType
        If nativeField.Kind <> WbsFieldKind.wfk_Native Then Return WbsFieldDataType.None

        Select Case nativeField.Mnemonic
            Case "WBS_Item", "WBS_Description", "WBS_Unit"
                Return WbsFieldDataType.Text

            Case "WBS_Quantity", "WBS_CostPerUnit", "WBS_CostTotal", "WBS_Incidence",
                "WBS_SellingPriceBeforeCoeffPerUnit", "WBS_SellingPriceBeforeCoeffTotal",
                "WBS_MarketCoeff1", "WBS_MarketCoeff2", "WBS_MarketCoeff3", "WBS_MarketCoeff4", "WBS_MarketCoeff5",
                "WBS_ResultingFactor", "WBS_SellingPricePerunit", "WBS_SellingPriceTotal", "WBS_Incidence2",
                "WBS_CalculatedSellingPricePerUnit", "WBS_CalculatedSellingPriceTotal"
                Return WbsFieldDataType.Numeric

            Case Else
                Return WbsFieldDataType.None
        End Select
    End Function

    ''' <summary>
    ''' Special fields are text when the mnemonic starts with "DESCRIPTION_" or "UNIT_"; any other
    ''' special mnemonic, and any non-special field, gives None.
    ''' </summary>
    Private Shared Function GetSpecialFieldDataType(ByVal specialField As WbsField) As WbsFieldDataType
        If specialField.Kind <> WbsFieldKind.wfk_Special Then Return WbsFieldDataType.None

        ' The prefixes are upper case and StartsWith is case-sensitive, so "Description_EN" is not
        ' matched while "DESCRIPTION_EN" is.
        Dim descriptionPrefix As String = "Description".ToUpper + "_"
        Dim unitPrefix As String = "Unit".ToUpper + "_"
        If specialField.Mnemonic.StartsWith(descriptionPrefix) OrElse
            specialField.Mnemonic.StartsWith(unitPrefix) Then
            Return WbsFieldDataType.Text
        Else
            Return WbsFieldDataType.None
        End If
    End Function

    ''' <summary>
    ''' Adds the property only once; removing a property that is not in the list does nothing.
    ''' </summary>
    Protected Sub SetPropertyHidden(ByVal fieldProperty As WbsFieldProperty, ByVal hidden As Boolean)
        If hidden Then
            If Not Me.hiddenProperties.Contains(fieldProperty) Then
                hiddenProperties.Add(fieldProperty)
            End If
        Else
            hiddenProperties.Remove(fieldProperty)
        End If
    End Sub

    ''' <summary>
    ''' Same duplicate-free add and tolerant remove as SetPropertyHidden, applied to the disabled
    ''' list.
    ''' </summary>
    Protected Sub SetPropertyDisabled(ByVal fieldProperty As WbsFieldProperty, ByVal disabled As Boolean)
        If disabled Then
            If Not Me.disabledProperties.Contains(fieldProperty) Then
                disabledProperties.Add(fieldProperty)
            End If
        Else
            disabledProperties.Remove(fieldProperty)
        End If
    End Sub

    Public Function IsPropertyHidden(ByVal fieldProperty As WbsFieldProperty) As Boolean
        Return hiddenProperties.Contains(fieldProperty)
    End Function

    Public Function IsPropertyDisabled(ByVal fieldProperty As WbsFieldProperty) As Boolean
        Return disabledProperties.Contains(fieldProperty)
    End Function

    ''' <summary>
    ''' A disabled validator makes every property editable. FieldName relies on this to push names
    ''' into discrete-value fields whose name is otherwise disabled.
    ''' </summary>
    Public Function IsPropertyEditable(ByVal fieldProperty As WbsFieldProperty) As Boolean
        If Not repository.Validator.Enabled Then
            Return True
        Else
            Return (Not IsPropertyHidden(fieldProperty)) AndAlso (Not IsPropertyDisabled(fieldProperty))
        End If
    End Function

    ''' <summary>
    ''' Rebuilds both lists from scratch from Kind, and for breakdown fields from
    ''' BreakdownInfo.Kind, then adds the context entries the validator forbids. It must run after
    ''' Kind and BreakdownInfo are set, and again whenever they change.
    ''' </summary>
    Public Sub RecalculateHiddenAndDisabledProperties()

        ' Clearing first means entries added earlier through SetPropertyHidden or
        ' SetPropertyDisabled are dropped on every recalculation.
        hiddenProperties.Clear()
        disabledProperties.Clear()

        Select Case Me.Kind
            Case WbsFieldKind.wfk_Native
                ' Hidden
                hiddenProperties.Add(WbsFieldProperty.DataType)
                hiddenProperties.Add(WbsFieldProperty.HasFormula)
                hiddenProperties.Add(WbsFieldProperty.ReturnValueToQuantityOfEstimate)
                hiddenProperties.Add(WbsFieldProperty.ReturnValueToQuantityOfProgress)
                hiddenProperties.Add(WbsFieldProperty.Formula)
                hiddenProperties.Add(WbsFieldProperty.ShowInTotal)
                hiddenProperties.Add(WbsFieldProperty.ProgressField)
                hiddenProperties.Add(WbsFieldProperty.ProgressLevel)
                hiddenProperties.Add(WbsFieldProperty.DisplayAllowed)
                hiddenProperties.Add(WbsFieldProperty.EntryAllowed)
                ' Disabled
                disabledProperties.Add(WbsFieldProperty.NumericID)
                disabledProperties.Add(WbsFieldProperty.Mnemonic)
            Case WbsFieldKind.wfk_Breakdown
                ' Hidden
                hiddenProperties.Add(WbsFieldProperty.DataType)
                hiddenProperties.Add(WbsFieldProperty.HasFormula)
                hiddenProperties.Add(WbsFieldProperty.ReturnValueToQuantityOfEstimate)
                hiddenProperties.Add(WbsFieldProperty.ReturnValueToQuantityOfProgress)
                hiddenProperties.Add(WbsFieldProperty.Formula)
                hiddenProperties.Add(WbsFieldProperty.ProgressField)
                hiddenProperties.Add(WbsFieldProperty.ProgressLevel)
                ' Disabled
                disabledProperties.Add(WbsFieldProperty.NumericID)
                ' Discrete-value breakdown fields take their name from the master field, so their
                ' name properties are disabled; master breakdown fields keep them editable.
                If Me.BreakdownInfo.Kind = WbsBreakdownFieldKind.bfk_DiscreteValueField Then
                    disabledProperties.Add(WbsFieldProperty.ShownName)
                    disabledProperties.Add(WbsFieldProperty.ShownNameFull)
                End If
            Case WbsFieldKind.wfk_ProgressLevel
                ' Hidden
                hiddenProperties.Add(WbsFieldProperty.DisplayAllowed)
                ' Disabled
                disabledProperties.Add(WbsFieldProperty.NumericID)
                disabledProperties.Add(WbsFieldProperty.DataType)
                disabledProperties.Add(WbsFieldProperty.HasFormula)
                disabledProperties.Add(WbsFieldProperty.ReturnValueToQuantityOfEstimate)
                disabledProperties.Add(WbsFieldProperty.ReturnValueToQuantityOfProgress)
                disabledProperties.Add(WbsFieldProperty.Formula)
                disabledProperties.Add(WbsFieldProperty.ShowInTotal)
            Case WbsFieldKind.wfk_Special
                ' Hidden
                hiddenProperties.Add(WbsFieldProperty.DisplayAllowed)
                disabledProperties.Add(WbsFieldProperty.NumericID)
                disabledProperties.Add(WbsFieldProperty.Mnemonic)
                disabledProperties.Add(WbsFieldProperty.DataType)
                disabledProperties.Add(WbsFieldProperty.ProgressField)
                disabledProperties.Add(WbsFieldProperty.ProgressLevel)
                disabledProperties.Add(WbsFieldProperty.HasFormula)
                disabledProperties.Add(WbsFieldProperty.ReturnValueToQuantityOfEstimate)
                disabledProperties.Add(WbsFieldProperty.ReturnValueToQuantityOfProgress)
                disabledProperties.Add(WbsFieldProperty.Formula)
            Case WbsFieldKind.wfk_Specific
                ' Hidden
                hiddenProperties.Add(WbsFieldProperty.DisplayAllowed)
                ' Disabled
                disabledProperties.Add(WbsFieldProperty.NumericID)
                disabledProperties.Add(WbsFieldProperty.ProgressField)
                disabledProperties.Add(WbsFieldProperty.ProgressLevel)
        End Select

        ' Context entries are appended after the per-kind switch. A None edit context disables
        ' EntryAllowed, and a None display context disables DisplayAllowed.
        Dim defaultAllowedContexts As WbsFieldValidator.FieldAllowedContexts = repository.Validator.CanModifyFieldAllowedContexts(Me)

        If defaultAllowedContexts.EditContext = WbsFieldAllowedContext.None Then
            disabledProperties.Add(WbsFieldProperty.EntryAllowed)
        End If
        If defaultAllowedContexts.DisplayContext = WbsFieldAllowedContext.None Then
            disabledProperties.Add(WbsFieldProperty.DisplayAllowed)
        End If

    End Sub

    ''' <summary>
    ''' Throws QdvApiException with code 510 and the public property name when the property is
    ''' hidden or disabled and the validator is enabled; otherwise it does nothing.
    ''' </summary>
    Private Sub ThrowOnPropertyNotEditable(ByVal fieldProperty As WbsFieldProperty)
        If Not IsPropertyEditable(fieldProperty) Then
            Dim propertyName As String = ""
            ' Values outside the enumeration leave the name empty in the message instead of
            ' failing the lookup.
            If [Enum].IsDefined(GetType(WbsFieldProperty), fieldProperty) Then
                propertyName = PropertyIndexToPropertyName(CType(CInt([Enum].ToObject(GetType(WbsFieldProperty), CInt(fieldProperty))), WbsFieldProperty))
            End If
            ' The message uses the public property name (for example "FieldName" for ShownName),
            ' not the enumeration member name.
            Throw New QdvApiException(String.Format("Modifying the field property is not allowed: {0}", propertyName), 510)
        End If
    End Sub

    ''' <summary>
    ''' Maps each enumeration member to the public property it guards. Several names differ from the
    ''' member names: ShownName maps to FieldName, FieldType to ColumnType, ProgressLevel to
    ''' ProgressStatement, and ShowInGroup to ShowRowsGrouped. Any other value gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function PropertyIndexToPropertyName(fieldProperty As WbsFieldProperty) As String

        Select Case fieldProperty
            Case WbsFieldProperty.NumericID
                Return "NumericID"
            Case WbsFieldProperty.Mnemonic
                Return "Mnemonic"
            Case WbsFieldProperty.ShownName
                Return "FieldName"
            Case WbsFieldProperty.ShownNameFull
                Return "FieldNameMultilingual"
            Case WbsFieldProperty.SubHeader
                Return "SubHeader"
            Case WbsFieldProperty.SubHeaderFull
                Return "SubHeaderMultilingual"
            Case WbsFieldProperty.Comment
                Return "Comment"
            Case WbsFieldProperty.FieldType
                Return "ColumnType"
            Case WbsFieldProperty.Formula
                Return "Formula"
            Case WbsFieldProperty.ConditionalFormula
                Return "ConditionalFormula"
            Case WbsFieldProperty.ShowInTotal
                Return "ShowInTotals"
            Case WbsFieldProperty.ProgressField
                Return "ProgressField"
            Case WbsFieldProperty.ProgressLevel
                Return "ProgressStatement"
            Case WbsFieldProperty.ShowInGroup
                Return "ShowRowsGrouped"
            Case WbsFieldProperty.VisibleInEstimate
                Return "VisibleInEstimate"
            Case WbsFieldProperty.VisibleInProgress
                Return "VisibleInProgress"
            Case WbsFieldProperty.EntryAllowed
                Return "EntryAllowed"
            Case WbsFieldProperty.DisplayAllowed
                Return "DisplayAllowed"
            Case WbsFieldProperty.HasFormula
                Return "HasFormula"
            Case WbsFieldProperty.ReturnValueToQuantityOfEstimate
                Return "ReturnValueToQuantityOfEstimate"
            Case WbsFieldProperty.ReturnValueToQuantityOfProgress
                Return "ReturnValueToQuantityOfProgress"
            Case WbsFieldProperty.DataType
                Return "DataType"
            Case Else
                Return ""
        End Select
    End Function

#End Region

#Region "Events handlers"

    ''' <summary>
    ''' Instance recorded after the last accepted name change; it is assigned back when a change is
    ''' rejected.
    ''' </summary>
    Private _previousFieldNameMultilingual As MultilanguageString = Nothing

    ''' <summary>
    ''' Wired in the lazy FieldNameMultilingual getter, so it runs on changes made directly on the
    ''' multilingual object, including changes that bypass the FieldName setter.
    ''' </summary>
    Private Sub FieldNameMultilingual_PropertyChanged()

        ' On rejection the backing field is reassigned to the recorded instance before throwing,
        ' so the exception reaches whoever changed the multilingual text.
        If Not IsPropertyEditable(WbsFieldProperty.ShownName) Then
            'Restore old value
            _FieldNameMultilingual = _previousFieldNameMultilingual
            ThrowOnPropertyNotEditable(WbsFieldProperty.ShownName)
        End If

        'Store value for later restore (on attempt to edit value not covered by allowed contexts)
        _previousFieldNameMultilingual = _FieldNameMultilingual
    End Sub

    ''' <summary>
    ''' Recorded subheader instance, used the same way as the name counterpart above.
    ''' </summary>
    Private _previousSubHeaderMultilingual As MultilanguageString = Nothing

    Private Sub SubHeaderMultilingual_PropertyChanged()

        If Not IsPropertyEditable(WbsFieldProperty.SubHeader) Then
            'Restore old value
            _SubHeaderMultilingual = _previousSubHeaderMultilingual
            ThrowOnPropertyNotEditable(WbsFieldProperty.SubHeader)
        End If

        'Store value for later restore (on attempt to edit value not covered by allowed contexts)
        _previousSubHeaderMultilingual = _SubHeaderMultilingual
    End Sub

#End Region

#Region "WbsFieldProperty enumeration"

    ''' <summary>
    ''' Integer order follows declaration order and serves as the list key in the hidden and
    ''' disabled lists. A new member also needs a case in PropertyIndexToPropertyName, or error
    ''' messages for it show an empty name.
    ''' </summary>
    Public Enum WbsFieldProperty
        NumericID
        Mnemonic
        ShownName
        ShownNameFull
        SubHeader
        SubHeaderFull
        Comment
        FieldType
        HasFormula
        Formula
        ConditionalFormula
        ShowInTotal
        ProgressField
        ProgressLevel
        ShowInGroup
        VisibleInEstimate
        VisibleInProgress
        EntryAllowed
        DisplayAllowed
        ReturnValueToQuantityOfEstimate
        ReturnValueToQuantityOfProgress
        DataType
    End Enum

#End Region


End Class
End Namespace
