' Validates WBS field definitions against the estimate's minute columns and against each other,
' and works out the edit and display contexts each field may use. The public Validate entry
' dispatches on field kind to a per-kind routine. Each routine checks the mnemonic first and
' checks allowed contexts only when the mnemonic passes, gathering errors into a ValidationResult.
' ValidateRepositoryConsistency checks a whole proposed field set against the original set for
' column count, formula references and progress-field links. Breakdown checks rely on eligibility
' maps built from the repository's MinutesFields and on discrete values read from the overhead
' workbook. All state, including the estimate, is read through the repository passed to the
' constructor.
Imports System.Text
Imports Qdv.CommonApi

Namespace QDAPI

    ''' <summary>
    ''' The only state is the repository reference; the minute columns and the estimate are re-read
    ''' from it on each call, so results follow the repository's current content.
    ''' </summary>
    Public Class WbsFieldValidator
        Implements Qdv.UserApi.Fields.IWbsFieldValidator

        ''' <summary>
        ''' Supplies the estimate, the minute column map and the full field list used by the
        ''' one-argument Validate. It must not be Nothing, since every property below dereferences
        ''' it.
        ''' </summary>
        Private ReadOnly fieldsRepository As WbsFieldsRepository
        Private ReadOnly Property estimate As Estimate
            Get
                Return Me.fieldsRepository.Estimate
            End Get
        End Property
        ''' <summary>
        ''' Minute columns keyed by mnemonic. Many checks look a mnemonic up here and, when that
        ''' column has a ProgressField naming another key, switch to that other column's definer
        ''' before testing its flags.
        ''' </summary>
        Private ReadOnly Property MinutesFields As Dictionary(Of String, ColumnDefiner)
            Get
                Return Me.fieldsRepository.MinutesFields
            End Get
        End Property

        ''' <summary>
        ''' Friend, so only this assembly creates validators. The repository is kept and queried on
        ''' every call rather than snapshotted.
        ''' </summary>
        Friend Sub New(ByVal fieldsRepository As WbsFieldsRepository)
            Me.fieldsRepository = fieldsRepository
        End Sub

        Friend Property Enabled As Boolean = True

#Region "Public IWbsFieldValidator interface"
        ''' <summary>
        ''' Validates one field against every field the repository currently holds. Use the
        ''' two-argument overload to test a field against a proposed set that has not been stored
        ''' yet.
        ''' </summary>
        Public Function Validate(ByVal field As WbsField) As ValidationResult
            Return Validate(field, Me.fieldsRepository.GetAllFields)
        End Function
        ''' <summary>
        ''' Explicit interface implementation for public API callers. Only this assembly's WbsField
        ''' is accepted; any other implementation raises NotSupportedException before any check
        ''' runs.
        ''' </summary>
        Private Function Validate(ByVal field As Qdv.UserApi.Fields.IWbsField) As Qdv.UserApi.Fields.IWbsFieldValidationResult Implements Qdv.UserApi.Fields.IWbsFieldValidator.Validate
            Dim typedField = TryCast(field, WbsField)
            If (typedField Is Nothing) Then Throw New NotSupportedException("The implementation of the 'field' parameter must be of type 'QDAPI.WbsField'.")
            Return Me.Validate(typedField)
        End Function

        ''' <summary>
        ''' Dispatches on Kind to the matching per-kind routine. NativeWbsField and any other
        ''' unlisted kind fall through to an empty result whose IsValid is True, so native fields
        ''' get no checks through this entry. availableFields is the set that uniqueness and
        ''' progress-field lookups are measured against. It may include the field itself, which the
        ''' mnemonic checks skip by NumericID.
        ''' </summary>
        Public Function Validate(ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As ValidationResult
            Dim vRes As ValidationResult
            ' Result with no errors, returned only for kinds that have no routine here.
            Dim valRes = New ValidationResult(field)
            Select Case field.Kind
                Case WbsFieldKind.Breakdown
                    vRes = Me.ValidateBreakdownField(field, availableFields)

                Case WbsFieldKind.ProgressStatement
                    vRes = Me.ValidateProgressField(field, availableFields)

                Case WbsFieldKind.FreeColumn
                    vRes = Me.ValidateFreeField(field, availableFields)

                Case WbsFieldKind.SpecialColumn
                    vRes = Me.ValidateSpecialField(field, availableFields)

                Case Else
                    vRes = valRes
            End Select
            Return vRes
        End Function
        Private Function Validate(ByVal field As Qdv.UserApi.Fields.IWbsField, ByVal availableFields As IEnumerable(Of Qdv.UserApi.Fields.IWbsField)) As Qdv.UserApi.Fields.IWbsFieldValidationResult Implements Qdv.UserApi.Fields.IWbsFieldValidator.Validate
            Dim typedField = TryCast(field, WbsField)
            If (typedField Is Nothing) Then Throw New NotSupportedException("The implementation of the 'field' parameter must be of type 'QDAPI.WbsField'.")
            ' Cast is lazy, so an element that is not a WbsField raises InvalidCastException only
            ' when a check enumerates the sequence, not at this line.
            Dim typedAvailableFields = availableFields.Cast(Of WbsField)
            Return Me.Validate(typedField, typedAvailableFields)
        End Function

        ''' <summary>
        ''' Checks a proposed replacement set of fields against the original set as a whole. The
        ''' column-count check runs first and, when it fails, its result is returned alone.
        ''' Otherwise errors from every field's formulas and every progress link accumulate into one
        ''' result whose Field is Nothing, so each error keeps the NumericID of the field it came
        ''' from.
        ''' </summary>
        Public Function ValidateRepositoryConsistency(ByVal originalFields As IEnumerable(Of WbsField),
                                                 ByVal newFields As IEnumerable(Of WbsField)) As ValidationResult
            ' Immediately replaced by the count result, which likewise belongs to no single field.
            Dim valRes = New ValidationResult(Nothing)
            valRes = Me.ValidateFieldsCount(newFields)
            If Not valRes.IsValid Then Return valRes

            'deleted fields
            Dim deletedMnemonics = New List(Of String)
            ' A name counts as deleted when no new field carries it, ignoring case. A renamed
            ' field's old name therefore also lands here, but the rename handling below puts old
            ' names back into the available lists, so formulas still pointing at them are not
            ' reported.
            For Each fld In originalFields
                If newFields.Any(Function(doc) doc.Mnemonic.Equals(fld.Mnemonic, StringComparison.OrdinalIgnoreCase)) = False Then
                    deletedMnemonics.Add(fld.Mnemonic)
                End If
            Next

            'renamed fields
            Dim changedMnemonics = New Dictionary(Of WbsField, WbsField)
            For Each fld In newFields
                ' Renames are matched by NumericID, not by mnemonic: the same ID with a different
                ' mnemonic maps the original field to the new one. A change only in letter case is
                ' not a rename, because the comparison ignores case. Dictionary.Add raises
                ' ArgumentException if two new fields with differing mnemonics share one
                ' original's NumericID, so new IDs are expected to be distinct.
                Dim origFld = originalFields.FirstOrDefault(Function(doc) doc.NumericID = fld.NumericID)
                If origFld IsNot Nothing Then
                    If origFld.Mnemonic.Equals(fld.Mnemonic, StringComparison.OrdinalIgnoreCase) = False Then
                        changedMnemonics.Add(origFld, fld)
                    End If
                End If
            Next

            'mnemonic list available to formuls
            Dim mnemonicsAvailableToFormulas = New List(Of String)
            ' Formula references are compared in the form returned by GetMnemonicForFormulas. Both
            ' the new fields and, just below, the old names of renamed fields are added in that
            ' form.
            For Each fld In newFields
                mnemonicsAvailableToFormulas.Add(fld.GetMnemonicForFormulas)
            Next
            ' The keys of changedMnemonics are the original fields, so the name added here is the
            ' previous one in formula form. It is added only if no new field already yields that
            ' form.
            For Each mnm In changedMnemonics.Keys
                Dim formulaMnm = mnm.GetMnemonicForFormulas
                If mnemonicsAvailableToFormulas.Contains(formulaMnm, StringComparer.OrdinalIgnoreCase) = False Then
                    mnemonicsAvailableToFormulas.Add(formulaMnm)
                End If
            Next

            ' Each field's Formula and ConditionalFormula are checked separately. Errors from all
            ' fields accumulate instead of stopping at the first bad field.
            For Each fld In newFields
                valRes.AddErrorsFromResult(Me.ValidateFormulas(fld, mnemonicsAvailableToFormulas, deletedMnemonics))
            Next

            'progress field mnemonics available
            Dim progressFieldMnemonicsAvailable = New List(Of String)
            ' Progress links are compared against plain Mnemonic values rather than the formula
            ' form, again with the old names of renamed fields included and with case ignored.
            For Each fld In newFields
                progressFieldMnemonicsAvailable.Add(fld.Mnemonic)
            Next
            For Each mnm In changedMnemonics.Keys
                If progressFieldMnemonicsAvailable.Contains(mnm.Mnemonic, StringComparer.OrdinalIgnoreCase) = False Then
                    progressFieldMnemonicsAvailable.Add(mnm.Mnemonic)
                End If
            Next
            ' Only ProgressStatement fields are checked, and their ProgressField must name a new
            ' field or a renamed field's old name. Example: if field 7 is renamed from A to B, a
            ' progress field still pointing at A passes here.
            For Each fld In newFields
                If fld.Kind = WbsFieldKind.ProgressStatement Then
                    If progressFieldMnemonicsAvailable.Contains(fld.ProgressField, StringComparer.OrdinalIgnoreCase) = False Then
                        valRes.AddError($"The progress field {fld.ProgressField} points to a non existing or invalid field.",
                                        Qdv.CommonApi.WbsFieldValidationErrorKind.ProgressFieldFieldPoinsToNonExistingField,
                                        fld.NumericID,
                                        fld.ProgressField)
                    End If
                End If
            Next

            Return valRes
        End Function

        ''' <summary>
        ''' Counts the distinct columns the expanded WBS needs and fails when the last one would
        ''' pass column index 255. NumericIDs are collected without duplicates, so a field reached
        ''' both directly and as a master's sub-column is counted once.
        ''' </summary>
        Public Function ValidateFieldsCount(ByVal wbsFields As IEnumerable(Of WbsField)) As ValidationResult
            Dim valRes = New ValidationResult(Nothing)
            Dim fieldIDs = New List(Of Integer)
            Dim fieldIDsForExcel = New List(Of Integer)
            For Each fld In wbsFields

                'we really want to count the minimum number of columns needed in the wbs
                'so we look at sub columns if we have a breakdowm
                If fld.IsMulticolumnBreakdownMasterField Then
                    ' A multicolumn master contributes its discrete-value sub-fields instead of
                    ' its own ID.
                    For Each subFld In fld.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues
                        If fieldIDs.Contains(subFld.NumericID) = False Then
                            fieldIDs.Add(subFld.NumericID)
                        End If
                    Next
                Else
                    ' A breakdown sub-field counts on its own only when its master shows multiple
                    ' fields; otherwise it adds no column. Non-breakdown fields and breakdowns
                    ' that are not sub-fields always count.
                    If (fld.Kind <> WbsFieldKind.Breakdown) OrElse
                        fld.BreakdownInfo.Kind <> WbsBreakdownFieldKind.BreakdownSubfield OrElse
                        fld.BreakdownInfo.GetMasterField.BreakdownInfo.MasterBreakdown.ShowMultipleFields Then
                        If fieldIDs.Contains(fld.NumericID) = False Then
                            fieldIDs.Add(fld.NumericID)
                        End If
                    End If
                End If
            Next

            'NOTE : (FieldIDs.Count - 1) to translate #items into #indexes
            If ((fieldIDs.Count() - 1) + (Asc("Z"c) - Asc("A"c) + 1)) > &HFF Then
                ' The last column index is 26 (Asc Z minus Asc A plus 1) plus Count minus 1. Up to
                ' 230 distinct columns pass, since 229 + 26 = 255. With 231 the index reaches 256
                ' and TooManyMinutesFields is reported.
                valRes.AddError($"There are too many WBS fields or their breakdown sub-columns. The maximum usable column index in expanded WBS is 255 (which is 'IV').",
                                Qdv.CommonApi.WbsFieldValidationErrorKind.TooManyMinutesFields)
            End If

            Return valRes
        End Function

        ''' <summary>
        ''' Collects validation errors for one field, or for a whole set when Field is Nothing. It
        ''' is valid exactly when the error list is empty. The list only grows, through the Friend
        ''' AddError overloads, and is exposed as an IEnumerable.
        ''' </summary>
        Public Class ValidationResult
            Implements Qdv.UserApi.Fields.IWbsFieldValidationResult

            Public ReadOnly Property Field As WbsField
            Private ReadOnly Property IWbsFieldValidationResult_Field As Qdv.UserApi.Fields.IWbsField Implements Qdv.UserApi.Fields.IWbsFieldValidationResult.Field
                Get
                    Return Me.Field
                End Get
            End Property
            Public ReadOnly Property IsValid As Boolean Implements Qdv.UserApi.Fields.IWbsFieldValidationResult.IsValid
                Get
                    Return (Me._Errors.Count = 0)
                End Get
            End Property
            Public ReadOnly Property Errors As IEnumerable(Of Qdv.CommonApi.WbsFieldValidationError) Implements Qdv.UserApi.Fields.IWbsFieldValidationResult.Errors
                Get
                    Return Me._Errors
                End Get
            End Property
            Private ReadOnly _Errors As New List(Of Qdv.CommonApi.WbsFieldValidationError)
            Public Sub New(ByVal field As WbsField)
                Me._Field = field
            End Sub

            ''' <summary>
            ''' Records an error against an explicit field ID. Used when the error belongs to a
            ''' field other than Field, and when merging results.
            ''' </summary>
            Friend Sub AddError(ByVal errorMsg As String,
                                ByVal errorKind As Qdv.CommonApi.WbsFieldValidationErrorKind,
                                ByVal fieldNumericID As Integer,
                                ByVal data As Object)
                Me._Errors.Add(New Qdv.CommonApi.WbsFieldValidationError(errorMsg,
                                                                   errorKind,
                                                                   fieldNumericID,
                                                                   data))
            End Sub
            ''' <summary>
            ''' Uses the owner field's NumericID, or -1 when the result belongs to no single field,
            ''' such as those built by ValidateFieldsCount.
            ''' </summary>
            Friend Sub AddError(ByVal errorMsg As String,
                                ByVal errorKind As Qdv.CommonApi.WbsFieldValidationErrorKind,
                                ByVal data As Object)
                Dim fieldNumericID As Integer = -1
                If Me.Field IsNot Nothing Then fieldNumericID = Me.Field.NumericID
                Me.AddError(errorMsg, errorKind, fieldNumericID, data)
            End Sub

            Friend Sub AddError(ByVal errorMsg As String, ByVal errorKind As Qdv.CommonApi.WbsFieldValidationErrorKind)
                Me.AddError(errorMsg, errorKind, Nothing)
            End Sub

            ''' <summary>
            ''' Copies each error with its own FieldNumericID and Data intact, so merging a
            ''' per-field result into a set-wide one keeps the original field attribution.
            ''' </summary>
            Friend Sub AddErrorsFromResult(ByVal resultToMerge As ValidationResult)
                For Each e As Qdv.CommonApi.WbsFieldValidationError In resultToMerge.Errors
                    Me.AddError(e.Text, e.Kind, e.FieldNumericID, e.Data)
                Next
            End Sub

            ''' <summary>
            ''' Produces a leading blank line, then ID and mnemonic lines when there is an owner
            ''' field, an IsValid line, and one 'Field ID=n. text' line per error. For a set-wide
            ''' result holding one error from field 4, the last line reads 'Field ID=4. ' followed
            ''' by the message.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim txtBuilder = New StringBuilder()
                txtBuilder.AppendLine()
                If (Me.Field IsNot Nothing) Then
                    txtBuilder.Append("Field ID = ")
                    txtBuilder.AppendLine(Me.Field.NumericID.ToString())
                    txtBuilder.Append("Field mnemonic = ")
                    txtBuilder.AppendLine(Me.Field.Mnemonic)
                End If

                txtBuilder.Append("IsValid = ")
                txtBuilder.AppendLine(Me.IsValid.ToString())

                For Each err As Qdv.CommonApi.WbsFieldValidationError In Me.Errors
                    txtBuilder.Append("Field ID=")
                    txtBuilder.Append(err.FieldNumericID)
                    txtBuilder.Append(". ")
                    txtBuilder.AppendLine(err.Text)
                Next
                Return txtBuilder.ToString()
            End Function
        End Class

        ''' <summary>
        ''' Immutable pair of edit and display contexts. The constructor writes the backing fields
        ''' directly, replacing the 0 initial values of the read-only properties.
        ''' </summary>
        Public Class FieldAllowedContexts
            Public ReadOnly Property EditContext As Qdv.CommonApi.WbsFieldAllowedContext = 0
            Public ReadOnly Property DisplayContext As Qdv.CommonApi.WbsFieldAllowedContext = 0
            Friend Sub New(ByVal editContext As Qdv.CommonApi.WbsFieldAllowedContext, ByVal displayContext As Qdv.CommonApi.WbsFieldAllowedContext)
                Me._EditContext = editContext
                Me._DisplayContext = displayContext
            End Sub
        End Class

        ''' <summary>
        ''' Builds a minimal ColumnDefiner whose ColumnId is the field's mnemonic and whose
        ''' SetOfFields is empty. It gives the estimate's formula reference lookup a column context
        ''' named after the field.
        ''' </summary>
        Private Function CreateVirtualColumnDefiner(ByVal colMnemonic As String) As ColumnDefiner
            Return New ColumnDefiner With {.ColumnId = colMnemonic, .SetOfFields = ""}
        End Function

        ''' <summary>
        ''' Lists the field names each of the two formulas references and reports every name that is
        ''' not among mnemonicsAvailableToFormulas. A missing name is classed as a reference to a
        ''' field being deleted when it is in deletedMnemonics, and otherwise as an invalid
        ''' reference. Both comparisons ignore case. The unknown name becomes the error Data. Empty
        ''' or Nothing formulas are skipped.
        ''' </summary>
        Private Function ValidateFormulas(ByVal field As WbsField, ByVal mnemonicsAvailableToFormulas As IList(Of String), ByVal deletedMnemonics As IList(Of String)) As ValidationResult
            Dim valRes = New ValidationResult(field)
            Dim cDef = CreateVirtualColumnDefiner(field.Mnemonic)

            'valieate the formulas for the field
            Dim theFormula As String = field.Formula
            If String.IsNullOrEmpty(theFormula) = False Then
                ' GetReferencedFields parses the formula with the virtual definer as context and
                ' returns the names it refers to. Each name is then tested against the available
                ' list.
                Dim refFields = estimate.GetReferencedFields(cDef,
                                               theFormula,
                                               False) 'Not recursive references
                For Each potentialRefField In refFields
                    If mnemonicsAvailableToFormulas.Contains(potentialRefField,
                                                             StringComparer.OrdinalIgnoreCase) = False Then
                        ' Membership in the deleted list only chooses the error kind; an
                        ' unavailable reference is an error either way.
                        If deletedMnemonics.Contains(potentialRefField, StringComparer.OrdinalIgnoreCase) Then
                            valRes.AddError("Formula contains a reference to a field to be deleted.",
                                            Qdv.CommonApi.WbsFieldValidationErrorKind.FormulaContainsReferenceToFieldToBeDeleted,
                                            field.NumericID,
                                            potentialRefField)
                        Else
                            valRes.AddError("Formula contains a reference to an invalid field.",
                                            Qdv.CommonApi.WbsFieldValidationErrorKind.FormulaContainsReferenceToInvalidField,
                                            field.NumericID,
                                            potentialRefField)
                        End If
                    End If
                Next
            End If

            'validate the conditional formulas for the field
            theFormula = field.ConditionalFormula
            ' Same rule as for Formula, but reported with the conditional-formula error kinds, so
            ' callers can tell which of the two formulas failed.
            If String.IsNullOrEmpty(theFormula) = False Then
                Dim refFields = estimate.GetReferencedFields(cDef,
                                               theFormula,
                                               False) 'Not recursive references
                For Each potentialRefField In refFields
                    If mnemonicsAvailableToFormulas.Contains(potentialRefField,
                                                             StringComparer.OrdinalIgnoreCase) = False Then
                        If deletedMnemonics.Contains(potentialRefField,
                                               StringComparer.OrdinalIgnoreCase) Then
                            valRes.AddError("Conditional formula contains a reference to a field to be deleted.",
                                            Qdv.CommonApi.WbsFieldValidationErrorKind.ConditionalFormulaContainsReferenceToFieldToBeDeleted,
                                            field.NumericID,
                                            potentialRefField)
                        Else
                            valRes.AddError("Conditional formula contains a reference to an invalid field.",
                                            Qdv.CommonApi.WbsFieldValidationErrorKind.ConditionalFormulaContainsReferenceToInvalidField,
                                            field.NumericID,
                                            potentialRefField)
                        End If
                    End If
                Next
            End If
            Return valRes
        End Function

        ''' <summary>
        ''' Proposes a mnemonic that passes ValidateMnemonic for this field among availableFields.
        ''' The base name is chosen by field kind: a standalone breakdown with no breakdown-by field
        ''' takes the main field itself; other breakdowns take the master's main field plus '_' and
        ''' the ID; a progress statement takes '{ProgressField}_{statement}_{ID}'; everything else
        ''' takes 'Field_{ID}'. Example: statement 1 on field 12 with ProgressField Cost gives
        ''' 'Cost_1_12'.
        ''' </summary>
        Public Function GenerateUniqueMnemonic(ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As String
            Dim proposedMnemonic As String = Nothing
            Select Case field.Kind
                Case WbsFieldKind.Breakdown
                    'use BreakdownMainMainField if there's no BreakdownByField
                    If field.BreakdownInfo.Kind = WbsBreakdownFieldKind.StandaloneBreakdown AndAlso
                       String.IsNullOrEmpty(field.BreakdownInfo.MasterBreakdown.BreakdownMainField) = False AndAlso
                       String.IsNullOrEmpty(field.BreakdownInfo.MasterBreakdown.BreakdownByField) Then
                        proposedMnemonic = field.BreakdownInfo.MasterBreakdown.BreakdownMainField
                    End If
                    ' Reached for sub-fields, for breakdowns that have a breakdown-by field, and
                    ' for breakdowns that lack a main field. The main field is then read from the
                    ' master. If it is empty too, the 'Field_' fallback below applies.
                    If proposedMnemonic Is Nothing Then
                        If String.IsNullOrEmpty(field.BreakdownInfo.GetMasterField().BreakdownInfo.MasterBreakdown.BreakdownMainField) = False Then
                            proposedMnemonic = field.BreakdownInfo.GetMasterField().BreakdownInfo.MasterBreakdown.BreakdownMainField & "_" & field.NumericID.ToString
                        End If
                    End If

                Case WbsFieldKind.ProgressStatement
                    If field.ProgressStatement <> 0 AndAlso
                        String.IsNullOrEmpty(field.ProgressField) = False Then
                        proposedMnemonic = String.Format("{0}_{1}_{2}",
                                                         field.ProgressField, field.ProgressStatement.ToString, field.NumericID.ToString)
                    End If
            End Select
            ' Also covers progress statements with statement 0 or no ProgressField, and every
            ' other kind.
            If proposedMnemonic Is Nothing Then
                proposedMnemonic = "Field_" & field.NumericID.ToString
            End If

            ' Tries the base name first, then base_1, base_2 and so on. With n available fields
            ' the loop tests the base and base_1 to base_n; if all of them fail, base_(n+1) is
            ' returned without validation. Example: for 3 fields it tests X, X_1, X_2 and X_3,
            ' then returns X_4 unchecked. Kinds that ValidateMnemonic does not check, such as
            ' native fields, get the base name at once.
            Dim vm As String = proposedMnemonic
            Dim upperLimit = availableFields.Count + 1
            For i = 1 To upperLimit
                If Me.ValidateMnemonic(vm, field, availableFields).IsValid Then
                    Return vm
                End If
                vm = String.Format("{0}_{1}", proposedMnemonic, i.ToString)
            Next
            Return vm
        End Function

        Private Function ValidateMnemonic(ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As ValidationResult
            Return Me.ValidateMnemonic(field.Mnemonic, field, availableFields)
        End Function

        ''' <summary>
        ''' Checks a candidate mnemonic for the field without assigning it, which lets
        ''' GenerateUniqueMnemonic try names. For free, breakdown and progress fields the checks run
        ''' in order: non-blank, character rules, unique among other NumericIDs, then no clash with
        ''' a minute column. The first failure returns, so at most one error comes back. Special
        ''' columns can get two errors. Other kinds always pass.
        ''' </summary>
        Private Function ValidateMnemonic(ByVal mnemonic As String, ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As ValidationResult

            Dim valRes = New ValidationResult(field)
            Select Case field.Kind
                Case WbsFieldKind.FreeColumn, WbsFieldKind.Breakdown, WbsFieldKind.ProgressStatement
                    ' Trim makes an all-blank mnemonic count as empty.
                    If mnemonic.Trim = "" Then
                        valRes.AddError("The mnemonic of a field cannot be empty.",
                                        Qdv.CommonApi.WbsFieldValidationErrorKind.MnemonicIsEmpty)
                        Return valRes
                    End If

                    ' A result of 1 is reported as a non-alphanumeric mnemonic and 2 as a leading
                    ' digit. Any other result lets the checks continue.
                    Select Case Common.IsAlphaNumeric(mnemonic, False, False, False)
                        Case 1
                            valRes.AddError($"The mnemonic may contain only alphanumeric characters. Mnemonic = ""{mnemonic}""",
                                            Qdv.CommonApi.WbsFieldValidationErrorKind.MnemonicMustBeAlphanumeric,
                                            mnemonic)
                            Return valRes

                        Case 2
                            valRes.AddError($"The mnemonic cannot start with a number. Mnemonic = ""{mnemonic}""",
                                            Qdv.CommonApi.WbsFieldValidationErrorKind.MnemonicCannotBeginWithNumber,
                                            mnemonic)
                            Return valRes
                    End Select

                    ' The field's own entry is skipped by NumericID, so revalidating a stored
                    ' field does not clash with itself. Case is ignored, so 'Cost' and 'COST'
                    ' collide.
                    If availableFields.FirstOrDefault(Function(fld) fld.NumericID <> field.NumericID AndAlso fld.Mnemonic.Equals(mnemonic, StringComparison.InvariantCultureIgnoreCase)) IsNot Nothing Then
                        valRes.AddError($"The mnemonic must be unique. Mnemonic = ""{mnemonic}""",
                                        Qdv.CommonApi.WbsFieldValidationErrorKind.MnemonicMustBeUnique,
                                        mnemonic)
                        Return valRes
                    End If

                    ' The lookup uses MinutesFields' own key comparer. The only exemption is a
                    ' standalone breakdown with no breakdown-by field whose mnemonic equals its
                    ' main field, ignoring case; that is exactly the name GenerateUniqueMnemonic
                    ' proposes for such a breakdown. Any other field, even a breakdown of that
                    ' same column with a breakdown-by field, gets
                    ' MnemonicClashesWithMinuteFieldMnemonic.
                    If MinutesFields.ContainsKey(mnemonic) Then
                        'the mnemonic is that of a minute field => invalid

                        Dim allowed = False
                        If field.Kind = WbsFieldKind.Breakdown Then
                            If field.BreakdownInfo.Kind = WbsBreakdownFieldKind.StandaloneBreakdown AndAlso
                                 String.IsNullOrEmpty(field.BreakdownInfo.MasterBreakdown.BreakdownMainField) = False AndAlso
                                 String.IsNullOrEmpty(field.BreakdownInfo.MasterBreakdown.BreakdownByField) Then

                                If mnemonic.Equals(field.BreakdownInfo.MasterBreakdown.BreakdownMainField, StringComparison.CurrentCultureIgnoreCase) Then
                                    'ok, it's allowed because the ColumnDefiner with the same mnemonic has already been saved in estimate model

                                    allowed = True
                                End If
                            End If
                        End If

                        If allowed = False Then
                            valRes.AddError($"The mnemonic is not allowed for this WBS field, because a minute field with the same mnemonic exists and this WBS field is not a breakdown field that breaks down that minute field. Mnemonic = ""{mnemonic}""",
                                            Qdv.CommonApi.WbsFieldValidationErrorKind.MnemonicClashesWithMinuteFieldMnemonic,
                                            mnemonic)
                            Return valRes
                        End If

                    End If

                Case WbsFieldKind.SpecialColumn
                    ' A special column must carry a mnemonic that WbsFieldsRepository recognises
                    ' for this estimate. This error does not return, so the duplicate check still
                    ' runs and both errors can be reported.
                    If WbsFieldsRepository.IsSpecialField(mnemonic, estimate) = False Then
                        valRes.AddError($"The mnemonic of a special field is invalid: {mnemonic}",
                                        Qdv.CommonApi.WbsFieldValidationErrorKind.InvalidSpecialFieldMnemonic, mnemonic)
                    End If

                    If availableFields.FirstOrDefault(Function(fld) fld.NumericID <> field.NumericID AndAlso fld.Mnemonic.Equals(mnemonic, StringComparison.InvariantCultureIgnoreCase)) IsNot Nothing Then
                        valRes.AddError($"The same special field is already defined. Mnemonic = ""{mnemonic}""",
                                        Qdv.CommonApi.WbsFieldValidationErrorKind.SpecialFieldAlreadyDefined,
                                        mnemonic)
                        Return valRes
                    End If
            End Select

            Return valRes
        End Function

#Region "Allowed contexts - String message"
        ''' <summary>
        ''' Requires the edit context to equal the required one exactly. The display context is
        ''' compared only when the tested edit context is NotAllowed, so an editable field's display
        ''' is left unchecked. Example: required (NotAllowed, WbsAll) against tested (WbsAll, D)
        ''' gives one ViewForEntry error and no display check. Tested (NotAllowed, D), with D not
        ''' WbsAll, gives one InvalidDisplayContext error.
        ''' </summary>
        Private Sub ValidateAllowedContextsExact(ByVal testedContexts As FieldAllowedContexts,
                                                 ByVal requiredContexts As FieldAllowedContexts,
                                                 ByVal validationRes As ValidationResult)

            If testedContexts.EditContext <> requiredContexts.EditContext Then
                If requiredContexts.EditContext = Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed Then
                    validationRes.AddError("The field cannot be allowed for editing (entry).",
                                           Qdv.CommonApi.WbsFieldValidationErrorKind.ViewForEntry)
                Else
                    validationRes.AddError($"The field edit context has invalid value {testedContexts.EditContext.ToString}. The allowed value is {requiredContexts.EditContext.ToString}",
                                           Qdv.CommonApi.WbsFieldValidationErrorKind.InvalidEntryContext)
                End If
            End If

            If testedContexts.EditContext = Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed Then
                If testedContexts.DisplayContext <> requiredContexts.DisplayContext Then
                    validationRes.AddError($"The field display context has invalid value {testedContexts.DisplayContext.ToString}. The allowed value is {requiredContexts.DisplayContext.ToString}",
                                           Qdv.CommonApi.WbsFieldValidationErrorKind.InvalidDisplayContext)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Flag-subset test: tested And Not allowed leaves any bits outside the range, and any
        ''' leftover raises the error. For instance, a range holding bits 1 and 2 and a field
        ''' holding bits 2 and 4 leave bit 4. Unlike the exact check, display is tested only when
        ''' the range's own edit context is NotAllowed, whatever the field's edit context.
        ''' </summary>
        Private Sub ValidateAllowedContextsWithinRange(ByVal testedContexts As FieldAllowedContexts,
                                                       ByVal allowedRange As FieldAllowedContexts,
                                                       ByVal validationRes As ValidationResult)

            If (testedContexts.EditContext And Not allowedRange.EditContext) <> 0 Then
                validationRes.AddError($"The field edit context has invalid value {testedContexts.EditContext.ToString}. The allowed value must contain only these flags: {allowedRange.EditContext.ToString}",
                                           Qdv.CommonApi.WbsFieldValidationErrorKind.InvalidEntryContext)
            End If

            If allowedRange.EditContext = Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed Then
                If (testedContexts.DisplayContext And Not allowedRange.DisplayContext) <> 0 Then
                    validationRes.AddError($"The field display context has invalid value {testedContexts.DisplayContext.ToString}. The allowed value must contain only these flags: {allowedRange.DisplayContext.ToString}",
                                           Qdv.CommonApi.WbsFieldValidationErrorKind.InvalidDisplayContext)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Picks the rule for the field's kind and applies either the exact check or the subset
        ''' check, adding errors to one result. Free columns and unlisted kinds get no context rule
        ''' here. Neither do breakdowns whose master's main field is not a minute column.
        ''' </summary>
        Private Function ValidateFieldAllowedContexts(ByVal field As WbsField) As ValidationResult
            Dim valRes = New ValidationResult(field)

            Dim testedContexts = New FieldAllowedContexts(field.EditContext, field.DisplayContext)

            Select Case field.Kind
                Case WbsFieldKind.ProgressStatement '13.11.2017  EditContext = VOnly et DisplayContext = WBS_Tout 
                    Dim allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                             Qdv.CommonApi.WbsFieldAllowedContext.WbsAll)
                    ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)

                Case WbsFieldKind.NativeWbsField

                    Select Case field.NumericID
                        Case WbsNativeField.Type1, WbsNativeField.Guid
                            ' Type1 and Guid must be exactly WbsFormulas on both sides, and the
                            ' four cost and hours fields exactly WbsText. Any other native field
                            ' must be non-editable with WbsAll display.
                            Dim allowedContextsForType1_2 = Qdv.CommonApi.WbsFieldAllowedContext.WbsFormulas
                            Dim allowedContexts = New FieldAllowedContexts(allowedContextsForType1_2,
                                                 allowedContextsForType1_2)
                            ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)

                        Case WbsNativeField.CostOfLabor, WbsNativeField.CostOfNonLabor, WbsNativeField.TotalCost, WbsNativeField.Hours
                            Dim allowedContextsForWBSCOST = Qdv.CommonApi.WbsFieldAllowedContext.WbsText
                            Dim allowedContexts = New FieldAllowedContexts(allowedContextsForWBSCOST,
                                                 allowedContextsForWBSCOST)
                            ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)

                        Case Else
                            Dim allowedContextsForApiField = Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                            Dim allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                 allowedContextsForApiField)
                            ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)
                    End Select

                Case WbsFieldKind.Breakdown
                    ' The rule for a breakdown depends on the minute column it breaks down, read
                    ' from the master, so sub-fields share the master's rule.
                    Dim masterField = field.BreakdownInfo.GetMasterField()


                    If MinutesFields.ContainsKey(masterField.BreakdownInfo.MasterBreakdown.BreakdownMainField) Then
                        Dim colDef As ColumnDefiner = MinutesFields(masterField.BreakdownInfo.MasterBreakdown.BreakdownMainField)
                        Dim breakdownColDef As ColumnDefiner = colDef
                        ' The definer that gets tested is the one ProgressField names, when that
                        ' name exists in MinutesFields. The ProgressField emptiness tests below
                        ' still look at the original column.
                        If colDef.ProgressField <> "" AndAlso MinutesFields.ContainsKey(colDef.ProgressField) Then
                            breakdownColDef = MinutesFields(breakdownColDef.ProgressField)
                        End If

                        ' The first block handles columns that are not summed or that come from PL
                        ' detail. The second block runs regardless of the first, so one field can
                        ' be checked against two rules and collect errors from both.
                        ' alreadyValValid only decides whether the final default rule applies.
                        Dim alreadyValValid = False
                        If breakdownColDef.NeedsSum = False OrElse breakdownColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then

                            ' Columns with the AllowEntryDef flag of value 8, or
                            ' HAS_REFERENCE_IN_BOQ, other than WBS_MergingDate and not
                            ' progress-derived, get no context check from this block.
                            If ((breakdownColDef.AllowEntryDef And 8) <> 0 OrElse
                                 breakdownColDef.ColumnId = "HAS_REFERENCE_IN_BOQ") AndAlso
                                 breakdownColDef.ColumnId <> "WBS_MergingDate" AndAlso
                                 colDef.ProgressField = "" Then

                                alreadyValValid = True

                            ElseIf breakdownColDef.ReservedForSystem = False AndAlso
                                    breakdownColDef.AllowedInHeadersAndWBS AndAlso
                                    colDef.ProgressField = "" Then
                                'EditContext = WBS_Tout  DisplayContext = WBS_Tout
                                Dim allowedContextsForeEligibleHeaderAndWBSoFields =
                                    Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                                Dim allowedContexts = New FieldAllowedContexts(allowedContextsForeEligibleHeaderAndWBSoFields,
                                                                               allowedContextsForeEligibleHeaderAndWBSoFields)
                                ValidateAllowedContextsWithinRange(testedContexts, allowedContexts, valRes)
                                alreadyValValid = True


                            ElseIf breakdownColDef.WBSOrientedReturnField AndAlso
                                colDef.ProgressField = "" Then
                                'EditContext = NotAllowed DisplayContext = WBS_Tout
                                Dim allowedContextsForWBSOrientedReturnField =
                                    Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                                Dim allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                               allowedContextsForWBSOrientedReturnField)
                                ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)
                                alreadyValValid = True

                            End If
                        End If


                        ' A WBS source of DataBoQFreeCols means no check here. Otherwise WBS-table
                        ' columns and WBS_Level must be exactly (NotAllowed, WbsText), and
                        ' WBS-oriented return fields must stay within (NotAllowed, WbsAll).
                        ' Extended-minute or list-box columns must be exactly (NotAllowed,
                        ' Formula) when summed by Val, Min or Max, or by Sum with no breakdown-by
                        ' field.
                        If breakdownColDef.FromWhichTableWBS = FromWhichTableEnum.DataBoQFreeCols Then
                            alreadyValValid = True
                        Else
                            If breakdownColDef.FromWhichTable = FromWhichTableEnum.WBS OrElse
                       breakdownColDef.ColumnId = "WBS_Level" Then

                                Dim allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                      Qdv.CommonApi.WbsFieldAllowedContext.WbsText)
                                ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)
                                alreadyValValid = True

                            ElseIf breakdownColDef.WBSOrientedReturnField Then
                                'EditContext = NotAllowed DisplayContext = WBS_Tout
                                Dim allowedContextsForWBSOrientedReturnField =
                                    Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                                Dim allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                               allowedContextsForWBSOrientedReturnField)
                                ValidateAllowedContextsWithinRange(testedContexts, allowedContexts, valRes)
                                alreadyValValid = True

                            ElseIf breakdownColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse
                         breakdownColDef.FromWhichTable = FromWhichTableEnum.ListBox Then
                                If breakdownColDef.SumType = ColumnDefiner.ESumType.Val OrElse
                               breakdownColDef.SumType = ColumnDefiner.ESumType.Min OrElse
                            breakdownColDef.SumType = ColumnDefiner.ESumType.Max OrElse
                            (breakdownColDef.SumType = ColumnDefiner.ESumType.Sum AndAlso
                             String.IsNullOrEmpty(masterField.BreakdownInfo.MasterBreakdown.BreakdownByField)) Then
                                    Dim allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                  Qdv.CommonApi.WbsFieldAllowedContext.Formula)

                                    ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)
                                    alreadyValValid = True
                                End If
                            End If
                        End If

                        ' Nothing above matched, for example a column summed from another table:
                        ' the field must be non-editable and display exactly WbsAll.
                        If alreadyValValid = False Then
                            'EditContext = NotAllowed DisplayContext = WBS_Tout
                            Dim allowedContextsDefault = Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                            Dim allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                           allowedContextsDefault)
                            ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)
                        End If
                    End If


                Case WbsFieldKind.SpecialColumn

                    Dim defaultAllowedContexts = Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                    Dim allowedContexts As FieldAllowedContexts

                    ' Top-down, owner and merge-related special columns accept any contexts.
                    ' TaskInGantt must be WbsAll on both sides. The Gantt dates and duration must
                    ' be non-editable with WbsAll display. Language-specific description and unit
                    ' columns are pinned to WbsFormulas and WbsText. Any other mnemonic is
                    ' unchecked.
                    Select Case field.Mnemonic
                        Case "_TopDownHours", "_TopDownCostOfLabor", "_TopDownCostOfNonLabor", "_TopDownTotalCost"

                        Case "_Owner"

                        Case "_MergeId", "_MergingDate", "_MergingVersion", "_SourceFile", "_Document", "_Workbook", "_HasWBSVariables", "_VariablesWorkbook"

                        Case "TaskInGantt"
                            allowedContexts = New FieldAllowedContexts(defaultAllowedContexts,
                                             defaultAllowedContexts)
                            ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)

                        Case "Gantt_Duration", "Gantt_StartDate", "Gantt_EndDate"
                            allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                             defaultAllowedContexts)
                            ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)

                        Case Else
                            ' Receives the parsed language code, but only the column type is used
                            ' here.
                            Dim language = ""
                            Select Case GetMinuteSpecialLangColumnType(field.Mnemonic, language)
                                Case MinuteSpecialLangColumnType.DescriptionLanguage
                                    allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.WbsFormulas,
                                                     Qdv.CommonApi.WbsFieldAllowedContext.WbsFormulas)
                                    ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)

                                Case MinuteSpecialLangColumnType.UnitLanguage
                                    allowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.WbsText,
                                                     Qdv.CommonApi.WbsFieldAllowedContext.WbsText)
                                    ValidateAllowedContextsExact(testedContexts, allowedContexts, valRes)
                            End Select

                    End Select
            End Select

            Return valRes
        End Function
#End Region

#Region "Allowed context"
        ''' <summary>
        ''' Returns, per field kind, a pair whose sides are each either Wbs or NotAllowed. Free
        ''' columns get (Wbs, Wbs). Progress statements, native fields and unlisted kinds get
        ''' NotAllowed on both sides.
        ''' </summary>
        Public Function CanModifyFieldAllowedContexts(ByVal field As WbsField) As FieldAllowedContexts
            Dim wbsFormulaAllowedContext = Qdv.CommonApi.WbsFieldAllowedContext.Wbs
            Dim notAllowedContext = Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed

            Select Case field.Kind
                Case WbsFieldKind.FreeColumn
                    Return New FieldAllowedContexts(wbsFormulaAllowedContext, wbsFormulaAllowedContext)

                Case WbsFieldKind.ProgressStatement
                    Return New FieldAllowedContexts(notAllowedContext, notAllowedContext)

                Case WbsFieldKind.NativeWbsField
                    Return New FieldAllowedContexts(notAllowedContext, notAllowedContext)

                ' Breakdowns start from (NotAllowed, NotAllowed) and keep it when the master's
                ' main field is not a minute column. Later assignments win: a non-summed,
                ' non-progress WBS-oriented return field first gets (Wbs, Wbs). The second block
                ' then replaces that with (NotAllowed, Wbs), unless its WBS source is
                ' DataBoQFreeCols or it is a WBS-table or WBS_Level column. Columns matching only
                ' the header, WBS-table or summed-list branches keep the default.
                Case WbsFieldKind.Breakdown
                    Dim defaultContexts = New FieldAllowedContexts(notAllowedContext, notAllowedContext)

                    Dim masterField = field.BreakdownInfo.GetMasterField()


                    If MinutesFields.ContainsKey(masterField.BreakdownInfo.MasterBreakdown.BreakdownMainField) Then
                        Dim colDef As ColumnDefiner = MinutesFields(masterField.BreakdownInfo.MasterBreakdown.BreakdownMainField)
                        Dim breakdownColDef As ColumnDefiner = colDef
                        If colDef.ProgressField <> "" AndAlso MinutesFields.ContainsKey(colDef.ProgressField) Then
                            breakdownColDef = MinutesFields(breakdownColDef.ProgressField)
                        End If

                        Dim alreadyValValid = False
                        If breakdownColDef.NeedsSum = False OrElse breakdownColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then

                            If ((breakdownColDef.AllowEntryDef And 8) <> 0 OrElse breakdownColDef.ColumnId = "HAS_REFERENCE_IN_BOQ") AndAlso
                                breakdownColDef.ColumnId <> "WBS_MergingDate" AndAlso
                                colDef.ProgressField = "" Then

                                Dim allowedContexts = New FieldAllowedContexts(wbsFormulaAllowedContext, wbsFormulaAllowedContext)
                                defaultContexts = allowedContexts
                                alreadyValValid = True

                            ElseIf breakdownColDef.ReservedForSystem = False AndAlso
                                    breakdownColDef.AllowedInHeadersAndWBS AndAlso
                                    colDef.ProgressField = "" Then
                                alreadyValValid = True


                            ElseIf breakdownColDef.WBSOrientedReturnField AndAlso
                                colDef.ProgressField = "" Then
                                Dim allowedContexts = New FieldAllowedContexts(wbsFormulaAllowedContext, wbsFormulaAllowedContext)
                                defaultContexts = allowedContexts
                                alreadyValValid = True

                            End If
                        End If


                        If breakdownColDef.FromWhichTableWBS = FromWhichTableEnum.DataBoQFreeCols Then
                            alreadyValValid = True
                        Else
                            If breakdownColDef.FromWhichTable = FromWhichTableEnum.WBS OrElse breakdownColDef.ColumnId = "WBS_Level" Then

                                alreadyValValid = True

                            ElseIf breakdownColDef.WBSOrientedReturnField Then

                                ' Overwrites any (Wbs, Wbs) assigned to the same column in the
                                ' first block.
                                defaultContexts = New FieldAllowedContexts(notAllowedContext, wbsFormulaAllowedContext)
                                alreadyValValid = True

                            ElseIf breakdownColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse
                         breakdownColDef.FromWhichTable = FromWhichTableEnum.ListBox Then
                                If breakdownColDef.SumType = ColumnDefiner.ESumType.Val OrElse
                               breakdownColDef.SumType = ColumnDefiner.ESumType.Min OrElse
                            breakdownColDef.SumType = ColumnDefiner.ESumType.Max OrElse
                            (breakdownColDef.SumType = ColumnDefiner.ESumType.Sum AndAlso
                             String.IsNullOrEmpty(masterField.BreakdownInfo.MasterBreakdown.BreakdownByField)) Then
                                    alreadyValValid = True
                                End If
                            End If
                        End If

                    End If

                    Return defaultContexts

                ' Top-down, owner and merge columns, and any special mnemonic not listed, get
                ' (Wbs, Wbs). Gantt columns and the language-specific description and unit columns
                ' get NotAllowed on both sides.
                Case WbsFieldKind.SpecialColumn
                    Dim _editContext = wbsFormulaAllowedContext
                    Dim _displayContext = wbsFormulaAllowedContext

                    Select Case field.Mnemonic
                        Case "_TopDownHours", "_TopDownCostOfLabor", "_TopDownCostOfNonLabor", "_TopDownTotalCost"
                            Return New FieldAllowedContexts(_editContext, _displayContext)
                        Case "_Owner"
                            Return New FieldAllowedContexts(_editContext, _displayContext)

                        Case "_MergeId", "_MergingDate", "_MergingVersion", "_SourceFile", "_Document", "_Workbook", "_HasWBSVariables", "_VariablesWorkbook"
                            Return New FieldAllowedContexts(_editContext, _displayContext)

                        Case "TaskInGantt"
                            Return New FieldAllowedContexts(notAllowedContext, notAllowedContext)

                        Case "Gantt_Duration", "Gantt_StartDate", "Gantt_EndDate"
                            Return New FieldAllowedContexts(notAllowedContext, notAllowedContext)

                        Case Else
                            Dim language = ""
                            Select Case GetMinuteSpecialLangColumnType(field.Mnemonic, language)
                                Case MinuteSpecialLangColumnType.DescriptionLanguage
                                    Return New FieldAllowedContexts(notAllowedContext, notAllowedContext)

                                Case MinuteSpecialLangColumnType.UnitLanguage
                                    Return New FieldAllowedContexts(notAllowedContext, notAllowedContext)
                            End Select

                    End Select
                    Return New FieldAllowedContexts(wbsFormulaAllowedContext, wbsFormulaAllowedContext)

                Case Else
                    Return New FieldAllowedContexts(notAllowedContext, notAllowedContext)
            End Select
        End Function

        ''' <summary>
        ''' Returns the contexts a field of this kind starts with. Each branch either assigns
        ''' defaultAllowedContexts or returns directly. Anything that leaves it Nothing ends as
        ''' (NotAllowed, NotAllowed) at the bottom: a breakdown of a non-minute column, an unlisted
        ''' special mnemonic, or an unlisted kind.
        ''' </summary>
        Public Function GetDefaultFieldAllowedContexts(ByVal field As WbsField) As FieldAllowedContexts
            Dim defaultAllowedContexts As FieldAllowedContexts = Nothing
            Select Case field.Kind
                Case WbsFieldKind.FreeColumn
                    Const allowedContextsForFreeColumns =
                        Qdv.CommonApi.WbsFieldAllowedContext.Formula
                    defaultAllowedContexts = New FieldAllowedContexts(allowedContextsForFreeColumns,
                                                           allowedContextsForFreeColumns)

                Case WbsFieldKind.ProgressStatement
                    Const allowedContextsForProgressStatements =
                        Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                    defaultAllowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                           allowedContextsForProgressStatements)

                ' Type1 and Guid default to WbsAll on both sides, and the cost and hours fields to
                ' WbsText. Other native fields default to non-editable with WbsAll display.
                Case WbsFieldKind.NativeWbsField
                    Select Case field.NumericID
                        Case WbsNativeField.Type1, WbsNativeField.Guid
                            Const allowedContextsForType1_2 =
                                Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                            defaultAllowedContexts = New FieldAllowedContexts(allowedContextsForType1_2,
                                                                   allowedContextsForType1_2)

                        Case WbsNativeField.CostOfLabor, WbsNativeField.CostOfNonLabor, WbsNativeField.TotalCost, WbsNativeField.Hours
                            Const allowedContextsForWBSCOST =
                                Qdv.CommonApi.WbsFieldAllowedContext.WbsText
                            defaultAllowedContexts = New FieldAllowedContexts(allowedContextsForWBSCOST,
                                                                   allowedContextsForWBSCOST)

                        Case Else
                            Const allowedContextsForApiField =
                                Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                            defaultAllowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                   allowedContextsForApiField)
                    End Select

                ' Follows the same branch structure as the breakdown rule in
                ' ValidateFieldAllowedContexts, but each matching branch assigns a default, and a
                ' match in the second block overwrites one from the first. Example: take a
                ' non-summed, non-progress column that is only WBS-oriented in the first block,
                ' comes from the WBS table, and has no DataBoQFreeCols WBS source. It first gets
                ' (NotAllowed, WbsAll), then (NotAllowed, WbsText).
                Case WbsFieldKind.Breakdown
                    Dim masterField = field.BreakdownInfo.GetMasterField()


                    If MinutesFields.ContainsKey(masterField.BreakdownInfo.MasterBreakdown.BreakdownMainField) Then
                        Dim colDef As ColumnDefiner = MinutesFields(masterField.BreakdownInfo.MasterBreakdown.BreakdownMainField)
                        Dim breakdownColDef As ColumnDefiner = colDef
                        If colDef.ProgressField <> "" AndAlso MinutesFields.ContainsKey(colDef.ProgressField) Then
                            breakdownColDef = MinutesFields(breakdownColDef.ProgressField)
                        End If

                        Dim alreadyValValid = False
                        If breakdownColDef.NeedsSum = False OrElse breakdownColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then

                            If ((breakdownColDef.AllowEntryDef And 8) <> 0 OrElse
                                 breakdownColDef.ColumnId = "HAS_REFERENCE_IN_BOQ") AndAlso
                                 breakdownColDef.ColumnId <> "WBS_MergingDate" AndAlso
                                 colDef.ProgressField = "" Then

                                Const allowedContextsForeEligibleMinutesClauses =
                                    Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                                defaultAllowedContexts = New FieldAllowedContexts(allowedContextsForeEligibleMinutesClauses,
                                                        allowedContextsForeEligibleMinutesClauses)

                                alreadyValValid = True

                            ElseIf breakdownColDef.ReservedForSystem = False AndAlso
                                    breakdownColDef.AllowedInHeadersAndWBS AndAlso
                                    colDef.ProgressField = "" Then
                                'EditContext = WBS_Tout  DisplayContext = WBS_Tout
                                Const allowedContextsForeEligibleHeaderAndWBSoFields =
                                    Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                                defaultAllowedContexts = New FieldAllowedContexts(allowedContextsForeEligibleHeaderAndWBSoFields,
                                                                allowedContextsForeEligibleHeaderAndWBSoFields)
                                alreadyValValid = True


                            ElseIf breakdownColDef.WBSOrientedReturnField AndAlso
                                colDef.ProgressField = "" Then
                                'EditContext = NotAllowed DisplayContext = WBS_Tout
                                Const allowedContextsForWBSOrientedReturnField =
                                    Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                                defaultAllowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                                  allowedContextsForWBSOrientedReturnField)
                                alreadyValValid = True

                            End If
                        End If


                        ' A WBS source of DataBoQFreeCols overrides any first-block default and
                        ' gives WbsAll on both sides.
                        If breakdownColDef.FromWhichTableWBS = FromWhichTableEnum.DataBoQFreeCols Then
                            'EditContext = WBS_Tout  DisplayContext = WBS_Tout
                            Const allowedContextsForWBSCalculatedField =
                                Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                            defaultAllowedContexts = New FieldAllowedContexts(allowedContextsForWBSCalculatedField,
                                                                              allowedContextsForWBSCalculatedField)
                            alreadyValValid = True
                        Else
                            If breakdownColDef.FromWhichTable = FromWhichTableEnum.WBS OrElse
                       breakdownColDef.ColumnId = "WBS_Level" Then

                                Const allowedContextsForboqfields =
                                Qdv.CommonApi.WbsFieldAllowedContext.WbsText
                                defaultAllowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                                  allowedContextsForboqfields)
                                alreadyValValid = True

                            ElseIf breakdownColDef.WBSOrientedReturnField Then
                                'EditContext = NotAllowed DisplayContext = WBS_Tout
                                Const allowedContextsForboqfields =
                            Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                                defaultAllowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                                  allowedContextsForboqfields)
                                alreadyValValid = True

                            ElseIf breakdownColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse
                         breakdownColDef.FromWhichTable = FromWhichTableEnum.ListBox Then
                                ' Extended-minute and list-box columns summed by Val, Min or Max,
                                ' or by Sum when the master has no breakdown-by field, default to
                                ' non-editable with Formula display. Other sum types fall to the
                                ' final default.
                                If breakdownColDef.SumType = ColumnDefiner.ESumType.Val OrElse
                               breakdownColDef.SumType = ColumnDefiner.ESumType.Min OrElse
                            breakdownColDef.SumType = ColumnDefiner.ESumType.Max OrElse
                            (breakdownColDef.SumType = ColumnDefiner.ESumType.Sum AndAlso
                             String.IsNullOrEmpty(masterField.BreakdownInfo.MasterBreakdown.BreakdownByField)) Then
                                    Const allowedContextsForIntelligentFormula =
                                        Qdv.CommonApi.WbsFieldAllowedContext.Formula
                                    defaultAllowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                               allowedContextsForIntelligentFormula)
                                    alreadyValValid = True
                                End If
                            End If
                        End If

                        If alreadyValValid = False Then
                            'EditContext = NotAllowed DisplayContext = WBS_Tout
                            Const allowedContextsDefault =
                                Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                            defaultAllowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed,
                                                                                  allowedContextsDefault)
                        End If
                    End If


                ' Special columns use WbsAll except as follows: Gantt dates and duration are
                ' non-editable, description-language columns use WbsFormulas on both sides, and
                ' unit-language columns use WbsText on both sides.
                Case WbsFieldKind.SpecialColumn
                    Const defaultAllowedContext =
                        Qdv.CommonApi.WbsFieldAllowedContext.WbsAll
                    Const notAllowedContexts =
                        Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed

                    Dim _editContext = defaultAllowedContext
                    Dim _displayContext = defaultAllowedContext

                    Select Case field.Mnemonic
                        Case "_TopDownHours", "_TopDownCostOfLabor", "_TopDownCostOfNonLabor", "_TopDownTotalCost"
                            'EditContext = WBS_Tout  DisplayContext = WBS_Tout
                            Return New FieldAllowedContexts(_editContext, _displayContext)
                        Case "_Owner"
                            ' Passes the display value for both sides; both locals hold WbsAll, so
                            ' the result is (WbsAll, WbsAll).
                            Return New FieldAllowedContexts(_displayContext, _displayContext)

                        Case "_MergeId", "_MergingDate", "_MergingVersion", "_SourceFile", "_Document", "_Workbook", "_HasWBSVariables", "_VariablesWorkbook"
                            Return New FieldAllowedContexts(_editContext, _displayContext)

                        Case "TaskInGantt"
                            Return New FieldAllowedContexts(_displayContext, _displayContext)

                        Case "Gantt_Duration", "Gantt_StartDate", "Gantt_EndDate"
                            Return New FieldAllowedContexts(notAllowedContexts, _displayContext)

                        Case Else
                            Const minuteSpecialLangBg = Qdv.CommonApi.WbsFieldAllowedContext.WbsFormulas
                            Const minuteSpecialLangText = Qdv.CommonApi.WbsFieldAllowedContext.WbsText

                            Dim language = ""
                            Select Case GetMinuteSpecialLangColumnType(field.Mnemonic, language)
                                Case MinuteSpecialLangColumnType.DescriptionLanguage
                                    Return New FieldAllowedContexts(minuteSpecialLangBg, minuteSpecialLangBg)

                                Case MinuteSpecialLangColumnType.UnitLanguage
                                    Return New FieldAllowedContexts(minuteSpecialLangText, minuteSpecialLangText)
                            End Select

                    End Select

            End Select
            If defaultAllowedContexts Is Nothing Then
                defaultAllowedContexts = New FieldAllowedContexts(Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed, Qdv.CommonApi.WbsFieldAllowedContext.NotAllowed)
            End If
            Return defaultAllowedContexts
        End Function

#End Region

        ''' <summary>
        ''' Applies only the allowed-context rule to native fields. No errors exist yet when IsValid
        ''' is tested, so the context check always runs for a native field.
        ''' </summary>
        Private Function ValidateNativeField(ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As ValidationResult
            Dim valRes = New ValidationResult(field)
            If (field.Kind <> WbsFieldKind.NativeWbsField) Then Return valRes

            If valRes.IsValid Then
                valRes.AddErrorsFromResult(Me.ValidateFieldAllowedContexts(field))
            End If
            Return valRes
        End Function

        ''' <summary>
        ''' Mnemonic errors skip the context check. ValidateFieldAllowedContexts has no rule for
        ''' free columns, so only mnemonic errors can appear.
        ''' </summary>
        Private Function ValidateFreeField(ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As ValidationResult
            Dim valRes = New ValidationResult(field)
            If (field.Kind <> WbsFieldKind.FreeColumn) Then Return valRes

            valRes.AddErrorsFromResult(Me.ValidateMnemonic(field, availableFields))
            If valRes.IsValid Then
                valRes.AddErrorsFromResult(Me.ValidateFieldAllowedContexts(field))
            End If
            Return valRes
        End Function

        ''' <summary>
        ''' Same two stages as for free columns. A special column whose mnemonic is both unknown and
        ''' duplicated reports both mnemonic errors and skips the context check.
        ''' </summary>
        Private Function ValidateSpecialField(ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As ValidationResult
            Dim valRes = New ValidationResult(field)
            If (field.Kind <> WbsFieldKind.SpecialColumn) Then Return valRes

            valRes.AddErrorsFromResult(Me.ValidateMnemonic(field, availableFields))
            If valRes.IsValid Then
                valRes.AddErrorsFromResult(Me.ValidateFieldAllowedContexts(field))
            End If
            Return valRes
        End Function

#Region "additional method added to deal with new specific language special field"

        Friend Enum MinuteSpecialLangColumnType
            None = 0
            DescriptionLanguage = 1 'Column with a specific "description language"
            UnitLanguage = 2 'Column with a specific "unit language"
        End Enum

        ''' <summary>
        ''' Recognises language-specific minute columns. Anything from the first '$' on is dropped.
        ''' Then an upper-case prefix DESCRIPTION_ or UNIT_ selects the type, and the remainder
        ''' becomes Language. The remainder must be 2 characters, or 5 with '_' as the third
        ''' character, which becomes '-'. Examples: 'UNIT_DE' gives UnitLanguage and 'DE';
        ''' 'DESCRIPTION_EN_US$1' gives DescriptionLanguage and 'EN-US'; 'DESCRIPTION_FRA' gives
        ''' None.
        ''' </summary>
        Friend Shared Function GetMinuteSpecialLangColumnType(ByVal Mnemonic As String, ByRef Language As String) As MinuteSpecialLangColumnType

            If Mnemonic IsNot Nothing AndAlso Mnemonic.Contains("$") Then Mnemonic = Mnemonic.Substring(0, Mnemonic.IndexOf("$"))

            Dim colType As MinuteSpecialLangColumnType = MinuteSpecialLangColumnType.None

            ' A Nothing mnemonic compares equal to "" in Visual Basic, so it skips the prefix
            ' tests and leaves Language as it was passed in.
            If Mnemonic <> "" Then
                If Mnemonic.StartsWith("Description".ToUpper & "_") Then
                    colType = MinuteSpecialLangColumnType.DescriptionLanguage
                    Language = Mnemonic.Replace("Description".ToUpper & "_", "")
                ElseIf Mnemonic.StartsWith("Unit".ToUpper & "_") Then
                    colType = MinuteSpecialLangColumnType.UnitLanguage
                    Language = Mnemonic.Replace("Unit".ToUpper & "_", "")
                End If
            End If

            ' The length test runs even when no prefix matched. colType is then None, so a
            ' 2-character Language passed in still yields None.
            If Language Is Nothing Then Language = ""
            Select Case Language.Length
                Case 2
                    Return colType
                Case 5
                    ' Only the third character is tested; Replace then turns every underscore into
                    ' '-'.
                    If Language.Substring(2, 1) = "_" Then
                        Language = Language.Replace("_", "-")
                        Return colType
                    Else
                        Return MinuteSpecialLangColumnType.None
                    End If
                Case Else
                    Return MinuteSpecialLangColumnType.None
            End Select

        End Function
#End Region


        ''' <summary>
        ''' Unlike the other per-kind routines, mnemonic errors do not stop the statement-number and
        ''' progress-field checks, so several errors can be reported together. The context check
        ''' runs only when none were found.
        ''' </summary>
        Private Function ValidateProgressField(ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As ValidationResult
            Dim valRes = New ValidationResult(field)
            If (field.Kind <> WbsFieldKind.ProgressStatement) Then Return valRes

            valRes.AddErrorsFromResult(Me.ValidateMnemonic(field, availableFields))

            ' The allowed statement numbers are 1 and -20 to -1. So -20 and -1 pass; 0 and 2 fail
            ' the range and are not 1; -21 fails. The number itself is the error Data.
            If field.ProgressStatement < -20 OrElse
                field.ProgressStatement > -1 Then
                If field.ProgressStatement <> 1 Then
                    valRes.AddError($"The progress statement number has invalid value {field.ProgressStatement}. The allowed values are 1 and a number from the range -20 to -1.",
                                    Qdv.CommonApi.WbsFieldValidationErrorKind.InvalidProgressStatement, field.ProgressStatement)
                End If
            End If

            If String.IsNullOrEmpty(field.ProgressField) Then
                valRes.AddError($"The progress field is not specified.",
                                Qdv.CommonApi.WbsFieldValidationErrorKind.ProgressFieldIsUndefined)

            Else
                Dim allowedProgFields = Me.GetValidProgressFields(availableFields)
                ' The target must be the mnemonic of a field returned by GetValidProgressFields.
                ' It therefore cannot be another progress statement or a field for which
                ' IsFieldAvailableToAdmin returns False.
                If allowedProgFields.FirstOrDefault(Function(fld) fld.Mnemonic = field.ProgressField) Is Nothing Then
                    valRes.AddError($"The progress field {field.ProgressField} points to a non existing or invalid field.",
                                Qdv.CommonApi.WbsFieldValidationErrorKind.ProgressFieldFieldPoinsToNonExistingField,
                                field.NumericID,
                                field.ProgressField)
                End If
            End If

            If valRes.IsValid Then
                valRes.AddErrorsFromResult(Me.ValidateFieldAllowedContexts(field))
            End If
            Return valRes
        End Function

        ''' <summary>
        ''' Keeps, in input order, the fields the repository reports as available to the
        ''' administrator, dropping progress statements.
        ''' </summary>
        Public Function GetValidProgressFields(ByVal wbsFields As IEnumerable(Of WbsField)) As IEnumerable(Of WbsField)
            Dim progressFields As New List(Of WbsField)
            For Each fld In wbsFields
                If Me.fieldsRepository.IsFieldAvailableToAdmin(fld) Then
                    If fld.Kind <> WbsFieldKind.ProgressStatement Then
                        progressFields.Add(fld)
                    End If
                End If
            Next
            Return progressFields
        End Function

        ''' <summary>
        ''' Checks the mnemonic, then the breakdown definition, then contexts, stopping at the first
        ''' stage with errors. Sub-fields stop after the mnemonic, because their breakdown is
        ''' checked through the master. The breakdown stage replaces valRes with a result owned by
        ''' the master field, so errors without an explicit ID carry the master's NumericID.
        ''' </summary>
        Private Function ValidateBreakdownField(ByVal field As WbsField, ByVal availableFields As IEnumerable(Of WbsField)) As ValidationResult
            Dim valRes = New ValidationResult(field)
            If (field.Kind <> WbsFieldKind.Breakdown) Then Return valRes

            valRes.AddErrorsFromResult(Me.ValidateMnemonic(field, availableFields))
            If valRes.IsValid = False Then Return valRes

            If (field.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownSubfield) Then Return valRes 'substfields have already been validated through the master breakdown field
            valRes = Me.ValidateBreakdownInfo(field.BreakdownInfo)
            If valRes.IsValid = False Then Return valRes

            If valRes.IsValid Then
                valRes.AddErrorsFromResult(Me.ValidateFieldAllowedContexts(field))
            End If
            Return valRes
        End Function

        ''' <summary>
        ''' Checks the master breakdown definition in order: main field, breakdown-by field and its
        ''' currency restrictions, discrete values, then the UseUnit and ShowTotals options. Most
        ''' failures return at once. All invalid discrete values are listed, and the
        ''' UseUnit/ShowTotals error is added at the end.
        ''' </summary>
        Private Function ValidateBreakdownInfo(ByVal breakdownInfo As WbsFieldBreakdownInfo) As ValidationResult
            If (breakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownSubfield) Then Return New ValidationResult(breakdownInfo.GetMasterField()) 'skip validation of BreakdownFields if this is sub field (part of a multicolumn breakdown) - a mutlicolumn breakdown must be validated with its master field
            Dim valRes = New ValidationResult(breakdownInfo.GetMasterField())

            Dim bmField As String = breakdownInfo.MasterBreakdown.BreakdownMainField
            ' A missing main field ends the check, since every later step reads it.
            If String.IsNullOrEmpty(bmField) Then
                valRes.AddError($"The BreakdownMainField is not defined.",
                                Qdv.CommonApi.WbsFieldValidationErrorKind.BmfieldIsNotDefined)
                Return valRes
            End If
            ' The eligibility map is rebuilt from MinutesFields on every call. The main field must
            ' be one of its keys, which include the GroupSellingTotalPrice entry that map adds.
            If Me.GetValidBreakdownMainFields.ContainsKey(bmField) = False Then
                valRes.AddError($"The BreakdownMainField points to a non existing field: {bmField}",
                                Qdv.CommonApi.WbsFieldValidationErrorKind.BmfieldPointsToNonExistingField,
                                bmField)
                Return valRes
            End If

            Dim bbField As String = breakdownInfo.MasterBreakdown.BreakdownByField
            ' An empty breakdown-by field is accepted, but then no discrete values may be given,
            ' as checked below.
            If String.IsNullOrEmpty(bbField) = False Then
                If Me.GetValidBreakdownByFields.ContainsKey(bbField) = False Then
                    valRes.AddError($"The BreakdownByField points to a non existing field: {bbField}",
                                    Qdv.CommonApi.WbsFieldValidationErrorKind.BbfieldPointsToNonExistingField,
                                    bbField)
                    Return valRes
                Else
                    ' A breakdown-by key ending in '#' is added only for currency hard columns by
                    ' GetValidBreakdownByFields. A main field that is a non-currency minute column
                    ' then needs an extended-minute, list-box or DataBoQFreeCols source.
                    If bbField.EndsWith("#") Then
                        If Me.MinutesFields.ContainsKey(bmField) Then
                            Dim bmColDef = Me.MinutesFields(bmField)
                            If bmColDef.IsCurrencyField = False Then
                                Select Case bmColDef.FromWhichTable
                                    Case FromWhichTableEnum.DataMinutesExtended, FromWhichTableEnum.ListBox, FromWhichTableEnum.DataBoQFreeCols
                                        'OK, this is allowed
                                    Case Else
                                        valRes.AddError($"The breakdown with a native currency field is not possible for the field '{bmField}', which is not a currency field.",
                                                        Qdv.CommonApi.WbsFieldValidationErrorKind.CurrencyFieldNotAllowedBecauseMinuteIsNotCurrency,
                                                        bmField)
                                        Return valRes

                                End Select
                            End If
                        End If

                        ' Checked for any '#' breakdown-by field, whether or not the main field is
                        ' a minute column.
                        If breakdownInfo.MasterBreakdown.ShowMultipleFields Then
                            valRes.AddError($"Cannot show multiple columns for a native currency.",
                                            Qdv.CommonApi.WbsFieldValidationErrorKind.CannotKeepMultiColumnWithNativeCurrency)
                            Return valRes
                        End If

                    End If
                End If
            End If

            ' One value per sub-field of the master breakdown, duplicates kept.
            Dim discreteValues As List(Of String) = (From bb In breakdownInfo.MasterBreakdown.BreakdownByDiscreteValues Select bb.BreakdownInfo.DiscreteValue.Value).ToList


            If String.IsNullOrEmpty(bbField) = False Then
                If discreteValues.Count = 0 Then
                    valRes.AddError($"At least 1 discrete value must be specified.",
                                    Qdv.CommonApi.WbsFieldValidationErrorKind.NoSpecifiedDiscreteValue)
                    Return valRes
                End If

                ' Allowed values come from the overhead workbook or the list-box data of the
                ' breakdown-by column. List.Contains uses default string equality, so matching is
                ' exact and case-sensitive. Each bad value yields an error whose Data is
                ' 'field+value', so field Kind with value X gives 'Kind+X'.
                Dim allowedValues As List(Of String) = Me.GetValidDiscreteValuesForBreakdownByField(bbField).ToList
                For Each discVal In discreteValues
                    If allowedValues.Contains(discVal) = False Then
                        valRes.AddError($"The '{discVal}' is not a valid breakdown value for the '{bbField}' field.",
                                        Qdv.CommonApi.WbsFieldValidationErrorKind.InvalidDiscreteValue,
                                        String.Format("{0}+{1}", bbField, discVal))

                    End If
                Next

            Else
                If discreteValues.Count > 0 Then
                    valRes.AddError($"No discrete value may be specified if there's no BreakdownByField.",
                                    Qdv.CommonApi.WbsFieldValidationErrorKind.DiscreteValuesSpecifiedForNullBBfield)
                    Return valRes
                End If
            End If

            ' UseUnit and ShowTotals exclude each other. Either one alone needs a main field that
            ' IsAllowedShowTotalsAndUseUnit accepts.
            If breakdownInfo.UseUnit AndAlso breakdownInfo.ShowTotals Then
                valRes.AddError($"The UseUnit and ShowTotals cannot be set to True at the same time.",
                                Qdv.CommonApi.WbsFieldValidationErrorKind.ShowTotalsAndUseUnitAreBothSetToTrue)
            ElseIf (breakdownInfo.UseUnit OrElse breakdownInfo.ShowTotals) AndAlso Not Me.IsAllowedShowTotalsAndUseUnit(bmField) Then
                valRes.AddError($"The UseUnit and ShowTotals cannot be set for the field '{bmField}', which has no sums.",
                                Qdv.CommonApi.WbsFieldValidationErrorKind.ShowTotalsAndUseUnitNotAllowedForBmfield,
                                bmField)
            End If

            Return valRes
        End Function
        ''' <summary>
        ''' Builds the breakdown main-field candidates keyed by ColumnId, scanning every minute
        ''' column. Every eligibility branch also requires an empty ProgressField on the original
        ''' column, so progress-derived columns never qualify, and for each eligible column the
        ''' resolved definer is the column itself. The first definer seen for a key is kept.
        ''' </summary>
        Public Function GetValidBreakdownMainFields() As IDictionary(Of String, ColumnDefiner)
            Dim bmfields As New Dictionary(Of String, ColumnDefiner)
            For Each colDef In Me.MinutesFields.Values
                Dim bmColDef = colDef
                If colDef.ProgressField <> "" AndAlso Me.MinutesFields.ContainsKey(colDef.ProgressField) Then
                    bmColDef = Me.MinutesFields(colDef.ProgressField)
                End If

                If bmColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                    Continue For
                End If

                Dim eligible = False

                'MO impossible because only OV can be the initial field 

                If (bmColDef.ReservedForSystem = False AndAlso
                    bmColDef.Allowed = 1 AndAlso
                    bmColDef.Visible = 1 AndAlso
                    bmColDef.NeedsSum) AndAlso
                    colDef.ProgressField = "" Then
                    'EditContext = WBS_Tout  DisplayContext = WBS_Tout
                    eligible = True
                    ' A LineSellingTotalPrice column also adds a GroupSellingTotalPrice key mapped
                    ' to the same definer, so that name can be chosen as a main field.
                    If bmColDef.ColumnId = "LineSellingTotalPrice" AndAlso bmfields.ContainsKey("GroupSellingTotalPrice") = False Then
                        bmfields.Add("GroupSellingTotalPrice", colDef)
                    End If


                ElseIf ((bmColDef.AllowEntryDef And 8) <> 0 OrElse bmColDef.ColumnId = "HAS_REFERENCE_IN_BOQ") AndAlso
                    bmColDef.ColumnId <> "WBS_MergingDate" AndAlso
                    colDef.ProgressField = "" Then

                    'For HAS_REFERENCE_IN_BOQ we don't care if progressstatement is -1
                    eligible = True

                ElseIf bmColDef.ReservedForSystem = False AndAlso
                   bmColDef.AllowedInHeadersAndWBS AndAlso
                   colDef.ProgressField = "" Then
                    'EditContext = WBS_Tout  DisplayContext = WBS_Tout
                    eligible = True

                ElseIf bmColDef.WBSOrientedReturnField AndAlso
                   colDef.ProgressField = "" Then
                    'EditContext = NotAllowed DisplayContext = WBS_Tout
                    eligible = True

                ElseIf (colDef.ProgressField = "") Then
                    ' Among non-progress columns matching none of the flag rules, only these WBS_
                    ' system columns qualify.
                    Select Case bmColDef.ColumnId
                        Case "WBS_InternalQuantity", "WBS_InternalQuantityOptions", "WBS_IsOption", "WBS_HexIndex", "WBS_Level",
                             "WBS_IsAMinute", "WBS_ByTotal"
                            eligible = True

                    End Select

                End If

                ' QuantityInMinutes and QuantityInOptions stay out even when otherwise eligible.
                If eligible = True Then
                    Select Case bmColDef.ColumnId
                        Case "QuantityInMinutes", "QuantityInOptions"
                            'these fields cannot be added due to complex updates logic

                        Case Else
                            If bmfields.ContainsKey(colDef.ColumnId) = False Then
                                bmfields.Add(colDef.ColumnId, colDef)
                            End If
                    End Select
                End If

            Next

            Return bmfields
        End Function

        ''' <summary>
        ''' Builds the breakdown-by candidates; only non-progress columns with ProgressLevel 0
        ''' qualify. Kind ID columns, text list boxes that are allowed and accept entry, and
        ''' tree-structure columns with an empty Comment are keyed by ColumnId. Currency columns are
        ''' added twice, plain and with a '#' suffix; ValidateBreakdownInfo gives the '#' key extra
        ''' restrictions.
        ''' </summary>
        Public Function GetValidBreakdownByFields() As IDictionary(Of String, ColumnDefiner)
            Dim bbFields As New Dictionary(Of String, ColumnDefiner)

            For Each colDef In Me.MinutesFields.Values

                Dim bmColDef = colDef
                If colDef.ProgressField <> "" AndAlso Me.MinutesFields.ContainsKey(colDef.ProgressField) Then
                    bmColDef = Me.MinutesFields(colDef.ProgressField)
                End If

                Dim eligible = False

                ' PL-detail columns, judged on the resolved definer, are never breakdown-by
                ' candidates.
                If bmColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                    Continue For
                End If

                If colDef.ProgressField = "" AndAlso colDef.ProgressLevel = 0 Then
                    'OV (ProgressStatement=0) uniquement   MO = impossible because only OV can be the initial field 
                    If (bmColDef.HardColumnName = "MaterialKindID") Or (bmColDef.HardColumnName = "TimeKindID") Or (bmColDef.HardColumnName = "PlannerKindID") Then

                        Dim nomCol = colDef.ColumnId
                        If bbFields.ContainsKey(nomCol) = False Then
                            bbFields.Add(nomCol, colDef)
                        End If

                    ElseIf (bmColDef.HardColumnName = "CurrencyMT") Or (bmColDef.HardColumnName = "CurrencyOfForcedPrice") Or
                           (bmColDef.HardColumnName = "CurrencyOfForcedPriceMT") Or (bmColDef.HardColumnName = "CurrencyOfForcedPriceWF") Or
                           (bmColDef.HardColumnName = "CurrencyWF") Or (bmColDef.HardColumnName = "CurrencyPL") Then
                        Dim nomCol = colDef.ColumnId
                        If bbFields.ContainsKey(nomCol) = False Then bbFields.Add(nomCol, colDef)
                        nomCol = colDef.ColumnId & "#"
                        If bbFields.ContainsKey(nomCol) = False Then bbFields.Add(nomCol, colDef)


                    ElseIf (((bmColDef.ListBox >= 1) And (bmColDef.FieldFormat = Qdv.CommonApi.FieldFormat.Text) And (bmColDef.Allowed = 1)) AndAlso bmColDef.AllowEntryInt) OrElse
                           ((bmColDef.TreeStructure = 2) AndAlso (bmColDef.Comment = "")) Then
                        Dim nomCol = colDef.ColumnId
                        If bbFields.ContainsKey(nomCol) = False Then bbFields.Add(nomCol, colDef)
                    End If
                End If
            Next

            Return bbFields

        End Function

        ''' <summary>
        ''' Lists the values a breakdown-by column can take, for checking discrete values. A
        ''' trailing '#' is stripped first, so 'X#' and 'X' share one list. The plain key must be in
        ''' MinutesFields, or the indexer throws KeyNotFoundException. The first matching test picks
        ''' the source: kind IDs, single list box, multi list box, tree structure, then currency.
        ''' </summary>
        Public Function GetValidDiscreteValuesForBreakdownByField(ByVal breakdownByField As String) As IEnumerable(Of String)

            Dim listeValeursDiscretes As IList(Of String) = New List(Of String)

            Dim bbField = breakdownByField.TrimEnd("#"c)
            Dim colDef As ColumnDefiner = Me.MinutesFields(bbField)

            Dim OverheadWorkbook As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook

            ' Overhead sheets are matched on their IV3 and IV4 cell texts. Column 0 of the data
            ' rows supplies the values, starting at row index 11 and spanning GetNbOfRows rows,
            ' skipping header rows and duplicates. Kind ID columns compare IV4 with SetOfFields.
            If (colDef.HardColumnName = "MaterialKindID") Or (colDef.HardColumnName = "TimeKindID") Or (colDef.HardColumnName = "PlannerKindID") Then
                For Each OverheadWorksheet As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets

                    If (OverheadWorksheet.Cells("IV3").Text <> "TEMPLATE") And (OverheadWorksheet.Cells("IV4").Text = colDef.SetOfFields) Then

                        Dim max As Integer = estimate.GetNbOfRows(OverheadWorksheet)
                        For Y = 11 To 11 + max - 1
                            If estimate.RowIsAHeaderRow(OverheadWorksheet, Y) = False Then
                                If listeValeursDiscretes.Contains(OverheadWorksheet.Cells(Y, 0).Text) = False Then
                                    listeValeursDiscretes.Add(OverheadWorksheet.Cells(Y, 0).Text)
                                End If
                            End If
                        Next
                    End If
                Next
            ElseIf colDef.ListBox = 1 Then

                'NOTE : no need to sort the list 06.05.2010
                Dim listeReferences As List(Of String) = colDef.ListBoxData.Split("|"c).ToList()
                ' ListBoxData is split on '|' and adapted by Common.AdaptListWithUnits before use.
                ' The [FreeInput] entry and duplicates are left out.
                Common.AdaptListWithUnits(listeReferences)
                For Each lbx In listeReferences
                    If lbx <> "[FreeInput]" AndAlso listeValeursDiscretes.Contains(lbx) = False Then
                        listeValeursDiscretes.Add(lbx)
                    End If
                Next

            ElseIf colDef.ListBox >= 2 Then

                ' Columns with ListBox 2 or more read overhead sheets whose IV4 equals this
                ' ColumnId, in the same way as kind IDs.
                For Each OverheadWorksheet As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
                    If (OverheadWorksheet.Cells("IV3").Text <> "TEMPLATE") And (OverheadWorksheet.Cells("IV4").Text = colDef.ColumnId) Then

                        Dim max As Integer = estimate.GetNbOfRows(OverheadWorksheet)
                        For Y = 11 To 11 + max - 1
                            If estimate.RowIsAHeaderRow(OverheadWorksheet, Y) = False Then
                                If listeValeursDiscretes.Contains(OverheadWorksheet.Cells(Y, 0).Text) = False Then
                                    listeValeursDiscretes.Add(OverheadWorksheet.Cells(Y, 0).Text)
                                End If
                            End If
                        Next
                    End If
                Next

            ElseIf colDef.TreeStructure = 2 Then

                ' The tree level is the last character of ColumnId, so a ColumnId ending in 3
                ' keeps rows at outline level 3; CInt throws if that character is not a digit.
                ' Each matching sheet first adds an empty value. Rows are filtered by outline
                ' level instead of by the header test.
                Dim level = CInt(colDef.ColumnId.Substring(colDef.ColumnId.Length - 1, 1))

                For Each OverheadWorksheet As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
                    If (OverheadWorksheet.Cells("IV3").Text <> "TEMPLATE") And (OverheadWorksheet.Cells("IV4").Text = colDef.HardColumnName) Then
                        Dim max As Integer = estimate.GetNbOfRows(OverheadWorksheet)
                        listeValeursDiscretes.Add("")
                        For Y = 11 To 11 + max - 1
                            If (OverheadWorksheet.Cells(Y, 0).EntireRow.OutlineLevel = level) AndAlso
                                    listeValeursDiscretes.Contains(OverheadWorksheet.Cells(Y, 0).Text) = False Then
                                listeValeursDiscretes.Add(OverheadWorksheet.Cells(Y, 0).Text)
                            End If
                        Next
                    End If
                Next

            ElseIf (colDef.HardColumnName = "CurrencyMT") Or   'Currency Field
               (colDef.HardColumnName = "CurrencyWF") Or
               (colDef.HardColumnName = "CurrencyOfForcedPrice") Or
               (colDef.HardColumnName = "CurrencyOfForcedPriceMT") Or
               (colDef.HardColumnName = "CurrencyOfForcedPriceWF") Or
               (colDef.HardColumnName = "CurrencyPL") Then

                ' Currency columns take the sorted currency list, which contains an empty entry
                ' when a currency sheet exists.
                listeValeursDiscretes = Me.GetCurrencyList(OverheadWorkbook)

            End If

            Return listeValeursDiscretes

        End Function

        ''' <summary>
        ''' Collects the non-empty column-0 values of every sheet whose IV2 text is CURRENCIES, from
        ''' row index 11 over GetNbOfRows rows, then adds one empty entry and sorts. With several
        ''' such sheets the values accumulate and duplicates are kept. With none, the list is empty
        ''' and has no empty entry.
        ''' </summary>
        Private Function GetCurrencyList(ByVal OverheadWorkbook As SpreadsheetGear.IWorkbook) As IList(Of String)
            Dim listCurr As List(Of String) = New List(Of String)
            For Each OverheadWorksheet As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
                Dim SheetCode As String
                SheetCode = OverheadWorksheet.Cells("IV2").Text
                If SheetCode = "CURRENCIES" Then
                    'OK, c'est la feuille des devises
                    Dim max As Integer = estimate.GetNbOfRows(OverheadWorksheet)

                    For row = 11 To 11 + max - 1
                        Dim strcurr As String = OverheadWorksheet.Cells(row, 0).Text

                        'NOTE 15.06.2011
                        If strcurr <> "" Then
                            listCurr.Add(strcurr)
                        End If
                    Next

                    'NOTE 15.06.2011
                    If listCurr.Contains("") = False Then listCurr.Add("")

                    'NOTE : we want the list to be always sorted !
                    listCurr.Sort()

                End If
            Next
            Return listCurr
        End Function

        ''' <summary>
        ''' True only when the main field is a minute column whose resolved definer (the
        ''' ProgressField target, when one exists) needs a sum and does not come from the PL detail
        ''' table. Blank or unknown names give False.
        ''' </summary>
        Public Function IsAllowedShowTotalsAndUseUnit(ByVal breakdownMainField As String) As Boolean
            If String.IsNullOrEmpty(breakdownMainField) Then Return False

            If Me.MinutesFields.ContainsKey(breakdownMainField) Then
                Dim colDef = Me.MinutesFields(breakdownMainField)
                Dim bmFieldColDef = colDef
                If colDef.ProgressField <> "" AndAlso Me.MinutesFields.ContainsKey(colDef.ProgressField) Then
                    bmFieldColDef = Me.MinutesFields(colDef.ProgressField)
                End If
                If bmFieldColDef.NeedsSum AndAlso
              bmFieldColDef.FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Same test as IsAllowedShowTotalsAndUseUnit, except that a resolved column whose ColumnId
        ''' is GroupSellingTotalPrice is refused.
        ''' </summary>
        Public Function IsAllowedBreakdownByField(ByVal breakdownMainField As String) As Boolean
            If String.IsNullOrEmpty(breakdownMainField) Then Return False

            If Me.MinutesFields.ContainsKey(breakdownMainField) Then
                Dim colDef = Me.MinutesFields(breakdownMainField)
                Dim bmFieldColDef = colDef
                If colDef.ProgressField <> "" AndAlso Me.MinutesFields.ContainsKey(colDef.ProgressField) Then
                    bmFieldColDef = Me.MinutesFields(colDef.ProgressField)
                End If
                If bmFieldColDef.NeedsSum AndAlso
              bmFieldColDef.FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail Then
                    Return (bmFieldColDef.ColumnId = "GroupSellingTotalPrice") = False
                End If
            End If
            Return False
        End Function
#End Region

    End Class

End Namespace
