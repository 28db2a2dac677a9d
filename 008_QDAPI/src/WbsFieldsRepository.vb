Imports System.Data.Common
Imports System.Data.SQLite
Imports Qdv.CommonApi
Imports Qdv.UserApi

Namespace QDAPI
  ''' <summary>
  ''' Subscribes to the owner estimate's EstimateChanged event in the constructor, so Dispose must
  ''' be called to detach that handler and to close the cached formula-evaluation workbook.
  ''' </summary>
  Public Class WbsFieldsRepository
    Implements IDisposable

    ''' <summary>
    ''' In-memory view of the admin-or-current-user field set. Reload assigns a brand new
    ''' dictionary, so a Values collection or WbsField objects obtained before a reload belong to
    ''' the previous set and are no longer the instances stored here.
    ''' </summary>
    Private fields As IDictionary(Of Integer, WbsField) = New Dictionary(Of Integer, WbsField)
    ''' <summary>
    ''' Every ID handed out by GenerateUniqueNumericID is appended here, so a later call steps past
    ''' it even when the field that got it was never added to the repository.
    ''' </summary>
    Private allocatedTmpNumericIds As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' The value given here is replaced in the constructor by WhichVersion;
    ''' QdvEditionAllowsDefineFields only compares its integer value with 30.
    ''' </summary>
    Private ReadOnly Edition As LorsaTro.Common.LicenseVersion.QDV7Versions = CType(10, LorsaTro.Common.LicenseVersion.QDV7Versions)

    '' This object knows the map of available minutes fields and their configurations depending on the active
    '' estimate type (Eg. the column name for the WBS breakdown by field)
    '' The definition of WBS breakdown fields refers to this information.
    Private _Estimate As Estimate
    ''' <summary>
    ''' The owner estimate passed to the constructor; every SQL command, reader, transaction, user
    ''' profile lookup and workbook access in this class goes through it.
    ''' </summary>
    Friend ReadOnly Property Estimate As Estimate
      Get
        Return _Estimate
      End Get
    End Property

    Private _MinutesFields As Dictionary(Of String, ColumnDefiner) = Nothing
    ''' <summary>
    ''' Lazily built map from minutes column mnemonic to its ColumnDefiner. It is set back to
    ''' Nothing by EstimateChanged on a schema change and by UpdateWithChangedMnemonics, and the
    ''' next read rebuilds it; GetFieldAlternateKind and SetFieldDefaultNameAndSubheader look up
    ''' breakdown main fields and by-fields in it.
    ''' </summary>
    Friend ReadOnly Property MinutesFields As Dictionary(Of String, ColumnDefiner)
      Get
        If Me._MinutesFields Is Nothing Then
          ' Built from the estimate's Minutes view; the map object is kept until invalidated, so
          ' columns added to the schema by other means are not seen until then.
          Me._MinutesFields = Me.Estimate.GetColumnDefinitionMap(Estimate.View.Minutes, True, "")
        End If
        Return Me._MinutesFields
      End Get
    End Property

    '' This object is responsible for validation of field definitions
    Private _Validator As WbsFieldValidator = New WbsFieldValidator(Me)
    ''' <summary>
    ''' The Enabled flag of this validator is also a switch for this class: with it off, AddField
    ''' skips the permission and edition checks and both AddField and UpdateField skip Validate,
    ''' while AddField still calls ValidateFieldsCount. Import, load and repair paths turn it off
    ''' and put back the previous value in Finally.
    ''' </summary>
    Public ReadOnly Property Validator As WbsFieldValidator
      Get
        Return Me._Validator
      End Get
    End Property

    ''' <summary>
    ''' Initialization of the repo state through accessing the DB is
    ''' delayed until it is really used (to reduce app startup time)
    ''' </summary>
    Private _IsInitializationPending As Boolean = False
    ''' <summary>
    ''' True only while Initialize runs, since Initialize saves the prior value and restores it on
    ''' exit.
    ''' </summary>
    Public ReadOnly Property IsInitializationPending As Boolean
      Get
        Return Me._IsInitializationPending
      End Get
    End Property

    ''' <summary>
    ''' Keeps the estimate reference and hooks the schema-change event; the estimate then holds a
    ''' reference to this repository until Dispose removes the handler.
    ''' </summary>
    Friend Sub New(ownerEstimate As Estimate)
      Me._Estimate = ownerEstimate
      ' The edition is captured once at construction, so later edition changes are not seen by
      ' QdvEditionAllowsDefineFields.
      Me.Edition = LorsaTro.Common.LicenseVersion.WhichVersion
      AddHandler ownerEstimate.EstimateChanged, AddressOf EstimateChanged
    End Sub

    '' This is called by the estimate object before use of WBS fields
    Friend Sub Initialize()
      ' The prior flag value is saved so that a nested or repeated call restores exactly what was
      ' there, even when Reload or the import throws.
      Dim origIsInitializationPending As Boolean = Me.IsInitializationPending

      Try
        Me._IsInitializationPending = True
        ' Reload reads definitions and formatting for the current profile (admin rows alone when
        ' the profile is Admin or absent).
        Me.Reload()
        '' Performing the first load from DB should not trigger WBS repaint
        Me.ResetChangesScheduledForWbsRepaint()
        ' An empty dictionary here means either no rows in WbsFieldsDefinition or a read that
        ' failed, because LoadFieldsFromDB swallows read errors and returns what it built; in both
        ' cases definitions are taken from the expanded worksheet with overwrite on, and that
        ' import clears its own repaint queue, so no repaint is raised for it either.
        If Me.fields.Count = 0 Then
          '' The estimate is empty or has never been initialized for WBS fields
          '' Read field definitions from the expanded WBS (eg. legacy estimates)
          Me.ImportWbsFieldsFromWbsWorkbook(True)

          ' Runs after the import has committed, so the fields whose mnemonics drive the column
          ' profile renaming are already in the dictionary; it opens its own transaction.
          Me.UpgradeColumnProfilesFrom288_06()
        End If
      Finally
        ' Restored in Finally so a failing import does not leave the repository marked as
        ' initializing.
        Me._IsInitializationPending = origIsInitializationPending
      End Try
    End Sub

    ''' <summary>
    ''' Handler attached in the constructor; only a change of the minutes fields schema matters
    ''' here, every other changed part is ignored.
    ''' </summary>
    Private Sub EstimateChanged(sender As Object, e As Estimate.EstimateChangedEventArgs)
      Dim whatChanged As Estimate.WhatIsChanged = e.ChangedPart
      If whatChanged = Estimate.WhatIsChanged.MinutesFieldsSchema Then
        '' Will force auto-load of map again
        Me._MinutesFields = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Replaces the dictionary with a fresh load for the current profile. Field objects held by
    ''' callers stop being the stored instances, which is why UpdateField compares by reference
    ''' before deciding to reload.
    ''' </summary>
    Public Sub Reload()
      Me.fields = Me.LoadFieldsFromDB("")
    End Sub

    ''' <summary>
    ''' Wipes all field definitions, every user's formatting rows and the expanded-sheet
    ''' hidden-column rows, then reloads so the dictionary is empty. Column profile rows and
    ''' DataBoQFreeCols rows are left in place, unlike DeleteFieldFromDB; it is called only from
    ''' ImportWbsFieldsFromRepository inside that import's transaction.
    ''' </summary>
    Private Sub Clear()
      Dim cmd As New SQLiteCommand("", Me.Estimate.EstimateConnection)
      cmd.CommandText = "Delete from WbsFieldsDefinition"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "Delete from WbsFieldsFormatting"
      cmd.ExecuteNonQuery()
      ' Only rows with Expanded = 1 are removed, so hidden-column entries for other sheets
      ' survive.
      cmd.CommandText = "Delete From HiddenColumns Where Expanded = 1"
      cmd.ExecuteNonQuery()
      Me.Reload()
    End Sub

    ''' <summary>
    ''' Returns all fields in the repository
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllFields() As IEnumerable(Of WbsField)
      ' Guards against a Nothing dictionary so every caller can enumerate the result.
      If Me.fields Is Nothing Then
        Me.fields = New Dictionary(Of Integer, WbsField)
      End If
      ' Returns the live Values view. Loops in this class that add or delete fields while
      ' iterating first copy it with ToList, since changing a Dictionary during enumeration
      ' throws.
      Return Me.fields.Values
    End Function

    ''' <summary>
    ''' Returns the fields that can appear (and adapt their formatting) within the expanded WBS worksheet of an estimate
    ''' </summary>
    Public Function GetFields() As IEnumerable(Of WbsField)
      ' Filters the full set down to what is shown as separate repository entries: fields hidden
      ' by IsFieldAvailableToAdmin and discrete-value breakdown children are dropped, while
      ' breakdown masters, user, special and progress fields stay.
      Return GetAllFields().Where(
        Function(fld)
          If Not Me.IsFieldAvailableToAdmin(fld) Then
            Return False
          End If
          ' Children are reached through their master's MasterBreakdown.BreakdownByDiscreteValues,
          ' so listing them here would list them twice.
          If fld.Kind = WbsFieldKind.BreakdownField AndAlso fld.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByDiscreteValue Then
            '' Discrete breakdown (column) - not a repository member
            Return False
          End If
          Return True
        End Function)
    End Function

    ''' <summary>
    ''' Returns the field with specified ID or returns Nothing
    ''' </summary>
    Public Function GetField(fieldNumericID As Integer) As WbsField
      Dim fld As WbsField = Nothing
      ' TryGetValue leaves fld as Nothing for an unknown ID, which is the documented result.
      Me.fields.TryGetValue(fieldNumericID, fld)
      Return fld
    End Function

    ''' <summary>
    ''' Returns the field with the specified mnemonic or returns Nothing
    ''' </summary>
    Public Function GetFieldByMnemonic(mnemonic As String) As WbsField
      ' Case-insensitive, culture-invariant match; when two fields share a mnemonic differing only
      ' by case, the first one met in dictionary order is returned.
      Return Me.GetAllFields.FirstOrDefault(Function(fld) fld.Mnemonic.Equals(mnemonic, StringComparison.InvariantCultureIgnoreCase))
    End Function

    ''' <summary>
    ''' Adds definition of a new field to the repository
    ''' </summary>
    Public Sub AddField(field As WbsField)
      ' Passing an empty user lets UserCanDefineFields and SaveFieldToDB resolve the current
      ' profile instead.
      Me.AddField(field, "")
    End Sub

    ''' <summary>
    ''' Adds definition of a new field to the repository and saves it in DB
    ''' </summary>
    Public Sub AddField(field As WbsField, user As String)
      ' Order inside: permissions, validation, capacity check, database write, dictionary insert,
      ' breakdown linkage, repaint queue. Nothing is written when any check fails.
      If field Is Nothing Then
        Throw New ArgumentNullException("field")
      End If

      ' Permission and edition checks only run with the validator on, so imports and repair, which
      ' switch it off, can add fields for any profile.
      If Me.Validator.Enabled Then
        If Not Me.UserCanDefineFields(user) Then
          Throw New InvalidOperationException("The current user doesn't have permissions to change the definitions of WBS fields.")
        End If
        If Not Me.QdvEditionAllowsDefineFields Then
          Throw New InvalidOperationException("The current QDV edition doesn't allow to change the definitions of WBS fields.")
        End If
      End If

      '' Validate
      Dim validationResult As New WbsFieldValidator.ValidationResult(field)
      ' With the validator off the freshly constructed result is used as is, so only the capacity
      ' check below can reject the field.
      If Me.Validator.Enabled Then
        validationResult = Me.Validator.Validate(field)
      End If

      '' Check if the maximum Excel capacity of distinct fields is reached
      If validationResult.IsValid Then
        ' The capacity check is run on a copy of the current set plus the new field, so the
        ' dictionary itself is not touched if the count is refused.
        Dim allFieldsIncludingThisOne As New List(Of WbsField)(Me.GetAllFields)
        allFieldsIncludingThisOne.Add(field)
        ' Errors from the count check are merged into the same result, so a single
        ' InvalidWbsFieldException below reports both kinds of failure.
        validationResult.AddErrorsFromResult(Me.Validator.ValidateFieldsCount(allFieldsIncludingThisOne))
      End If

      ' The definition and all four formatting rows are written before the dictionary changes, so
      ' a failing save (wrapped in QDAPIException) leaves memory unchanged.
      If validationResult.IsValid Then
        '' Save to DB
        Me.SaveFieldToDB(field, user, WbsFieldUpdateMode.DefinitionAndFormatting)
        ' Dictionary.Add throws on a NumericID that is already present, so an existing ID has to
        ' go through UpdateField; ImportWbsFieldsFromWbsWorkbook tests GetField first for that
        ' reason.
        Me.fields.Add(field.NumericID, field)
        ' Flags the estimate as dirty; the database rows are already written, this only tells the
        ' estimate a save is due.
        Me.Estimate.MustBeSaved = True

        '' For a breakdown master, also add its discrete values (columns);
        '' for a discrete value, make sure that the master knows it.
        If field.Kind = WbsFieldKind.BreakdownField Then
          ' A master recursively adds each of its children. Each recursive call takes the else
          ' branch below, finds the master already stored (it was added just above) and its value
          ' already listed, so no value is added twice; ToList snapshots the collection before the
          ' recursion.
          If field.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField Then
            '' Add discrete values (columns) if they don't exist
            For Each discreteValueField In field.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues.ToList
              ' The same user is passed down, so children are saved under the same admin or user
              ' rows as their master.
              Me.AddField(discreteValueField, user)
            Next
          Else
            '' Make sure that the collection of discrete values of the master contains this value
            Dim masterFld = Me.GetField(field.BreakdownInfo.GetMasterField.NumericID)
            Dim discreteValStr As String = field.BreakdownInfo.DiscreteValue.Value
            ' Only a value missing from the master's list is added, so re-adding an existing child
            ' leaves the master's collection unchanged.
            If masterFld.BreakdownInfo.MasterBreakdown.GetDiscreteValue(discreteValStr) Is Nothing Then
              masterFld.BreakdownInfo.MasterBreakdown.AddDiscreteValue(discreteValStr)
            End If
          End If
        End If

        '' Remember pending effects of change
        Me.ScheduleChangeForWbsRepaint(-1, Nothing, field)

      Else
        ' The exception carries the whole validation result; nothing has been written at this
        ' point.
        Throw New InvalidWbsFieldException(validationResult)
      End If
    End Sub

    ''' <summary>
    ''' An empty user is replaced by the current profile ID when a profile is loaded. Examples: user
    ''' "" with profile "Admin" gives True; user "" with no profile stays "" and gives False; user
    ''' "Admin" gives True whatever the profile.
    ''' </summary>
    Private Function UserCanDefineFields(user As String) As Boolean
      If (user = "") AndAlso (Me.Estimate.UserProfile IsNot Nothing) Then
        user = Me.Estimate.UserProfile.ProfileID
      End If
      ' Only the exact text Admin grants the right to define fields.
      Return (user = "Admin")
    End Function

    Private Function QdvEditionAllowsDefineFields() As Boolean
      ' Compares the captured edition's integer value with 30; editions below that cannot add or
      ' delete fields.
      Return CInt(Me.Edition) >= 30
    End Function

    ''' <summary>
    ''' Updates the definition of an existing field in the repository
    ''' </summary>
    Public Sub UpdateField(field As WbsField, updateMode As WbsFieldUpdateMode)
      ' Empty user: the current profile decides both the admin check and which database rows are
      ' written.
      Me.UpdateField(field, "", updateMode)
    End Sub

    ''' <summary>
    ''' Updates the definition of an existing field in the repository and refreshes DB
    ''' </summary>
    Public Sub UpdateField(field As WbsField, user As String, updateMode As WbsFieldUpdateMode)
      If field Is Nothing Then
        Throw New ArgumentNullException("field")
      End If
      ' Updates only apply to fields already in the dictionary; new IDs must go through AddField.
      If Not Me.fields.ContainsKey(field.NumericID) Then
        Throw New ArgumentException(String.Format("Cannot update the field because a field with the numeric ID {0} doesn't exist.", field.NumericID))
      End If

      Dim changesMustBeValidated As Boolean = False
      ' Only FormattingOnly leaves this False, so any update touching the definition is validated,
      ' reloads the stored copy and runs the breakdown cascades and repaint below.
      Select Case updateMode
        Case WbsFieldUpdateMode.DefinitionOnly
          changesMustBeValidated = True
        Case WbsFieldUpdateMode.DefinitionAndFormatting
          changesMustBeValidated = True
      End Select

      '' Only admins can change definitions
      changesMustBeValidated = changesMustBeValidated And Me.UserCanDefineFields(user)

      '' Validate field definition
      Dim validationResult = New WbsFieldValidator.ValidationResult(field)
      If Me.Validator.Enabled Then
        If changesMustBeValidated Then
          validationResult = Me.Validator.Validate(field)
        End If
      End If

      If validationResult.IsValid Then
        ' orig must be the stored definition to detect a mnemonic rename further down. When the
        ' caller edited the stored instance itself, orig and field are the same object, so the
        ' repository reloads from the database to get the persisted previous definition.
        Dim orig As WbsField = Me.fields(field.NumericID)
        ' Reference comparison: a different object passed in already leaves the previous
        ' definition in orig without a reload.
        If (orig Is field) Then
          If changesMustBeValidated Then
            Me.Reload()
            orig = Me.fields(field.NumericID)
          End If
        End If

        '' Update in DB & Memory
        Me.SaveFieldToDB(field, user, updateMode)
        ' The passed object replaces whatever the dictionary held, including the freshly reloaded
        ' copy.
        Me.fields(field.NumericID) = field
        Me.Estimate.MustBeSaved = True

        If field.Kind = WbsFieldKind.BreakdownField Then
          If field.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField Then
            ' For a master whose definition changed, children whose value is no longer in the
            ' master's list are deleted, together with their database rows and hidden-column
            ' entries.
            If changesMustBeValidated Then
              '' Delete discrete values (columns) that don't exist anymore
              For Each otherField In Me.GetAllFields.ToList
                If (otherField.Kind = WbsFieldKind.BreakdownField) AndAlso (otherField.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByDiscreteValue) AndAlso (otherField.BreakdownInfo.DiscreteValue.MasterBreakdownField.NumericID = field.NumericID) Then
                  Dim discreteValueStr = otherField.BreakdownInfo.DiscreteValue.Value
                  If (field.BreakdownInfo.MasterBreakdown.GetDiscreteValue(discreteValueStr) Is Nothing) Then
                    Me.DeleteField(otherField.NumericID, user)
                  End If
                End If
              Next
            End If

            '' Update the discrete value fields with new formula / other updated properties
            For Each otherField In Me.GetAllFields.ToList
              ' Each stored child of this master is replaced by the matching child object from the
              ' master's own collection, so edits made through the master (formula, names,
              ' formatting) reach the stored children; the recursive call does not cascade further
              ' because a child is not a BreakdownByField.
              If (otherField.Kind = WbsFieldKind.BreakdownField) AndAlso (otherField.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByDiscreteValue) AndAlso (otherField.BreakdownInfo.DiscreteValue.MasterBreakdownField.NumericID = field.NumericID) Then
                Dim discreteValueStr = otherField.BreakdownInfo.DiscreteValue.Value
                Dim mappedDiscreteValue = field.BreakdownInfo.MasterBreakdown.GetDiscreteValue(discreteValueStr)
                If (mappedDiscreteValue IsNot Nothing) Then
                  ' The recursive call reuses the same user and mode, so the child's rows are
                  ' written at the same level as the master's.
                  Me.UpdateField(mappedDiscreteValue, user, updateMode)
                End If
              End If
            Next

            '' Add discrete values (columns) if they don't exist
            If changesMustBeValidated Then
              ' Adds the children that the master lists but the dictionary does not have yet.
              ' AddField on a child does not modify this collection, because the master already
              ' lists its value, so enumerating it directly is fine.
              For Each discreteValueField In field.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues
                If Me.GetField(discreteValueField.NumericID) IsNot Nothing Then
                  '' Already added to main dictionary
                Else
                  Me.AddField(discreteValueField, user)
                End If
              Next
            End If
          End If
        End If

        ' Only user, breakdown and progress fields carry mnemonics referenced by free WBS columns
        ' and column profiles, so only they need the rename to be propagated.
        If (field.Kind = WbsFieldKind.UserField) Or (field.Kind = WbsFieldKind.BreakdownField) Or (field.Kind = WbsFieldKind.ProgressField) Then
          '' When the mnemonic changed, update the references in free columns and column profiles
          If orig.Mnemonic <> field.Mnemonic Then
            Me.Estimate.ChangeFreeWbsColumnID(orig.Mnemonic, field.Mnemonic)
            ' The alternate kind is taken from the new definition and is part of the key under
            ' which the column profile is stored.
            Dim altKind As String = Me.GetFieldAlternateKind(field)
            Me.Estimate.UpdateWbsColumnProfileWithNewMnemonic(orig.Mnemonic, field.Mnemonic, altKind)
          End If
        End If

        '' Remember changes to update WBS
        If changesMustBeValidated Then
          ' Queues both the new and the previous definition so the repaint can tell what changed;
          ' formatting-only updates and non-admin updates queue nothing.
          Me.ScheduleChangeForWbsRepaint(-1, New WbsFieldChangedEventArgs.UpdatedFieldInfo(field, orig), Nothing)
        End If
      Else
        Throw New InvalidWbsFieldException(validationResult)
      End If
    End Sub

    ''' <summary>
    ''' For every old-to-new pair in the dictionary, asks each field to rewrite its references,
    ''' saves every affected field once and reloads. Example: with {"A" -&gt; "B"} and two fields
    ''' whose formulas mention A, both are saved and True is returned; with no field referencing A
    ''' nothing is written and False is returned.
    ''' </summary>
    Public Function UpdateWithChangedMnemonics(changedMenmonics As IDictionary(Of String, String), user As String, changeWasInMinutesFields As Boolean) As Boolean
      '' Invalidate cache of minutes columns (in case they were updated through SQL)
      If changeWasInMinutesFields Then
        Me._MinutesFields = Nothing
      End If

      '' Update formulas with changed mnemonics
      Dim affectedFieldsById As New Dictionary(Of Integer, WbsField)
      ' Fields rewrite themselves in place, the dictionary is not changed while this is
      ' enumerated.
      Dim allFields As IEnumerable(Of WbsField) = GetAllFields()
      For Each kv In changedMenmonics
        Dim oldMnemonic = kv.Key
        Dim newMnemonic = kv.Value
        For Each fld In allFields
          If fld.UpdateWithChangedMnemonic(oldMnemonic, newMnemonic, changeWasInMinutesFields) Then
            ' A field touched by several pairs is saved only once, keyed by NumericID.
            If Not affectedFieldsById.ContainsKey(fld.NumericID) Then
              affectedFieldsById.Add(fld.NumericID, fld)
            End If
          End If
        Next
      Next

      '' Write affected fields definitions to DB
      If affectedFieldsById.Count > 0 Then
        For Each fld In affectedFieldsById.Values
          ' Saving with DefinitionAndFormatting goes through the full UpdateField path, so for an
          ' admin user breakdown masters also cascade to their children here.
          Me.UpdateField(fld, user, WbsFieldUpdateMode.DefinitionAndFormatting)
        Next
        ' The reload makes the dictionary reflect exactly what the saves above wrote.
        Me.Reload()
      End If

      ' True when at least one field changed, letting callers decide whether the WBS needs a
      ' repaint.
      Return affectedFieldsById.Count > 0
    End Function

    ''' <summary>
    ''' Deletes the definition of an existing field in the repository and from DB, when allowed
    ''' </summary>
    Public Sub DeleteField(fieldNumericID As Integer)
      ' Empty user: the current profile must be Admin, otherwise the call throws.
      Me.DeleteField(fieldNumericID, "")
    End Sub
    Public Sub DeleteField(fieldNumericID As Integer, user As String)
      ' Unlike AddField, permission and edition checks here do not depend on the validator, so
      ' every caller, including repair, must pass an admin user.
      If Not Me.UserCanDefineFields(user) Then
        Throw New InvalidOperationException("The current user doesn't have permissions to change the definitions of WBS fields.")
      End If
      If Not Me.QdvEditionAllowsDefineFields Then
        Throw New InvalidOperationException("The current QDV edition doesn't allow to change the definitions of WBS fields.")
      End If

      Dim fldDefinition = Me.GetField(fieldNumericID)
      ' An unknown ID passes the permission checks and then does nothing.
      If fldDefinition IsNot Nothing Then
        '' Check if field is allowed to be deleted
        If fldDefinition.Kind = WbsFieldKind.NativeField Then
          Throw New InvalidOperationException("A native field cannot be deleted.")
        End If
        If fldDefinition.Kind = WbsFieldKind.BreakdownField Then
          ' A master deletes all its children first, recursively; each child deletion in turn
          ' removes its value from the master, so the master is deleted with an empty list.
          If fldDefinition.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField Then
            '' If this is a breakdown field, we should delete also all discrete value (column) fields under it
            Dim discreteValueFields = Me.GetAllFields.Where(Function(fld) (fld.Kind = WbsFieldKind.BreakdownField) AndAlso (fld.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByDiscreteValue) AndAlso (fld.BreakdownInfo.DiscreteValue.MasterBreakdownField.NumericID = fieldNumericID))
            ' ToList is required because each recursive call removes an entry from the dictionary
            ' behind GetAllFields.
            For Each fieldToDelete In discreteValueFields.ToList
              Me.DeleteField(fieldToDelete.NumericID, user)
            Next
          Else
            '' Delete the discrete value from the master field so as not to offer it for reuse
            fldDefinition.BreakdownInfo.GetMasterField.BreakdownInfo.MasterBreakdown.RemoveDiscreteValue(fldDefinition.BreakdownInfo.DiscreteValue.Value)
          End If
        End If

        '' Remove from in-memory fields collection and from DB tables
        Me.DeleteFieldFromDB(fldDefinition)
        ' The database rows go first, and DeleteFieldFromDB still needs the field's master and
        ' mnemonic to compute the column profile key.
        Me.fields.Remove(fieldNumericID)
        Me.Estimate.MustBeSaved = True

        '' Remember changes to update in WBS
        Me.ScheduleChangeForWbsRepaint(fieldNumericID, Nothing, Nothing)
      End If
    End Sub

    ''' <summary>
    ''' Accumulates pending WBS changes until RepaintWbsWithChanges. A negative ID or Nothing means
    ''' no change of that kind; each list is created on first use and each ID is queued once, the
    ''' first entry for an ID being the one kept.
    ''' </summary>
    Private Sub ScheduleChangeForWbsRepaint(deletedField As Integer, ByVal updatedField As WbsFieldChangedEventArgs.UpdatedFieldInfo, ByVal addedField As WbsField)
      If deletedField >= 0 Then
        If Me.deletedFields Is Nothing Then
          Me.deletedFields = New List(Of Integer)
        End If
        ' A field deleted several times in one batch is reported once.
        If Not Me.deletedFields.Contains(deletedField) Then
          Me.deletedFields.Add(deletedField)
        End If
      End If

      If updatedField IsNot Nothing Then
        If Me.updatedFields Is Nothing Then
          Me.updatedFields = New List(Of WbsFieldChangedEventArgs.UpdatedFieldInfo)
        End If
        ' Duplicates are detected by the new definition's NumericID, so later updates of the same
        ' field within a batch are not queued again.
        If Not Me.updatedFields.Exists(Function(fi) fi.NewFieldDefinition.NumericID = updatedField.NewFieldDefinition.NumericID) Then
          Me.updatedFields.Add(updatedField)
        End If
      End If

      If addedField IsNot Nothing Then
        If Me.addedFields Is Nothing Then
          Me.addedFields = New List(Of WbsField)
        End If
        ' Duplicates are detected by NumericID; a field that was added and later deleted in the
        ' same batch stays in both lists.
        If Not Me.addedFields.Exists(Function(fld) fld.NumericID = addedField.NumericID) Then
          Me.addedFields.Add(addedField)
        End If
      End If
    End Sub
    ''' <summary>
    ''' Hands the three lists, any of which may still be Nothing, to the estimate as one change
    ''' event and then clears them; callers batch several edits and call this once.
    ''' </summary>
    Public Sub RepaintWbsWithChanges()
      Dim change As WbsFieldChangedEventArgs = WbsFieldChangedEventArgs.CreateWithSpecifiedChanges(Me.deletedFields, Me.updatedFields, Me.addedFields)
      Me.Estimate.RaiseDbaseChangedEvent(change)

      ' Reset repaint lists after update
      Me.ResetChangesScheduledForWbsRepaint()
    End Sub
    ''' <summary>
    ''' Used after the first load and by imports and repair so their changes raise no repaint event.
    ''' </summary>
    Private Sub ResetChangesScheduledForWbsRepaint()
      Me.deletedFields = Nothing
      Me.updatedFields = Nothing
      Me.addedFields = Nothing
    End Sub
    ''' <summary>
    ''' These three lists are Nothing whenever no change is pending; ScheduleChangeForWbsRepaint
    ''' creates them and ResetChangesScheduledForWbsRepaint drops them.
    ''' </summary>
    Private deletedFields As List(Of Integer) = Nothing
    Private updatedFields As List(Of WbsFieldChangedEventArgs.UpdatedFieldInfo) = Nothing
    Private addedFields As List(Of WbsField)

    ''' <summary>
    ''' Creates a new instance of WBS field
    ''' </summary>
    Public Function CreateFieldInstance(fieldKind As WbsFieldKind, mnemonic As String) As WbsField
      ' Every call consumes a new NumericID even if the instance is never added, so the next call
      ' returns a higher number.
      Return WbsField.CreateInstance(Me.Estimate.MyAPI, Me, Me.GenerateUniqueNumericID(), mnemonic, fieldKind)
    End Function

    ''' <summary>
    ''' Returns the next ID for a field and adds the value to a list of allocated ids so as not to be re-granted, until
    ''' the containing estimate has been saved (discarded)
    ''' </summary>
    Public Function GenerateUniqueNumericID() As Integer
      ' The result is one above the largest of 300, any stored ID and any ID already handed out.
      ' Example: stored IDs up to 305 and allocated 306 and 307 give 308; an empty repository with
      ' nothing allocated gives 301, so the result is never below 301.
      Dim maxId As Integer = 300
      If Me.GetAllFields.Count > 0 Then
        maxId = Math.Max(maxId, Me.GetAllFields.Max(Function(fld) fld.NumericID))
      End If
      Dim maxAllocatedId As Integer = -1
      If allocatedTmpNumericIds.Count > 0 Then
        maxAllocatedId = allocatedTmpNumericIds.Max
      End If
      ' Comparing with the allocated list keeps two fields created before either is added from
      ' getting the same ID.
      Dim nextId As Integer = Math.Max(maxId, maxAllocatedId) + 1
      allocatedTmpNumericIds.Add(nextId)
      Return nextId
    End Function

    ''' <summary>
    ''' Makes the fields to-be-added at the specified position or at the end of the prior columns.
    ''' </summary>
    Public Sub AdaptFieldsPositions(newFieldsPosition As Integer)
      ' Renumbers column positions for the admin rows and for every user that has formatting rows,
      ' reloading that user's field set from the database. Fields that already have a position of
      ' 26 or more keep their relative order; fields without one go just before newFieldsPosition;
      ' positions are then handed out consecutively from 26 and only changed ones are saved as
      ' FormattingOnly for that user.
      Dim allUsers As List(Of String) = Me.GetAllUsersWithFieldsInfo()
      Dim changedFldDef As Boolean = False
      For Each usr In allUsers
        ' Each user's own set is loaded because positions are stored per user; these objects are
        ' not the ones in the repository dictionary.
        Dim existingFields As IDictionary(Of Integer, WbsField) = Me.LoadFieldsFromDB(usr)

        '' Collect the desired position of each field
        Dim newPositions As New List(Of Tuple(Of Double, Integer))
        For Each fld In existingFields.Values
          ' Children get their positions from their master's pass below.
          If (fld.Kind = WbsFieldKind.BreakdownField) AndAlso (fld.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByDiscreteValue) Then
            '' These are added together with the masters
            Continue For
          End If

          ' A multi-column master without its own position takes the smallest position of its
          ' children, so the whole group sorts where its first sub-column was.
          If (fld.Formatting.ColumnPosition = -1) AndAlso fld.IsMulticolumnBreakdownMasterField Then
            '' Field is breakdown but no formatting has been defined for it (inherited field)
            '' Set the position of the whole group of sub-columns to be the same as that of its first sub-column.
            Dim minPosition As Integer = fld.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues.Min(Function(subfld) subfld.Formatting.ColumnPosition)
            ' A minimum below 26 means the children have no position either, so the master stays
            ' unset and is treated as new below.
            If minPosition >= 26 Then
              fld.Formatting.ColumnPosition = minPosition
            End If
          End If

          '' Position the existing fields in order.
          Dim newPosition As Tuple(Of Double, Integer)
          ' Example with newFieldsPosition 27: A at 26, B at 27 and unset C give sort keys 26,
          ' 26.9 and 27, so A becomes 26, C 27 and B 28.
          If fld.Formatting.ColumnPosition >= 26 Then
            '' Field already has a column position
            newPosition = New Tuple(Of Double, Integer)(CDbl(fld.Formatting.ColumnPosition), fld.NumericID)
          Else
            '' Place the new columns
            If newFieldsPosition < 26 Then
              ' A position below 26 (repair passes -1) means at the end; the parameter is
              ' reassigned, so it stays 1000 for the remaining fields and users.
              newFieldsPosition = 1000
            End If
            ' Subtracting 0.1 puts new fields just before the existing field at that position
            ' while keeping them after every lower position.
            newPosition = New Tuple(Of Double, Integer)(CDbl(newFieldsPosition) - 0.1, fld.NumericID)
          End If
          newPositions.Add(newPosition)
        Next

        '' Assign consecutive positions in the desired order
        Dim newFieldsOrdered = From tpl In newPositions Order By tpl.Item1 Select tpl.Item2
        ' Positions are handed out from 26 in sort order; LINQ ordering is stable, so fields with
        ' equal keys keep their dictionary order.
        Dim nextColumnPosition As Integer = 26
        For Each fieldNumericId In newFieldsOrdered
          Dim fld As WbsField = existingFields(fieldNumericId)

          '' Set position of field
          If fld.Formatting.ColumnPosition <> nextColumnPosition Then
            ' Only fields whose position actually changes are written, and only their formatting
            ' rows for this user.
            fld.Formatting.ColumnPosition = nextColumnPosition
            Me.SaveFieldToDB(fld, usr, WbsFieldUpdateMode.FormattingOnly)
            changedFldDef = True
          End If

          '' Set position of sub-columns
          Dim noOfSubcols As Integer = 1
          ' Children are ordered by their current positions and renumbered from the master's own
          ' position, so the master shares the column of its first child. Example: master at 26
          ' with three children gives children 26, 27 and 28 and the next field 29.
          If fld.IsMulticolumnBreakdownMasterField Then
            Dim subfldOrderedByPos = From subfld In fld.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues Order By subfld.Formatting.ColumnPosition
            Dim subColPos = nextColumnPosition
            For Each subfld In subfldOrderedByPos
              If subfld.Formatting.ColumnPosition <> subColPos Then
                subfld.Formatting.ColumnPosition = subColPos
                Me.SaveFieldToDB(subfld, usr, WbsFieldUpdateMode.FormattingOnly)
                changedFldDef = True
              End If
              subColPos += 1
            Next
            ' The next field starts after all of the master's sub-columns; a master with no
            ' children still takes one column.
            noOfSubcols = fld.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues.Count
            If noOfSubcols = 0 Then
              noOfSubcols = 1
            End If
          End If

          '' Update current column posn
          nextColumnPosition = nextColumnPosition + noOfSubcols
        Next
      Next

      ' The estimate is marked dirty only when a position was written.
      If changedFldDef Then
        Me.Estimate.MustBeSaved = True
      End If
    End Sub
    ''' <summary>
    ''' Admin is always first; every distinct non-empty User value from the formatting table
    ''' follows, the admin rows being stored under the empty user.
    ''' </summary>
    Private Function GetAllUsersWithFieldsInfo() As List(Of String)
      Dim users As New List(Of String)
      users.Add("Admin")

      ' Reads through a DataTable so the connection is free again when the users are processed.
      Using cmd As New SQLiteCommand("Select distinct User From WbsFieldsFormatting", Me.Estimate.EstimateConnection)
        Using da As New SQLiteDataAdapter(cmd)
          Dim dt As New DataTable
          da.Fill(dt)
          For Each rw As DataRow In dt.Rows
            ' Empty user values are the admin rows, already represented by Admin.
            If Not rw(0).ToString = "" Then
              users.Add(rw(0).ToString)
            End If
          Next
        End Using
      End Using

      Return users
    End Function

    ''' <summary>
    ''' Combines availability, admin and user hidden flags, the user's column profile and the
    ''' estimate or progress visibility flags; the first failing test returns False.
    ''' </summary>
    Public Function IsColumnVisible(field As WbsField) As Boolean
      If Not Me.IsFieldAvailableToAdmin(field) Then
        Return False
      End If

      ' Requires a loaded user profile. Admins only honour the admin hidden flag; the column
      ' profile is not consulted for them.
      If Me.Estimate.UserProfile.Admin Then
        Return Not field.Formatting.HiddenByAdmin
      Else
        If field.Formatting.HiddenByAdmin OrElse field.Formatting.HiddenByUser Then
          Return False
        End If
        ' For other users the column profile from GetColumnProfileInExpandedWbs can still hide a
        ' column that neither hidden flag hides.
        Dim colProfile = Me.GetColumnProfileInExpandedWbs(field)
        If Not colProfile.Visible Then
          Return False
        End If
      End If

      ' In a progress statement the progress flag applies, otherwise the estimate flag.
      If (Me.Estimate.IsProgressStatement AndAlso Not field.VisibleInProgress) _
        OrElse ((Not Me.Estimate.IsProgressStatement) AndAlso (Not field.VisibleInEstimate)) Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Native fields are limited by NumericID: above 8 when IdiqMode is None or PerFamily, above 16
    ''' otherwise. Example: a native field with ID 12 is unavailable with IdiqMode None and
    ''' available in the other modes.
    ''' </summary>
    Public Function IsFieldAvailableToAdmin(field As WbsField) As Boolean
      '" Skip all native columns that are irrelevant to the estimate
      Dim colIndex As Integer
      ' Any IdiqMode other than None and PerFamily falls into the wider limit.
      Select Case Me.Estimate.IdiqMode
        Case Estimate.IdiqModeKind.None, Estimate.IdiqModeKind.PerFamily
          colIndex = 8
        Case Else
          colIndex = 16
      End Select

      Dim isAvailable As Boolean = True
      ' Non-native fields are never removed by the ID limit.
      If (field.Kind = WbsFieldKind.NativeField) AndAlso (field.NumericID > colIndex) Then
        isAvailable = False
      End If

      '' Skip orphaned timescale column definition (in IDIQ structures)
      If (field.Kind = WbsFieldKind.UserField) AndAlso (field.NumericID = 300) AndAlso (field.FieldName = "") Then
        ' Besides the native limit, one user field with ID 300 and an empty name is excluded.
        isAvailable = False
      End If

      Return isAvailable
    End Function

    ''' <summary>
    ''' Loads every profile listed in UserProfileNames and moves its column profiles, all inside one
    ''' transaction; any failure rolls the whole batch back and is rethrown.
    ''' </summary>
    Friend Sub UpgradeColumnProfilesFrom288_06()
      Try
        ' The transaction is always opened here, unlike the imports that join a pending one.
        Me.Estimate.BeginTransaction("UpgradeColumnProfilesFrom288_06", False)
        For Each usr In Me.GetAllUsers
          Dim prof As New UserProfile(usr, Me.Estimate, False, "")
          Me.UpgradeColumnProfilesFrom288_06(prof)
        Next
        Me.Estimate.CommitTransaction(False, False)
      Catch ex As Exception
        ' Rolls back every profile changed so far, so profiles are never left partly updated.
        Me.Estimate.RollbackTransaction(False)
        Throw
      End Try
    End Sub
    ''' <summary>
    ''' For each field without a tab B column profile under its current mnemonic, an entry stored
    ''' under PartialColumnIdFromRow7 is renamed to the mnemonic. The profile is stored once, and
    ''' only if at least one entry moved.
    ''' </summary>
    Private Sub UpgradeColumnProfilesFrom288_06(profile As UserProfile)
      Dim profileChanged As Boolean = False

      '"  In case legacy profile mnemonics have not been updated in the column profiles,
      '  the column profile stored under the legacy column ID is moved to the mnemonic of the field.
      For Each fld As WbsField In Me.GetAllFields
        Dim effectiveMnemonic As String = fld.Mnemonic
        Dim altKind As String = Me.GetFieldAlternateKind(fld)
        Dim altID As String = ""
        ' An entry already stored under the mnemonic wins; the entry under the other ID is then
        ' left alone.
        If Not profile.ExistsColumnProfile("B", effectiveMnemonic, altKind, altID) Then
          Dim legacyEquivMnemonic As String = fld.PartialColumnIdFromRow7
          ' When both IDs are equal there is nothing to rename.
          If (legacyEquivMnemonic <> effectiveMnemonic) AndAlso profile.ExistsColumnProfile("B", legacyEquivMnemonic, altKind, altID) Then
            Dim colProfile = profile.GetColumnProfile("B", legacyEquivMnemonic, altKind, altID)
            ' Only ColumnID1 changes; the alternate kind and ID of the entry stay as read.
            colProfile.ColumnID1 = effectiveMnemonic
            profile.SetColumnProfile(colProfile)
            profileChanged = True
          End If
        End If
      Next

      ' Avoids a write for profiles that needed no change.
      If profileChanged Then
        profile.Store()
      End If
    End Sub
    ''' <summary>
    ''' Returns every ProfileID from UserProfileNames in ID order, Admin included when listed; the
    ''' imports and the profile upgrade and downgrade iterate over it.
    ''' </summary>
    Private Function GetAllUsers() As IList(Of String)
      Dim result As New List(Of String)
      ' Uses a DataTable so the reader is closed before profiles are loaded and saved.
      Using cmd As New SQLiteCommand("Select * from UserProfileNames order by ProfileID", Me.Estimate.EstimateConnection)
        Using da As New SQLiteDataAdapter(cmd)
          Dim dt As New DataTable
          da.Fill(dt)
          Dim profileId As String = ""
          For i As Integer = 0 To dt.Rows.Count - 1
            profileId = dt.Rows(i).Item("ProfileId").ToString
            result.Add(profileId)
          Next
        End Using
      End Using
      Return result
    End Function

    ''' <summary>
    ''' Mirror of the upgrade: every profile is rewritten inside one transaction that is rolled back
    ''' and rethrown on failure.
    ''' </summary>
    Friend Sub DowngradeColumnProfilesTo288_06()
      Try
        Me.Estimate.BeginTransaction("DowngradeColumnProfilesTo288_06", False)
        For Each usr In Me.GetAllUsers
          Dim prof As New UserProfile(usr, Me.Estimate, False, "")
          Me.DowngradeColumnProfilesTo288_06(prof)
        Next
        Me.Estimate.CommitTransaction(False, False)
      Catch ex As Exception
        Me.Estimate.RollbackTransaction(False)
        Throw
      End Try
    End Sub
    ''' <summary>
    ''' For each field with a tab B column profile under its mnemonic, the entry is renamed to
    ''' PartialColumnIdFromRow7 when that ID differs; the profile is stored only if something
    ''' changed.
    ''' </summary>
    Private Sub DowngradeColumnProfilesTo288_06(profile As UserProfile)
      Dim profileChanged As Boolean = False

      For Each fld As WbsField In Me.GetAllFields
        Dim refMnemonic As String = fld.Mnemonic
        Dim altKind As String = Me.GetFieldAlternateKind(fld)
        Dim altID As String = ""
        ' The rename only runs when an entry exists under the mnemonic, so fields without a
        ' profile are skipped.
        If profile.ExistsColumnProfile("B", refMnemonic, altKind, altID) Then
          Dim legacyEquivMnemonic As String = fld.PartialColumnIdFromRow7
          ' Equal IDs need no rename, which also keeps the profile from being stored needlessly.
          If (legacyEquivMnemonic <> refMnemonic) Then
            Dim colProfile = profile.GetColumnProfile("B", refMnemonic, altKind, altID)
            colProfile.ColumnID1 = legacyEquivMnemonic
            profile.SetColumnProfile(colProfile)
            profileChanged = True
          End If
        End If
      Next

      If profileChanged Then
        profile.Store()
      End If
    End Sub

    ''' <summary>
    ''' Reads the current user's tab B column profile for the field, keyed by mnemonic and alternate
    ''' kind, then may lock editing; the locking rules apply to the object returned here.
    ''' </summary>
    Public Function GetColumnProfileInExpandedWbs(field As WbsField) As UserProfile.Profile
      Dim tabID As String = ""
      Dim altKind As String = ""
      Dim altID As String = ""

      tabID = "B"
      ' The alternate kind is part of the profile key, so it must match what GetFieldAlternateKind
      ' returns elsewhere, for example when DeleteFieldFromDB removes the row.
      altKind = Me.GetFieldAlternateKind(field)

      Dim colProfile = Me.Estimate.UserProfile.GetColumnProfile(tabID, field.Mnemonic, altKind, altID)

      '' If a (client) user is working on the estimate, all fields returned by a formula are locked
      If Me.Estimate.UserPath <> "" AndAlso Me.Estimate.Transparency Then
        ' Only formula-driven user fields are locked in this mode; other kinds keep the profile's
        ' own Editable value.
        If field.Kind = WbsFieldKind.UserField AndAlso field.HasFormula Then
          colProfile.Editable = False
        End If
      Else
        ' Native field 3 is the one SetFieldDefaultNameAndSubheader names with BoQXLS_Quantity.
        If (field.Kind = WbsFieldKind.NativeField) AndAlso (field.NumericID = 3) Then
          ' Any field flagged to return its value into the progress or estimate quantity makes
          ' that quantity read-only in the matching mode.
          Dim hasFieldForQuantityOfProgress As Boolean = (Me.GetAllFields.FirstOrDefault(Function(fld) fld.ReturnValueToQuantityOfProgress) IsNot Nothing)
          Dim hasFieldForQuantityOfEstimate As Boolean = (Me.GetAllFields.FirstOrDefault(Function(fld) fld.ReturnValueToQuantityOfEstimate) IsNot Nothing)
          ' Either the editing option forcing task quantities to 1, or a field feeding the
          ' quantity in the current mode, locks the column.
          If Me.Estimate.EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForTasks) _
          OrElse (Me.Estimate.IsProgressStatement AndAlso hasFieldForQuantityOfProgress) _
          OrElse ((Not Me.Estimate.IsProgressStatement) AndAlso hasFieldForQuantityOfEstimate) Then
            colProfile.Editable = False
          End If
        End If
      End If

      Return colProfile
    End Function

    ''' <summary>
    ''' Only three kinds can come out: a "$" anywhere means progress, IsSpecialField names mean
    ''' special, everything else is a user field. Example: "Cost$3" is a progress field, "_Owner"
    ''' special, "Price" user.
    ''' </summary>
    Public Function GetFieldKindByConstructedID(constructedID As String) As WbsFieldKind
      ' Tested first, so a special-looking name that contains "$" is still a progress field.
      If constructedID.Contains("$") Then
        Return WbsFieldKind.ProgressField
      ElseIf IsSpecialField(constructedID, Me.Estimate) Then
        Return WbsFieldKind.SpecialField
      End If
      Return WbsFieldKind.UserField
    End Function
    ''' <summary>
    ''' Returns the column profile kind in the expanded (B) WBS form from the specified field definition.
    ''' </summary>
    Public Function GetFieldAlternateKind(field As WbsField) As String
      ' The returned strings are the same markers ReadWbsFieldDefinitionFromWbsWorkbook reads from
      ' row 0 of the expanded sheet: Condensed, Field, User, Expanded and ExpandedField; any other
      ' kind returns Nothing.
      Select Case field.Kind
        Case WbsFieldKind.BreakdownField
          Dim nativeMnemonic As String = ""
          Dim breakdownFieldMnemonic As String = ""
          ' The master's breakdown settings are used for masters and children alike, so all
          ' columns of one breakdown get the same kind.
          With field.BreakdownInfo.GetMasterField
            nativeMnemonic = .BreakdownInfo.MasterBreakdown.BreakdownMainField
            breakdownFieldMnemonic = .BreakdownInfo.MasterBreakdown.BreakdownByField
          End With
          ' Any breakdown with a by-field is of kind Field, whatever its main column.
          If Not String.IsNullOrEmpty(breakdownFieldMnemonic) Then
            Return "Field"
          End If
          Dim colDef As ColumnDefiner = Nothing
          ' A main field that is not a known minutes column also gives Field.
          If Not Me.MinutesFields.TryGetValue(nativeMnemonic, colDef) Then
            Return "Field"
          End If

          ' Main columns taken from free BoQ columns or the WBS table, the WBS_Level column or
          ' WBS-oriented return columns are all of kind User.
          If colDef.FromWhichTableWBS = FromWhichTableEnum.DataBoQFreeCols Then
            Return "User"
          End If
          If (colDef.FromWhichTable = FromWhichTableEnum.WBS) OrElse (colDef.ColumnId = "WBS_Level") Then
            Return "User"
          End If
          If colDef.WBSOrientedReturnField Then
            Return "User"
          End If

          If colDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse colDef.FromWhichTable = FromWhichTableEnum.ListBox Then
            ' Extended minutes and list-box columns summed as Val, Min, Max or Sum are of kind
            ' User. Because a non-empty by-field has already returned above, the Sum branch
            ' applies whenever SumType is Sum.
            If colDef.SumType = ColumnDefiner.ESumType.Val OrElse colDef.SumType = ColumnDefiner.ESumType.Min OrElse colDef.SumType = ColumnDefiner.ESumType.Max _
               OrElse (colDef.SumType = ColumnDefiner.ESumType.Sum AndAlso String.IsNullOrEmpty(breakdownFieldMnemonic)) Then
              Return "User"
            End If
          End If
          Return "Field"

        Case WbsFieldKind.NativeField
          Return "Condensed"
        Case WbsFieldKind.UserField
          Return "User"
        Case WbsFieldKind.SpecialField
          Return "User"
        Case WbsFieldKind.ProgressField
          ' A progress field whose reference cannot be resolved is treated as Expanded.
          Dim referencedField As WbsField = Me.GetReferencedFieldOfProgressField(field)
          If referencedField Is Nothing Then
            Return "Expanded"
          End If
          ' A progress field follows the kind of the field it tracks: a referenced Field column
          ' gives ExpandedField, anything else Expanded.
          If GetFieldAlternateKind(referencedField) = "Field" Then
            Return "ExpandedField"
          Else
            Return "Expanded"
          End If
        Case Else
          ' Nothing for any other kind; DeleteFieldFromDB turns Nothing into an empty string for
          ' its query.
          Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' Returns Nothing for a non-progress field, otherwise the first valid progress source among
    ''' wbsFields whose mnemonic equals ProgressField exactly.
    ''' </summary>
    Public Function GetReferencedFieldOfProgressField(ByVal progressField As WbsField, wbsFields As IEnumerable(Of WbsField)) As WbsField
      If progressField.Kind <> WbsFieldKind.ProgressField Then
        Return Nothing
      End If

      ' The validator decides which fields may be referenced; a matching mnemonic on a field it
      ' does not list is not returned.
      Dim refField As WbsField = Me.Validator.GetValidProgressFields(wbsFields).FirstOrDefault(Function(fld) fld.Mnemonic = progressField.ProgressField)
      Return refField
    End Function
    ''' <summary>
    ''' Same lookup over the repository's own fields; SetFieldDefaultNameAndSubheader uses the other
    ''' overload to look in a caller-supplied set.
    ''' </summary>
    Public Function GetReferencedFieldOfProgressField(ByVal progressField As WbsField) As WbsField
      Return Me.GetReferencedFieldOfProgressField(progressField, Me.GetAllFields)
    End Function

    ''' <summary>
    ''' Special means one of four Gantt column names, or a name starting with "_", "DESCRIPTION_" or
    ''' "UNIT_"; matching is case-sensitive, so "DESCRIPTION_FR" is special while "Description_FR"
    ''' is not.
    ''' </summary>
    Public Shared Function IsSpecialField(mnemonic As String, estimate As Estimate) As Boolean
      Select Case mnemonic
        Case "TaskInGantt", "Gantt_Duration", "Gantt_StartDate", "Gantt_EndDate"
          Return True
      End Select
      ' The Description and Unit prefixes are compared in their upper-case form.
      If (mnemonic.StartsWith("_")) OrElse (mnemonic.StartsWith("Description".ToUpper & "_")) OrElse (mnemonic.StartsWith("Unit".ToUpper & "_")) Then
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Extracts field definitions from defaultboq.xlsx in the application startup folder, using the
    ''' same worksheet reader as the import; the fields are returned but not added to the
    ''' repository.
    ''' </summary>
    Public Function GetDefaultFields() As IEnumerable(Of WbsField)
      ' A missing or unreadable file makes GetWorkbook throw, and the exception reaches the
      ' caller.
      Dim wbsWb As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(LorsaTro.Common.CommonUtility.ApplicationStartupPath & "\defaultboq.xlsx")
      Try
        Return Me.GetWbsFieldsFromWbsWorkbook(wbsWb)
      Finally
        ' The workbook is closed even when extraction fails.
        wbsWb.Close()
      End Try
    End Function

    ''' <summary>
    ''' Copies formatting from a column of the estimate's expanded sheet into the field while
    ''' keeping the field's own ColumnPosition; the source column is the field's position when
    ''' valid, otherwise the master's for a child, otherwise the last used column.
    ''' </summary>
    Public Sub SetFieldDefaultFormatting(ByVal field As WbsField)
      Dim wbsWs = Me.Estimate.WBSWorkbook.Worksheets(1)

      '' Find last available column
      Dim maxWbsColIndex As Integer = 254
      ' Scans row 0 from 26 to 255 for the first empty cell; the column before it is the last used
      ' one. Example: row 0 filled from 26 to 40 gives 40; when no empty cell is found the limit
      ' stays 254.
      For colIdx As Integer = 26 To 255
        ' Trim makes a cell containing only spaces count as empty.
        If wbsWs.Cells(0, colIdx).Text.Trim = "" Then
          maxWbsColIndex = colIdx - 1
          If maxWbsColIndex > 254 Then
            maxWbsColIndex = 254
          End If
          Exit For
        End If
      Next

      '' If the position is already defined take it, otherwise place it at the end
      Dim desiredPosition As Integer = field.Formatting.ColumnPosition
      ' A position below 26 or beyond the last used column is treated as undefined.
      If (desiredPosition < 26) OrElse (desiredPosition > maxWbsColIndex) Then
        '" In case the field's master has a definition but this ID has no formatting defined yet
        If field.Kind = WbsFieldKind.BreakdownField AndAlso field.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByDiscreteValue Then
          ' A child without a valid position of its own borrows its master's position, so it
          ' starts with the master's formatting.
          desiredPosition = field.BreakdownInfo.GetMasterField.Formatting.ColumnPosition
        End If
      End If
      ' When neither position is usable the last used column supplies the formatting. The
      ' formatting reader below also overwrites ColumnPosition, so the previous position is saved
      ' first and put back afterwards.
      If (desiredPosition < 26) OrElse (desiredPosition > maxWbsColIndex) Then
        desiredPosition = maxWbsColIndex
      End If

      '' Store the position, which refers to the custom formatting
      Dim origPosition As Integer = field.Formatting.ColumnPosition

      '' Obtain default formatting
      ReadWbsFieldFormattingFromExpandedWorksheet(wbsWs, desiredPosition, field)
      '' Reset the position
      field.Formatting.ColumnPosition = origPosition
    End Sub
    ''' <summary>
    ''' The defaults come from the validator; Enabled is switched off only around the two context
    ''' assignments and then set back to its previous value.
    ''' </summary>
    Public Sub SetFieldDefaultAllowedContexts(ByVal field As WbsField)
      '' Set the default contexts
      Dim defAllowedContexts As WbsFieldValidator.FieldAllowedContexts = Me.Validator.GetDefaultFieldAllowedContexts(field)
      ' The previous state is restored, so a caller that had validation off keeps it off.
      Dim origEnabled As Boolean = Me.Validator.Enabled
      Me.Validator.Enabled = False
      field.EditContext = defAllowedContexts.EditContext
      field.DisplayContext = defAllowedContexts.DisplayContext
      Me.Validator.Enabled = origEnabled
    End Sub

    ''' <summary>
    ''' Fills FieldName and SubHeader with defaults that depend on the kind; when multiLang is set
    ''' the multilingual raw strings are filled instead or as well. Native and special fields get
    ''' formula names such as =BoQXLS_Item, breakdown and Gantt fields get names from the minutes
    ''' column map, progress fields get an estimate or progress label.
    ''' </summary>
    Public Sub SetFieldDefaultNameAndSubheader(ByVal field As WbsField, availableFields As IEnumerable(Of WbsField), multiLang As Boolean)
      Select Case field.Kind
        Case WbsFieldKind.NativeField
          ' Only native IDs 0 to 8 have defaults; other native IDs keep their current texts.
          Select Case field.NumericID
            Case 0
              field.FieldName = "=BoQXLS_Item"
              field.SubHeader = ""
            Case 1
              field.FieldName = "=BoQXLS_Description"
              field.SubHeader = ""
            Case 2
              field.FieldName = "=BoQXLS_Unit"
              field.SubHeader = ""
            Case 3
              field.FieldName = "=BoQXLS_Quantity"
              field.SubHeader = ""
            Case 4
              field.FieldName = "=BoQXLS_Cost"
              field.SubHeader = "=BoQXLS_PerUnit"
            Case 5
              field.FieldName = "=BoQXLS_Cost"
              field.SubHeader = "=BoQXLS_Total"
            Case 6
              field.FieldName = "=BoQXLS_Incidence"
              field.SubHeader = ""
            Case 7
              field.FieldName = "=BoQXLS_SellingPriceBeforeCoeff"
              field.SubHeader = "=BoQXLS_PerUnit"
            Case 8
              field.FieldName = "=BoQXLS_SellingPriceBeforeCoeff"
              field.SubHeader = "=BoQXLS_Total"
          End Select
          ' The same formula texts are copied into the multilingual raw strings.
          If multiLang Then
            field.FieldNameMultilingual.RawString = field.FieldName
            field.SubHeaderMultilingual.RawString = field.SubHeader
          End If

        Case WbsFieldKind.BreakdownField
          ' The main and by-field names always come from the master, so children are named after
          ' their master's breakdown.
          Dim nativeName As String = field.BreakdownInfo.GetMasterField.BreakdownInfo.MasterBreakdown.BreakdownMainField
          Dim breakdownFieldMnemonic As String = field.BreakdownInfo.GetMasterField.BreakdownInfo.MasterBreakdown.BreakdownByField
          ' A main column missing from the minutes map leaves the field's names untouched and
          ' returns at once.
          If Not Me.MinutesFields.ContainsKey(nativeName) Then
            Return
          End If
          Dim colDef As ColumnDefiner = Me.MinutesFields.Item(nativeName)
          ' Without a by-field the name is the main column's own name and the method returns
          ' before touching the subheader.
          If String.IsNullOrEmpty(breakdownFieldMnemonic) Then
            ' GroupSellingTotalPrice is named after LineSellingTotalPrice followed by the
            ' WbsField_Grouped resource text.
            If colDef.ColumnId = "GroupSellingTotalPrice" Then
              If multiLang Then
                Dim fieldName As MultilanguageString = Me.MinutesFields.Item("LineSellingTotalPrice").ShownNameAsMultiLanguageString
                fieldName = fieldName.Concat(" ")
                fieldName = fieldName.Concat(GetMultiLanguageStringForResource("WbsField_Grouped"))
                field.FieldNameMultilingual.RawString = fieldName.RawString
              Else
                field.FieldName = Me.MinutesFields.Item("LineSellingTotalPrice").ShownNameNoSlash("", False, False) & " " & My.Resources.WbsField_Grouped
              End If
            Else
              If multiLang Then
                field.FieldNameMultilingual.RawString = colDef.ShownNameAsMultiLanguageString.RawString
              Else
                field.FieldName = colDef.ShownNameNoSlash("", False, False)
              End If
            End If
            Return

          Else
            Dim fieldTotal As ColumnDefiner = Nothing
            ' The by-field may end with "#"; the mark is stripped to find the total column. When
            ' that column is not in the map the name is left as it was, but the subheader is still
            ' set below.
            If Me.MinutesFields.ContainsKey(breakdownFieldMnemonic.TrimEnd("#"c)) Then
              fieldTotal = Me.MinutesFields.Item(breakdownFieldMnemonic.TrimEnd("#"c))
              ' With the "#" mark the name also gets the WbsField_ExpressedInCurrency resource
              ' text appended after the total column's name.
              If breakdownFieldMnemonic.EndsWith("#") Then
                If multiLang Then
                  Dim fieldName As MultilanguageString = colDef.ShownNameAsMultiLanguageString
                  fieldName = fieldName.Concat(" ")
                  fieldName = fieldName.Concat(GetMultiLanguageStringForResource("WbsField_Overhead_For"))
                  fieldName = fieldName.Concat(" ")
                  fieldName = fieldName.Concat(fieldTotal.ShownNameAsMultiLanguageString)
                  fieldName = fieldName.Concat(" ")
                  fieldName = fieldName.Concat(GetMultiLanguageStringForResource("WbsField_ExpressedInCurrency"))
                  field.FieldNameMultilingual.RawString = fieldName.RawString

                Else
                  field.FieldName = colDef.ShownNameNoSlash("", False, False) & " " & My.Resources.WbsField_Overhead_For & " " & fieldTotal.ShownNameNoSlash("", False, False) & " " & My.Resources.WbsField_ExpressedInCurrency
                End If
              Else
                If multiLang Then
                  Dim fieldName As MultilanguageString = colDef.ShownNameAsMultiLanguageString
                  fieldName = fieldName.Concat(" ")
                  fieldName = fieldName.Concat(GetMultiLanguageStringForResource("WbsField_Overhead_For"))
                  fieldName = fieldName.Concat(" ")
                  fieldName = fieldName.Concat(fieldTotal.ShownNameAsMultiLanguageString)
                  field.FieldNameMultilingual.RawString = fieldName.RawString

                Else
                  field.FieldName = colDef.ShownNameNoSlash("", False, False) & " " & My.Resources.WbsField_Overhead_For & " " & fieldTotal.ShownNameNoSlash("", False, False)
                End If
              End If
            End If
          End If
          Dim discreteValue As String
          ' A master's subheader lists all its discrete values through GetDiscreteValuesAsString;
          ' a child's subheader is its own single value.
          If field.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField Then
            discreteValue = field.BreakdownInfo.MasterBreakdown.GetDiscreteValuesAsString
          Else
            discreteValue = field.BreakdownInfo.DiscreteValue.Value
          End If
          If multiLang Then
            field.SubHeaderMultilingual.RawString = discreteValue
          Else
            field.SubHeader = discreteValue
          End If

        Case WbsFieldKind.SpecialField
          '" Default special columns' names
          Dim fieldMnemonic As String = field.Mnemonic
          Dim nameFromMinutesField As Boolean = False
          ' Each known special mnemonic maps to a fixed header formula; the top-down columns share
          ' one name and differ in subheader.
          Select Case fieldMnemonic
            Case "_TopDownHours"
              field.FieldName = "=BoQXLS_TopDown"
              field.SubHeader = "=BoQXLS_TopDownHours"
            Case "_TopDownCostOfLabor"
              field.FieldName = "=BoQXLS_TopDown"
              field.SubHeader = "=BoQXLS_TopDownCostOfLabor"
            Case "_TopDownCostOfNonLabor"
              field.FieldName = "=BoQXLS_TopDown"
              field.SubHeader = "=BoQXLS_TopDownCostOfNonLabor"
            Case "_TopDownTotalCost"
              field.FieldName = "=BoQXLS_TopDown"
              field.SubHeader = "=BoQXLS_TopDownTotalCost"
            Case "_Owner"
              field.FieldName = "=BoQXLS_Owner"
              field.SubHeader = ""
            Case "_MergeId"
              field.FieldName = "=BoQXLS_MergeID"
              field.SubHeader = ""
            Case "_MergingDate"
              field.FieldName = "=BoQXLS_MergingDate"
              field.SubHeader = ""
            Case "_MergingVersion"
              field.FieldName = "=BoQXLS_MergingVersion"
              field.SubHeader = ""
            Case "_SourceFile"
              field.FieldName = "=BoQXLS_SourceFile"
              field.SubHeader = ""
            Case "_Document"
              field.FieldName = "=BoQXLS_Document"
              field.SubHeader = ""
            Case "_Workbook"
              field.FieldName = "=BoQXLS_Workbook"
              field.SubHeader = ""
            Case "_HasWBSVariables"
              field.FieldName = "=BoQXLS_HasWBSVariables"
              field.SubHeader = ""
            Case "_VariablesWorkbook"
              field.FieldName = "=BoQXLS_VariablesWorkbook"
              field.SubHeader = ""
            Case "TaskInGantt", "Gantt_Duration", "Gantt_StartDate", "Gantt_EndDate"
              Dim colDef As ColumnDefiner = Me.MinutesFields.Item(fieldMnemonic)
              If multiLang Then
                field.FieldNameMultilingual.RawString = colDef.ShownNameAsMultiLanguageString.RawString
              Else
                field.FieldName = colDef.ShownNameNoSlash("", False, False)
              End If
              nameFromMinutesField = True
            Case Else
              '" See similar code in WbsFieldValidator.GetDefaultFieldAllowedContexts
              Dim dummyStr As String = ""
              ' Unrecognised special names go through the language-column check; the text written
              ' into dummyStr is shown in parentheses after a line break. Example: a description
              ' column for which dummyStr becomes FR is named =BoQXLS_Description followed by a
              ' line break and "(FR)".
              Select Case WbsFieldValidator.GetMinuteSpecialLangColumnType(fieldMnemonic, dummyStr)
                Case WbsFieldValidator.MinuteSpecialLangColumnType.DescriptionLanguage
                  ' The quotes built here make the line break and language part a string literal
                  ' inside the header formula.
                  field.FieldName = "=BoQXLS_Description & """ & vbCrLf & "(" & dummyStr & ")"""
                  field.SubHeader = ""
                Case WbsFieldValidator.MinuteSpecialLangColumnType.UnitLanguage
                  field.FieldName = "=BoQXLS_Unit & """ & vbCrLf & "(" & dummyStr & ")"""
                  field.SubHeader = ""
              End Select
          End Select
          ' Gantt names are already set from the minutes map; all other special names copy the
          ' formula texts into the multilingual strings.
          If (Not nameFromMinutesField) AndAlso multiLang Then
            field.FieldNameMultilingual.RawString = field.FieldName
            field.SubHeaderMultilingual.RawString = field.SubHeader
          End If

        Case WbsFieldKind.ProgressField
          ' The referenced field is looked up in availableFields so this works on sets not yet
          ' stored in the repository.
          Dim progressField As WbsField = Me.GetReferencedFieldOfProgressField(field, availableFields)
          If progressField IsNot Nothing Then
            Dim rawFieldName As String = progressField.FieldNameMultilingual.RawString
            Dim rawSubheader As String = progressField.SubHeaderMultilingual.RawString
            ' The referenced field's default name is computed by running this method on it and its
            ' raw multilingual texts are restored afterwards, so the referenced field is left with
            ' its own names.
            Me.SetFieldDefaultNameAndSubheader(progressField, availableFields, multiLang)
            Dim name As New MultilanguageString(progressField.FieldNameMultilingual.RawString)
            ' FieldName is read before the raw strings are restored, so it holds the default name
            ' just computed.
            Dim subHeader As String = progressField.FieldName
            progressField.FieldNameMultilingual.RawString = rawFieldName
            progressField.SubHeaderMultilingual.RawString = rawSubheader
            If multiLang Then
              field.SubHeaderMultilingual.RawString = name.RawString
            Else
              field.SubHeader = subHeader
            End If
          End If
          ' Progress statement 1 is labelled as the estimate; any other number uses a progress
          ' label that calls GetVersionID with that number.
          If field.ProgressStatement = 1 Then
            field.FieldName = "=BoQXLS_Estimate"
          Else
            ' Example: statement 3 gives =BoQXLS_Progress & "3" & GetVersionID(3).
            field.FieldName = "=BoQXLS_Progress & """ & field.ProgressStatement.ToString & """ & GetVersionID(" & field.ProgressStatement.ToString & ")"
          End If
          If multiLang Then
            field.FieldNameMultilingual.RawString = field.FieldName
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Builds a multilingual string from one resource for the codes EN, FR, ES, NL and DE; a
    ''' language is set only when GetString returns a value for it.
    ''' </summary>
    Private Shared Function GetMultiLanguageStringForResource(resourceName As String) As MultilanguageString
      Dim languageByCode As New Dictionary(Of String, Globalization.CultureInfo)
      languageByCode.Add("EN", New Globalization.CultureInfo("EN"))
      languageByCode.Add("FR", New Globalization.CultureInfo("FR"))
      languageByCode.Add("ES", New Globalization.CultureInfo("ES"))
      languageByCode.Add("NL", New Globalization.CultureInfo("NL"))
      languageByCode.Add("DE", New Globalization.CultureInfo("DE"))
      Dim mls As New MultilanguageString("")
      For Each langCode In languageByCode.Keys
        ' ResourceManager looks the name up for the given culture and returns Nothing when the
        ' resource is not found.
        Dim translation As String = My.Resources.ResourceManager.GetString(resourceName, languageByCode.Item(langCode))
        If translation IsNot Nothing Then
          mls.SetText(translation, langCode)
        End If
      Next
      Return mls
    End Function

#Region "Expression evaluation"

    ''' <summary>
    ''' Text without a leading "=" is returned unchanged. A formula is put into the first cell of a
    ''' cached workbook in the current culture and the cell's displayed text is returned, for
    ''' example "=1+1" gives "2"; any error returns the input unchanged.
    ''' </summary>
    Public Function EvaluateLocalizedFormula(formula As String) As String
      Dim result As String = formula
      Try
        ' Only text starting with "=" is evaluated.
        If formula.StartsWith("=") Then
          ' The cached workbook is rebuilt when missing or when the current culture differs from
          ' the culture it was created with, so separators and function names are parsed in the
          ' current culture.
          If (Me.dummyWorkbookForFormulaEvaluattion Is Nothing) OrElse (Not Me.dummyWorkbookForFormulaEvaluattion.WorkbookSet.Culture.Equals(System.Windows.Forms.Application.CurrentCulture)) Then
            '" Caution: Format of value in locale->invariant->local formula conversion for some cultures can generate an error
            '" if decimal point is different from '.'
            If Me.dummyWorkbookForFormulaEvaluattion IsNot Nothing Then
              Me.dummyWorkbookForFormulaEvaluattion.Close()
            End If
            ' The old workbook is closed before the new one replaces it.
            Me.dummyWorkbookForFormulaEvaluattion = SpreadsheetGear.Factory.GetWorkbook(System.Windows.Forms.Application.CurrentCulture)
            Me.LocalizeWorkbookForWbs(Me.dummyWorkbookForFormulaEvaluattion)
          End If
          ' The same cell is reused for every call, each formula overwriting the previous one.
          Dim cell = dummyWorkbookForFormulaEvaluattion.Worksheets(0).Cells(0, 0)
          cell.Formula = formula
          ' Text gives the formatted display value, not the raw value.
          result = cell.Text
        End If
      Catch ex As Exception
      End Try
      Return result
    End Function
    ''' <summary>
    ''' Makes a workbook able to evaluate field formulas: copies every defined name from the
    ''' estimate's WBS workbook and registers the custom functions MultiLang, Num2Words,
    ''' GetVariableFromProgress, GetVariableFromVersion and GetVersionID.
    ''' </summary>
    Public Sub LocalizeWorkbookForWbs(workbook As SpreadsheetGear.IWorkbook)
      '" Add names from WBS workbook, for columns which are not referenced by regular names
      Dim wbk = workbook
      Dim nms = wbk.Names
      ' Each name is added on its own, so a name that fails to add does not stop the others.
      For Each kvp In Me.GetAllNamesFromWbsWorkbook
        Try
          nms.Add(kvp.Key, kvp.Value)
        Catch ex As Exception
          '' Maybe already exists or other problem
        End Try
      Next

      ' All registrations share one Try, so the first failing Add skips the remaining
      ' registrations and the full rebuild.
      Try
        '" Custom functions for definition of formulaes
        workbook.WorkbookSet.Add(New MultiLang(Me.Estimate.MyAPI))
        workbook.WorkbookSet.Add(New Num2Words(Me.Estimate.MyAPI))

        workbook.WorkbookSet.Add(New GetVariableFromProgress(Me.Estimate))
        workbook.WorkbookSet.Add(New GetVariableFromVersion(Me.Estimate))
        workbook.WorkbookSet.Add(New GetVersionID(Me.Estimate))
        ' Recalculates every formula so cells entered before the functions existed are evaluated
        ' again.
        workbook.WorkbookSet.CalculateFullRebuild()

      Catch ex As Exception
        ''' Already exists
      End Try
    End Sub
    ''' <summary>
    ''' Maps each defined name of the WBS workbook to its RefersTo text; returns an empty dictionary
    ''' when the estimate has no WBS workbook.
    ''' </summary>
    Private Function GetAllNamesFromWbsWorkbook() As IDictionary(Of String, String)
      Dim names As New Dictionary(Of String, String)
      Dim wbkwbk = Me.Estimate.GetWBSWorkbook
      If wbkwbk IsNot Nothing Then
        For Each nm As SpreadsheetGear.IName In CType(wbkwbk.Names, System.Collections.IEnumerable)
          Dim clr = nm.Name
          ' Names starting with an apostrophe get a second apostrophe in front.
          If clr.StartsWith("'") Then
            clr = "'" & clr
          End If
          ' Assignment by key, so a later name with the same key replaces the earlier one instead
          ' of throwing.
          names.Item(clr) = nm.RefersTo
        Next
      End If
      Return names
    End Function
    ''' <summary>
    ''' Same mapping as GetAllNamesFromWbsWorkbook minus print areas, print titles and names
    ''' starting with boqxls_, compared in lower case.
    ''' </summary>
    Private Function GetCustomNamesFromWbsWorkbook() As IDictionary(Of String, String)
      Dim names As New Dictionary(Of String, String)
      Dim wbkwbk = Me.Estimate.GetWBSWorkbook
      If wbkwbk IsNot Nothing Then
        For Each nm As SpreadsheetGear.IName In CType(wbkwbk.Names, System.Collections.IEnumerable)
          ' Names are lowered before matching, so the filter ignores case.
          If nm.Name.ToLower.EndsWith("print_area") Or nm.Name.ToLower.EndsWith("print_titles") _
          OrElse nm.Name.ToLower.StartsWith("boqxls_") Then
            Continue For
          End If
          Dim clr = nm.Name
          If clr.StartsWith("'") Then
            clr = "'" & clr
          End If
          names.Item(clr) = nm.RefersTo
        Next
      End If
      Return names
    End Function
#End Region

    ''' <summary>
    ''' WBS field definitions are imported from an estimate given as parameter. Existing fields are overwritten and new fields are added
    ''' so as to be identically defined as in the source estimate, also for all users.
    ''' </summary>
    ''' <param name="sourceRepository"></param>
    ''' <remarks></remarks>
    Public Sub ImportWbsFieldsFromRepository(sourceRepository As WbsFieldsRepository)
      ' Replaces this repository's definitions with the source's: admin definitions are copied,
      ' then per-user formatting for users present in both estimates. The work runs in a
      ' transaction owned here when none is pending, and the repaint queue is dropped in Finally
      ' so no repaint event is raised.
      Dim fldsDeletedOrUpdated As New List(Of WbsField)

      ' Validation, and with it AddField's permission checks, is off for the whole import and
      ' restored even on failure.
      Dim origValidatorEnabled As Boolean = Me.Validator.Enabled
      Try
        Me.Validator.Enabled = False

        ' Only a transaction opened here is committed or rolled back; a pending outer transaction
        ' is left to its owner.
        Dim hasOwnTransaction As Boolean = Not Me.Estimate.IsTransactionPending
        Try
          If hasOwnTransaction Then
            Me.Estimate.BeginTransaction("Import WBS fields from another estimate", False)
          End If

          '"Add administrator field definitions to the destination repository
          Me.Clear()
          ' Source objects are stored as they are, so until the Reload at the end both
          ' repositories hold the same WbsField instances.
          For Each sourceFld In sourceRepository.GetAllFields
            If (sourceFld.Kind = WbsFieldKind.BreakdownField) AndAlso (sourceFld.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByDiscreteValue) Then
              '" Ignore, will be added automatically as child of BreakdownField
            Else
              ' Children are skipped above because AddField on their master adds them.
              Me.AddField(sourceFld, "Admin")
            End If
          Next

          '" Add/overwrite user-specific (mostly formatting and visibility) data into destination repository
          Dim allFieldUsersInDestEstimate As IList(Of String) = Me.GetAllUsers()
          Dim allFieldUsersInSourceEstimate As List(Of String) = sourceRepository.GetAllUsersWithFieldsInfo
          ' Users listed in this estimate's profiles that also have formatting rows in the source.
          Dim usersMutualFieldUsers As IEnumerable(Of String) = allFieldUsersInDestEstimate.Intersect(allFieldUsersInSourceEstimate)
          ' Admin is skipped because its formatting was written by AddField above.
          For Each usr In usersMutualFieldUsers.Where(Function(user) user <> "Admin")
            ' Loads the source's field set as that user sees it, so user formatting rows override
            ' the admin ones.
            Dim srcFieldsFor1User As IDictionary(Of Integer, WbsField) = sourceRepository.LoadFieldsFromDB(usr)
            For Each fld In Me.GetAllFields.ToList  '" -Use ToList to avoid collection has been modified exception
              Dim fldDef As WbsField = Nothing
              ' FormattingOnly writes only that user's formatting rows, never definitions, and
              ' queues no repaint.
              If srcFieldsFor1User.TryGetValue(fld.NumericID, fldDef) Then
                Me.UpdateField(fldDef, usr, WbsFieldUpdateMode.FormattingOnly)
              End If
            Next
          Next
          ' Replaces the shared source instances with objects read from this estimate's database.
          Me.Reload()

          ' Committed only when this method opened the transaction.
          If hasOwnTransaction Then
            Me.Estimate.CommitTransaction(False, False)
          End If
        Catch ex As Exception
          If hasOwnTransaction Then
            Me.Estimate.RollbackTransaction(False)
          End If
          Throw
        End Try
      Finally
        Me.Validator.Enabled = origValidatorEnabled
        Me.ResetChangesScheduledForWbsRepaint()
      End Try
    End Sub

    ''' <summary>
    ''' Loads the field definitions and formatting for specified user 
    ''' </summary>
    ''' <param name="user"></param>
    ''' <returns></returns>
    Private Function LoadFieldsFromDB(user As String) As IDictionary(Of Integer, WbsField)
      ' Builds a fresh dictionary from the database for one user. Validation is off while objects
      ' are filled; any exception is swallowed and whatever was read up to that point is returned,
      ' so an empty or partial result can come from a read failure.
      Dim origValidatorEnabled = Me.Validator.Enabled
      Try
        '" Disable validation to avoid undefined column types error during upgrade
        Me.Validator.Enabled = False
        Dim fieldsForUser As New Dictionary(Of Integer, WbsField)

        '" Make sure we refer to DB field names that exist in admin profile only
        Select Case user
          Case ""
            ' An empty user means the current profile unless that is Admin or absent, in which
            ' case the admin rows (stored under the empty user) are read.
            If Me.Estimate.UserProfile IsNot Nothing AndAlso Not Me.Estimate.UserProfile.ProfileID = "Admin" Then
              user = Me.Estimate.UserProfile.ProfileID
            End If
          Case "Admin"
            ' Admin rows are stored under the empty user.
            user = ""
        End Select

        Dim fileVersion = Me.Estimate.LocalFileVersion
        If fileVersion = 0 Then
          Try
            fileVersion = Math.Round(New Decimal(Me.Estimate.GetInformationValue("#FileVersion#", False)), 2)
          Catch ex As Exception
          End Try
        End If

        Dim reader As SQLiteDataReader = Nothing
        Try
          '" We use a reader as data adapters fail if column incoming values do not match the name of the table columns
          reader = Me.Estimate.GetReader("SELECT * FROM WbsFieldsDefinition ORDER BY BreakdownMasterNumericId ASC")
          ' With no rows the definitions step is skipped but the formatting query still runs, and
          ' it finds no fields to attach to.
          If Not reader.HasRows Then
            reader.Close()
          Else

            ' Rows are ordered by BreakdownMasterNumericId, so masters saved with -1 come before
            ' children, which carry the positive ID of their master.
            While reader.Read()
              '' Build field definition
              Dim numericId = reader.GetInteger("NumericId")
              Dim dbBreakdownMasterNumericId = -1
              Dim fld As WbsField
              Dim dbFieldKind = reader.GetInteger("FieldKind")
              Dim fieldKind As WbsFieldKind
              ' Kind codes 0 to 4 match those written by SaveFieldToDB; only code 3 reads a master
              ' ID.
              Select Case dbFieldKind
                Case 0
                  fieldKind = WbsFieldKind.NativeField
                Case 1
                  fieldKind = WbsFieldKind.UserField
                Case 2
                  fieldKind = WbsFieldKind.SpecialField
                Case 3
                  fieldKind = WbsFieldKind.BreakdownField
                  dbBreakdownMasterNumericId = reader.GetInteger("BreakdownMasterNumericId")
                Case 4
                  fieldKind = WbsFieldKind.ProgressField
              End Select


              ' Any field without a master ID is created on its own; a child is created by its
              ' master.
              If dbBreakdownMasterNumericId < 0 Then
                '" Single or breakdown master field
                fld = WbsField.CreateInstance(Me.Estimate.MyAPI, Me, numericId, Nothing, fieldKind)
              Else
                Dim masterfld As WbsField = Nothing
                ' A child whose master has not been read is skipped and does not appear in the
                ' result.
                If Not fieldsForUser.TryGetValue(dbBreakdownMasterNumericId, masterfld) Then
                  '' If such field does not exist, perhaps the reader got it in wrong order (although sort condition has been set on master numeric ID)
                  Continue While
                End If
                Dim discreteValue As String = reader.GetString("BreakdownByValue")
                ' AddDiscreteValue both lists the value on the master and returns the child object
                ' with the stored ID.
                fld = masterfld.BreakdownInfo.MasterBreakdown.AddDiscreteValue(discreteValue, numericId)
              End If
              fld.Mnemonic = reader.GetString("Mnemonic")
              fld.FieldNameMultilingual.RawString = reader.GetString("FieldName")
              fld.SubHeaderMultilingual.RawString = reader.GetString("SubHeader")
              fld.Formula = reader.GetString("Formula")
              fld.HasFormula = reader.GetBooleanFromInteger("HasFormula")
              fld.ReturnValueToQuantityOfEstimate = reader.GetBooleanFromInteger("ReturnValueToQuantityEstimate")
              fld.ReturnValueToQuantityOfProgress = reader.GetBooleanFromInteger("ReturnValueToQuantityProgress")
              ' The database keeps hide flags, the object keeps visibility, hence the negation
              ' here and in SaveFieldToDB.
              fld.VisibleInEstimate = Not reader.GetBooleanFromInteger("HideInEstimate")
              fld.VisibleInProgress = Not reader.GetBooleanFromInteger("HideInProgress")
              ' Context columns hold the enum's integer value, cast back without checking.
              fld.EditContext = CType(reader.GetInteger("AllowEntry"), WbsFieldAllowedContext)
              fld.DisplayContext = CType(reader.GetInteger("AllowDisplay"), WbsFieldAllowedContext)
              fld.Comment = reader.GetString("Comment")
              Dim dtNotConverted As Boolean = False
              Try
                ' GetOrdinal throws IndexOutOfRangeException when the DataType column does not
                ' exist; the field then gets NativeDefault.
                If reader.GetOrdinal("DataType") >= 0 Then
                  dtNotConverted = True
                End If
              Catch ex As IndexOutOfRangeException
              End Try
              ' Codes 1 Text, 2 Number and 3 Date mirror SaveFieldToDB; any other code gives
              ' NativeDefault.
              If dtNotConverted Then
                Select Case reader.GetInteger("DataType")
                  Case 3
                    fld.DataType = WbsFieldDataType.Date
                  Case 2
                    fld.DataType = WbsFieldDataType.Number
                  Case 1
                    fld.DataType = WbsFieldDataType.Text
                  Case Else
                    fld.DataType = WbsFieldDataType.NativeDefault
                End Select
              Else
                fld.DataType = WbsFieldDataType.NativeDefault
              End If
              ' ProgressField holds the referenced field's mnemonic and ProgressLevel the
              ' statement number.
              fld.ProgressField = reader.GetString("ProgressField")
              fld.ProgressStatement = reader.GetInteger("ProgressLevel")
              fld.ConditionalFormula = reader.GetString("ConditionalFormat")
              ' Codes 0 to 4 mirror the values SaveFieldToDB writes; an unknown code leaves
              ' ShowInTotals as the new instance had it.
              Select Case reader.GetInteger("ShowInTotals")
                Case 0 'No
                  fld.ShowInTotals = FieldShowInTotalsKind.No
                Case 1 'Sum
                  fld.ShowInTotals = FieldShowInTotalsKind.Sum
                Case 2 'Formula
                  fld.ShowInTotals = FieldShowInTotalsKind.Formula
                Case 3 'Total
                  fld.ShowInTotals = FieldShowInTotalsKind.Total
                Case 4 'Nothing
                  fld.ShowInTotals = FieldShowInTotalsKind.Nothing
              End Select

              ' Main field, by-field and multiple-field settings only exist on the master row;
              ' unit and totals flags are read for masters and children.
              If fld.BreakdownInfo IsNot Nothing Then
                If dbBreakdownMasterNumericId < 0 Then
                  fld.BreakdownInfo.MasterBreakdown.BreakdownMainField = reader.GetString("BreakdownMainField")
                  fld.BreakdownInfo.MasterBreakdown.BreakdownByField = reader.GetString("BreakdownByField")
                  fld.BreakdownInfo.MasterBreakdown.ShowMultipleFields = reader.GetBooleanFromInteger("BreakdownByShowMultipleFields")
                End If
                ' Stored as integers and read as booleans through GetBooleanFromInteger.
                fld.BreakdownInfo.UseUnit = reader.GetBooleanFromInteger("BreakdownMainUseUnit")
                fld.BreakdownInfo.ShowTotals = reader.GetBooleanFromInteger("BreakdownMainShowTotals")
              End If

              ' Two rows with the same NumericId make Add throw; the outer catch then ends loading
              ' with the fields read so far.
              fieldsForUser.Add(fld.NumericID, fld)
            End While
            reader.Close()

          End If

          '" In formatting extract, load first admin definitions, then user
          Dim retrievalQuery As String
          ' The admin view reads only the admin rows.
          If user = "" Then
            retrievalQuery = String.Format("SELECT * FROM WbsFieldsFormatting WHERE User = '{0}'", user.Replace("'", "''"))
          Else
            ' A user view reads both admin and user rows, admin rows first, so user values
            ' overwrite the admin defaults as rows are applied. Quotes in the user name are
            ' doubled to keep the literal intact.
            retrievalQuery = String.Format(
            "
                    SELECT * FROM WbsFieldsFormatting
                    WHERE User = '{0}' OR User = ''
                    ORDER BY (CASE User
                       WHEN '' THEN 1
                       ELSE 100
                      END) ASC
                    ", user.Replace("'", "''"))
          End If

          ' The same reader variable is reused, so the Finally below closes whichever reader is
          ' open.
          reader = Me.Estimate.GetReader(retrievalQuery)
          If Not reader.HasRows Then
            reader.Close()
          Else
            While reader.Read()
              Dim numericId = reader.GetInteger("FieldNumericId")
              Dim fld As WbsField = Nothing
              ' Formatting rows for IDs with no loaded definition are ignored.
              If fieldsForUser.TryGetValue(numericId, fld) Then
                Dim usr As String = reader.GetString("User")
                Dim activeSection As WbsColumnSection = CType(reader.GetInteger("AffectedColumnSection"), WbsColumnSection)
                ' Each field has up to four formatting rows per user, one per WbsColumnSection
                ' value.
                Select Case activeSection
                  Case WbsColumnSection.Common
                    ' The admin hidden flag is taken only from the admin row; every Common row
                    ' then resets the user flag to it before the per-user check.
                    If usr = "" Then
                      '' Default admin values
                      fld.Formatting.HiddenByAdmin = reader.GetBooleanFromInteger("Hidden")
                    End If
                    '' Read the value, then adjust if user has selected otherwise
                    fld.Formatting.HiddenByUser = fld.Formatting.HiddenByAdmin
                    ' A column hidden by the admin stays hidden, so the user table is only
                    ' consulted for visible columns and only for a named user.
                    If (Not fld.Formatting.HiddenByAdmin) AndAlso (user <> "") Then
                      ' Matches on the NumericID text with Expanded = 1, the same key
                      ' SaveFieldHiddenByUserInfoToDB writes.
                      Dim cmdUserHiddenColumns As New SQLiteCommand("Select ColumnID From HiddenColumns Where User = @user AND ColumnID = @columnId AND Expanded = 1", Me.Estimate.EstimateConnection)
                      cmdUserHiddenColumns.Parameters.AddWithValue("@user", user)
                      cmdUserHiddenColumns.Parameters.AddWithValue("@columnId", fld.NumericID.ToString)
                      If cmdUserHiddenColumns.ExecuteScalar IsNot Nothing Then
                        fld.Formatting.HiddenByUser = True
                      End If
                    End If

                    ' Position, width and collapsed state come from the last Common row applied,
                    ' which is the user's row when it exists.
                    fld.Formatting.ColumnPosition = reader.GetInteger("ColumnPosition")
                    fld.Formatting.ColumnWidth = reader.GetInteger("Width")
                    fld.Formatting.Collapsed = reader.GetBooleanFromInteger("Collapsed")

                  Case WbsColumnSection.Header1
                    ' Header rows carry only basic cell formatting; the data row below adds number
                    ' format and fill.
                    SetBasicCellFormattingFromDataReader(reader, fld.Formatting.Header1Formatting)

                  Case WbsColumnSection.Header2
                    SetBasicCellFormattingFromDataReader(reader, fld.Formatting.Header2Formatting)

                  Case WbsColumnSection.Data
                    ' Data rows are read with the extended reader that also fills number format,
                    ' background and pattern.
                    SetCellFormattingFromDataReader(reader, fld.Formatting.DataFormatting)
                End Select
              Else
                '' WBS field was deleted by a newer QDV version
              End If
            End While
            reader.Close()
          End If
        Catch ex As Exception
          '' Probably due to file incompatibility errors.
        Finally
          ' Closes a reader left open by an exception in either step.
          If (reader IsNot Nothing) AndAlso (Not reader.IsClosed) Then
            reader.Close()
          End If

        End Try

        ' The dictionary is returned even when loading stopped early.
        Return fieldsForUser
      Finally
        ' The validator state is restored whatever happened above.
        Me.Validator.Enabled = origValidatorEnabled
      End Try
    End Function
    ''' <summary>
    ''' Removes the definition, the formatting, the hidden state and the column profiles of a field from the DB.
    ''' </summary>
    ''' <param name="field"></param>
    ''' <remarks></remarks>
    Private Sub DeleteFieldFromDB(field As WbsField)
      ' Removes a field's rows from every table that refers to it; DeleteField calls it before
      ' removing the field from the dictionary.
      Dim numericId = field.NumericID
      Dim cmd As New SQLiteCommand("", Me.Estimate.EstimateConnection)
      ' NumericID is an integer, so it is placed directly into the statement text.
      cmd.CommandText = String.Format("Delete from WbsFieldsDefinition where NumericId ={0}", numericId)
      cmd.ExecuteNonQuery()
      cmd.CommandText = String.Format("Delete from WbsFieldsFormatting where FieldNumericId ={0}", numericId)
      cmd.ExecuteNonQuery()
      ' Only expanded-sheet hidden entries, for every user, are removed.
      cmd.CommandText = String.Format("Delete From HiddenColumns Where Expanded = 1 AND ColumnID = {0}", numericId)
      cmd.ExecuteNonQuery()

      '" In case the user profile columns have not been deleted (they have some formatting)
      Dim mnem As String = field.Mnemonic
      ' The alternate kind is needed for the column profile key; for a child it is computed
      ' through its master, so the master must still be reachable.
      Dim altKind As String = Me.GetFieldAlternateKind(field)
      Dim altID As String = ""
      ' Level 3 tab B column profiles are keyed by mnemonic, alternate kind and an empty third ID,
      ' matching GetColumnProfileInExpandedWbs.
      cmd.CommandText = "Delete from UserProfileCols Where TabID = 'B' And Level = 3 And ColumnID1 = @mnem And ColumnID2 = @altKind And ColumnID3 = @altID"
      cmd.Parameters.Clear()
      cmd.Parameters.AddWithValue("@mnem", If(mnem, ""))
      cmd.Parameters.AddWithValue("@altKind", If(altKind, ""))
      cmd.Parameters.AddWithValue("@altID", altID)
      cmd.ExecuteNonQuery()
      ' Free-column data is keyed by mnemonic and only exists for user and special fields.
      If (field.Kind = WbsFieldKind.UserField) OrElse (field.Kind = WbsFieldKind.SpecialField) Then
        cmd.CommandText = "Delete from DataBoQFreeCols where ColumnID = @columnId"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@columnId", If(field.Mnemonic, ""))
        cmd.ExecuteNonQuery()
      End If
    End Sub

    ''' <summary>
    ''' Returns a cached adapter with a command builder for WbsFieldsDefinition, rebuilt when the
    ''' estimate's connection object has changed; SaveFieldToDB swaps its SELECT text before each
    ''' Fill.
    ''' </summary>
    Private Function GetWbsFieldsDefinitionDataAdapter() As SQLiteDataAdapter
      '' Create or reinitialize field definitions adapters because of undetermined close of estimate
      If (Me._DaWbsFieldsDefinition Is Nothing) OrElse (Me._DaWbsFieldsDefinition.SelectCommand.Connection IsNot Me.Estimate.EstimateConnection) Then
        ' The previous adapter is disposed before being replaced.
        If Me._DaWbsFieldsDefinition IsNot Nothing Then
          Me._DaWbsFieldsDefinition.Dispose()
        End If
        ' RowId is selected so the command builder has a key to build UPDATE statements from.
        Me._DaWbsFieldsDefinition = New SQLiteDataAdapter("Select RowId,* FROM WbsFieldsDefinition", Me.Estimate.EstimateConnection)
        Me._cmdBuilderWbsFieldsDefinition = New SQLiteCommandBuilder(Me._DaWbsFieldsDefinition)
      End If
      Return Me._DaWbsFieldsDefinition
    End Function
    ''' <summary>
    ''' Kept in a field so the builder stays attached to its adapter and keeps supplying the insert
    ''' and update commands used by Update.
    ''' </summary>
    Private _cmdBuilderWbsFieldsDefinition As SQLiteCommandBuilder
    Private _DaWbsFieldsDefinition As SQLiteDataAdapter = Nothing

    ''' <summary>
    ''' Same caching and rebuild rule as the definitions adapter, for WbsFieldsFormatting.
    ''' </summary>
    Private Function GetWbsFieldsFormattingDataAdapter() As SQLiteDataAdapter
      '' Create or reinitialize field formatting adapters because of undetermined close of estimate
      If (Me._DaWbsFieldsFormatting Is Nothing) OrElse (Me._DaWbsFieldsFormatting.SelectCommand.Connection IsNot Me.Estimate.EstimateConnection) Then
        If Me._DaWbsFieldsFormatting IsNot Nothing Then
          Me._DaWbsFieldsFormatting.Dispose()
        End If
        ' RowId is selected for the same reason as in the definitions adapter.
        Me._DaWbsFieldsFormatting = New SQLiteDataAdapter("Select RowId,* FROM WbsFieldsFormatting", Me.Estimate.EstimateConnection)
        Me._cmdBuilderWbsFieldsFormatting = New SQLiteCommandBuilder(Me._DaWbsFieldsFormatting)
      End If
      Return Me._DaWbsFieldsFormatting
    End Function
    Private _cmdBuilderWbsFieldsFormatting As SQLiteCommandBuilder
    Private _DaWbsFieldsFormatting As SQLiteDataAdapter = Nothing

    ''' <summary>
    ''' Persists optionally the definition or the formatting of a field for one user.
    ''' </summary>
    Private Sub SaveFieldToDB(field As WbsField, user As String, saveMode As WbsFieldUpdateMode)
      '' Make sure we refer to DB field names that exist in admin profile only
      Select Case user
        ' The same user mapping as LoadFieldsFromDB, so rows are written under the key they are
        ' read back with.
        Case ""
          If Me.Estimate.UserProfile IsNot Nothing AndAlso Not Me.Estimate.UserProfile.ProfileID = "Admin" Then
            user = Me.Estimate.UserProfile.ProfileID
          End If
        ' Admin rows are stored under the empty user.
        Case "Admin"
          user = ""
      End Select

      Dim daDef As SQLiteDataAdapter = Nothing
      Dim daFomat As SQLiteDataAdapter = Nothing
      Try
        ' Both adapters are obtained up front, so a connection change rebuilds them before any
        ' write.
        daDef = GetWbsFieldsDefinitionDataAdapter()
        daFomat = GetWbsFieldsFormattingDataAdapter()

        Dim dt As New DataTable
        Dim drow As DataRow

        '" Configure update based on the subject of the save 
        Dim changeDefinition As Boolean = False
        Dim changeFormatting As Boolean = False
        ' Decides which of the two parts below run.
        Select Case saveMode
          Case WbsFieldUpdateMode.DefinitionOnly
            changeDefinition = True
          Case WbsFieldUpdateMode.DefinitionAndFormatting
            changeDefinition = True
            changeFormatting = True
          Case WbsFieldUpdateMode.FormattingOnly
            changeFormatting = True
        End Select

        '' Field definitions must be done only for admin
        If user = "" Then
          ' Definitions are written only for the admin key; a named user with DefinitionOnly
          ' writes nothing at all.
          If changeDefinition Then
            ' Upsert: the existing row for this NumericId is loaded, or an empty row is appended
            ' and becomes an insert on Update.
            Dim sqlDef = String.Format("SELECT RowId,* FROM WbsFieldsDefinition WHERE NumericId = {0}", field.NumericID)
            daDef.SelectCommand.CommandText = sqlDef
            daDef.Fill(dt)
            ' An empty result means the field has never been saved.
            If dt.Rows.Count <= 0 Then
              dt.Rows.Add()
            End If
            drow = dt.Rows(0)

            ' Every column is set from the object, so the row always reflects the whole
            ' definition.
            drow("NumericId") = field.NumericID
            drow("Mnemonic") = field.Mnemonic
            drow("FieldName") = field.FieldNameMultilingual.RawString
            drow("SubHeader") = field.SubHeaderMultilingual.RawString

            drow("Formula") = field.Formula
            drow("HasFormula") = BooleanToSqlInteger(field.HasFormula)
            drow("ReturnValueToQuantityEstimate") = BooleanToSqlInteger(field.ReturnValueToQuantityOfEstimate)
            drow("ReturnValueToQuantityProgress") = BooleanToSqlInteger(field.ReturnValueToQuantityOfProgress)
            ' Visibility is stored inverted as hide flags.
            drow("HideInEstimate") = BooleanToSqlInteger(Not field.VisibleInEstimate)
            drow("HideInProgress") = BooleanToSqlInteger(Not field.VisibleInProgress)
            ' Kind codes 0 to 4, read back by LoadFieldsFromDB.
            Select Case field.Kind
              Case WbsFieldKind.NativeField
                drow("FieldKind") = 0
              Case WbsFieldKind.UserField
                drow("FieldKind") = 1
              Case WbsFieldKind.SpecialField
                drow("FieldKind") = 2
              Case WbsFieldKind.BreakdownField
                drow("FieldKind") = 3
              Case WbsFieldKind.ProgressField
                drow("FieldKind") = 4
            End Select

            ' Contexts are stored as the enum's integer value.
            drow("AllowEntry") = Convert.ToInt32(field.EditContext)
            drow("AllowDisplay") = Convert.ToInt32(field.DisplayContext)
            drow("Comment") = field.Comment
            ' Data type codes: 0 NativeDefault, 1 Text, 2 Number, 3 Date.
            Select Case field.DataType
              Case WbsFieldDataType.NativeDefault
                drow("DataType") = 0
              Case WbsFieldDataType.Date
                drow("DataType") = 3
              Case WbsFieldDataType.Number
                drow("DataType") = 2
              Case WbsFieldDataType.Text
                drow("DataType") = 1
            End Select

            drow("ProgressField") = field.ProgressField
            drow("ProgressLevel") = field.ProgressStatement
            drow("ConditionalFormat") = field.ConditionalFormula
            Select Case field.ShowInTotals
              Case FieldShowInTotalsKind.No
                drow("ShowInTotals") = 0
              Case FieldShowInTotalsKind.Sum
                drow("ShowInTotals") = 1
              Case FieldShowInTotalsKind.Formula
                drow("ShowInTotals") = 2
              Case FieldShowInTotalsKind.Total
                drow("ShowInTotals") = 3
              Case FieldShowInTotalsKind.Nothing
                drow("ShowInTotals") = 4
            End Select

            ' Only breakdown fields fill the breakdown columns; other fields leave them as the row
            ' already had them.
            If field.BreakdownInfo IsNot Nothing Then
              If field.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField Then
                ' Masters store -1, which sorts them before their children when LoadFieldsFromDB
                ' orders by this column.
                drow("BreakdownMasterNumericId") = -1
                drow("BreakdownMainField") = field.BreakdownInfo.MasterBreakdown.BreakdownMainField
                drow("BreakdownByField") = field.BreakdownInfo.MasterBreakdown.BreakdownByField
                drow("BreakdownByShowMultipleFields") = BooleanToSqlInteger(field.BreakdownInfo.MasterBreakdown.ShowMultipleFields)
              Else
                ' Children store their master's ID and their own value, from which
                ' LoadFieldsFromDB rebuilds them through the master.
                drow("BreakdownMasterNumericId") = field.BreakdownInfo.DiscreteValue.MasterBreakdownField.NumericID
                drow("BreakdownByValue") = field.BreakdownInfo.DiscreteValue.Value
              End If
              drow("BreakdownMainUseUnit") = BooleanToSqlInteger(field.BreakdownInfo.UseUnit)
              drow("BreakdownMainShowTotals") = BooleanToSqlInteger(field.BreakdownInfo.ShowTotals)
            End If

            ' Update issues the INSERT or UPDATE generated by the command builder.
            daDef.Update(dt)
          End If
        End If


        '" Update formatting data
        If changeFormatting Then
          ' Four formatting rows are upserted per field and user, one per section; the same
          ' DataTable is cleared and reused for each.
          Dim activeSection As WbsColumnSection


          '" User / Admin Basic
          activeSection = WbsColumnSection.Common
          ' The user name is quoted inline with quotes doubled; the section is stored as the
          ' enum's integer value.
          daFomat.SelectCommand.CommandText = String.Format("SELECT RowId,* FROM WbsFieldsFormatting WHERE FieldNumericId = {0} AND User = '{1}' AND AffectedColumnSection = {2}", field.NumericID, user.Replace("'", "''"), Convert.ToInt32(activeSection))
          dt.Clear()
          daFomat.Fill(dt)
          ' Missing rows are appended and inserted, existing ones updated.
          If dt.Rows.Count <= 0 Then
            dt.Rows.Add()
          End If
          drow = dt.Rows(0)
          drow("User") = user
          drow("FieldNumericId") = field.NumericID
          drow("AffectedColumnSection") = Convert.ToInt32(activeSection)
          drow("ColumnPosition") = field.Formatting.ColumnPosition
          drow("Width") = field.Formatting.ColumnWidth
          ' The admin hidden flag lives in this row; a user's own choice is kept in HiddenColumns
          ' instead.
          If user = "" Then
            drow("Hidden") = BooleanToSqlInteger(field.Formatting.HiddenByAdmin)
          Else
            ' Runs immediately, before this row's Update.
            SaveFieldHiddenByUserInfoToDB(field, user)
          End If
          drow("Collapsed") = BooleanToSqlInteger(field.Formatting.Collapsed)
          ' Writes the Common row.
          daFomat.Update(dt)

          '' User / Admin Header1
          activeSection = WbsColumnSection.Header1
          ' Header1 row: alignment, colours, font and text options only.
          daFomat.SelectCommand.CommandText = String.Format("SELECT RowId,* FROM WbsFieldsFormatting WHERE FieldNumericId = {0} AND User = '{1}' AND AffectedColumnSection = {2}", field.NumericID, user.Replace("'", "''"), Convert.ToInt32(activeSection))
          dt.Clear()
          daFomat.Fill(dt)
          If dt.Rows.Count <= 0 Then
            dt.Rows.Add()
          End If
          drow = dt.Rows(0)
          drow("User") = user
          drow("FieldNumericId") = field.NumericID
          drow("AffectedColumnSection") = Convert.ToInt32(activeSection)
          ' The basic writer fills the header row's alignment, colour, text and font columns.
          SetDataRowWithBasicCellFormatting(drow, field.Formatting.Header1Formatting)
          daFomat.Update(dt)

          '" User / Admin Header2
          activeSection = WbsColumnSection.Header2
          ' Header2 row, written the same way as Header1.
          daFomat.SelectCommand.CommandText = String.Format("SELECT RowId,* FROM WbsFieldsFormatting WHERE FieldNumericId = {0} AND User = '{1}' AND AffectedColumnSection = {2}", field.NumericID, user.Replace("'", "''"), Convert.ToInt32(activeSection))
          dt.Clear()
          daFomat.Fill(dt)
          If dt.Rows.Count <= 0 Then
            dt.Rows.Add()
          End If
          drow = dt.Rows(0)
          drow("User") = user
          drow("FieldNumericId") = field.NumericID
          drow("AffectedColumnSection") = Convert.ToInt32(activeSection)
          SetDataRowWithBasicCellFormatting(drow, field.Formatting.Header2Formatting)
          daFomat.Update(dt)

          '" User / Admin Data
          activeSection = WbsColumnSection.Data
          ' Data row, which also carries number format and fill.
          daFomat.SelectCommand.CommandText = String.Format("SELECT RowId,* FROM WbsFieldsFormatting WHERE FieldNumericId = {0} AND User = '{1}' AND AffectedColumnSection = {2}", field.NumericID, user.Replace("'", "''"), Convert.ToInt32(activeSection))
          dt.Clear()
          daFomat.Fill(dt)
          If dt.Rows.Count <= 0 Then
            dt.Rows.Add()
          End If
          drow = dt.Rows(0)
          drow("User") = user
          drow("FieldNumericId") = field.NumericID
          drow("AffectedColumnSection") = Convert.ToInt32(activeSection)
          ' The extended writer adds number format, background and pattern columns to the basic
          ' ones.
          SetDataRowWithCellFormatting(drow, field.Formatting.DataFormatting)
          daFomat.Update(dt)
        End If


      Catch ex As Exception
        ' Any failure, including one in the hidden-column write, is rethrown as QDAPIException
        ' with code 30166 and the cause as inner exception.
        Throw New QDAPIException(30166, ex)
      End Try
    End Sub
    ''' <summary>
    ''' Stores the hidden state chosen by a user for a field in the HiddenColumns table.
    ''' </summary>
    ''' <param name="field"></param>
    ''' <param name="dbUser"></param>
    ''' <remarks></remarks>
    Private Sub SaveFieldHiddenByUserInfoToDB(field As WbsField, dbUser As String)
      ' Keeps at most one HiddenColumns row per user and field for the expanded sheet: inserts
      ' when hidden and not yet present, deletes otherwise, so repeated calls give the same
      ' result.
      Dim cmd As New SQLiteCommand("", Me.Estimate.EstimateConnection)
      ' The INSERT ... SELECT ... WHERE NOT EXISTS form avoids a duplicate row without a separate
      ' lookup.
      If field.Formatting.HiddenByUser Then
        cmd.CommandText =
            "
                INSERT INTO HiddenColumns (User, ColumnID, Expanded) SELECT @user, @columnId, 1
                WHERE NOT EXISTS (
                    SELECT 1 FROM HiddenColumns WHERE User = @user AND ColumnID = @columnId AND Expanded = 1
                );"
      Else
        ' Deleting a row that does not exist is harmless, so no check is needed.
        cmd.CommandText = "DELETE FROM HiddenColumns WHERE User = @user AND ColumnID = @columnId AND Expanded = 1"
      End If
      cmd.Parameters.AddWithValue("@user", dbUser)
      ' Parameters are bound after the text is chosen, since both statements use the same names.
      cmd.Parameters.AddWithValue("@columnId", field.NumericID)
      cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Writes the basic formatting columns of a row. With no Font set, FontStyles, FontSize and
    ''' FontName are not written, so an existing row keeps its old values and a new row gets the
    ''' column defaults.
    ''' </summary>
    Private Shared Sub SetDataRowWithBasicCellFormatting(drow As DataRow, formatting As BasicCellFormatting)
      drow("HAlign") = CByte(formatting.HorizontalAlign)
      drow("VAlign") = CByte(formatting.VerticalAlign)
      ' Colours are stored as signed ARGB integers and read back through FromArgb.
      drow("ForeColor") = formatting.ForeColor.ToArgb
      drow("TextWrap") = BooleanToSqlInteger(formatting.WrapText)
      drow("ShrinkToFit") = BooleanToSqlInteger(formatting.ShrinkToFit)
      drow("MergeCells") = BooleanToSqlInteger(formatting.MergeCells)
      drow("Orientation") = formatting.Orientation

      '' Bit field
      '01: bold, 02: Italic, 04: Strikeout, 08: underline, 16: superscript,32: subscript
      Dim fontStyles As ColumnFontStyles = ColumnFontStyles.None
      ' Superscript and Subscript are packed into FontStyles too, so they are only stored when a
      ' font is present.
      If formatting.Font IsNot Nothing Then
        If formatting.Font.Bold Then
          fontStyles = fontStyles Or ColumnFontStyles.Bold
        End If
        If formatting.Font.Italic Then
          fontStyles = fontStyles Or ColumnFontStyles.Italic
        End If
        If formatting.Font.Strikeout Then
          fontStyles = fontStyles Or ColumnFontStyles.Strikeout
        End If
        If formatting.Font.Underline Then
          fontStyles = fontStyles Or ColumnFontStyles.Underline
        End If
        If formatting.Superscript Then
          fontStyles = fontStyles Or ColumnFontStyles.Superscript
        End If
        If formatting.Subscript Then
          fontStyles = fontStyles Or ColumnFontStyles.Subscript
        End If
        ' Example: a bold, underlined font is stored as 1 + 8 = 9.
        drow("FontStyles") = Convert.ToInt32(fontStyles)

        ' SizeInPoints is stored as given; the reader reads it back as an integer.
        drow("FontSize") = formatting.Font.SizeInPoints
        drow("FontName") = formatting.Font.Name
      End If
      ' Underline styles are stored as codes 0 to 4; any other style leaves the column unchanged.
      Select Case formatting.UnderlineStyle
        Case SpreadsheetGear.UnderlineStyle.None
          drow("FontUnderlineStyle") = 0
        Case SpreadsheetGear.UnderlineStyle.Single
          drow("FontUnderlineStyle") = 1
        Case SpreadsheetGear.UnderlineStyle.Double
          drow("FontUnderlineStyle") = 2
        Case SpreadsheetGear.UnderlineStyle.SingleAccounting
          drow("FontUnderlineStyle") = 3
        Case SpreadsheetGear.UnderlineStyle.DoubleAccounting
          drow("FontUnderlineStyle") = 4
      End Select
    End Sub
    ''' <summary>
    ''' Adds the data-row columns on top of the basic ones.
    ''' </summary>
    Private Shared Sub SetDataRowWithCellFormatting(drow As DataRow, formatting As CellFormatting)
      SetDataRowWithBasicCellFormatting(drow, formatting)
      drow("NumberFormat") = formatting.NumberFormat

      ' The fill colours are stored as ARGB integers like the text colour.
      drow("BackColor") = formatting.BackgroundColor.ToArgb

      drow("PatternColor") = formatting.PatternColor.ToArgb
      drow("PatternStyle") = Convert.ToInt32(formatting.PatternStyle)
    End Sub
    ''' <summary>
    ''' Inverse of SetDataRowWithBasicCellFormatting. Example: FontStyles 9 gives a bold, underlined
    ''' System.Drawing font; bits 16 and 32 set Superscript and Subscript instead of a font style.
    ''' </summary>
    Private Shared Sub SetBasicCellFormattingFromDataReader(reader As DbDataReader, formatting As BasicCellFormatting)
      formatting.HorizontalAlign = CType(CByte(reader.GetInteger("HAlign")), Qdv.CommonApi.ColumnHalign)
      formatting.VerticalAlign = CType(CByte(reader.GetInteger("VAlign")), Qdv.CommonApi.ColumnValign)
      ' The ARGB integer is turned back into a colour through SpreadsheetGear's colour type and
      ' then converted.
      formatting.ForeColor = CType(SpreadsheetGear.Drawing.Color.FromArgb(reader.GetInteger("ForeColor")), System.Drawing.Color)
      formatting.WrapText = reader.GetBooleanFromInteger("TextWrap")
      formatting.ShrinkToFit = reader.GetBooleanFromInteger("ShrinkToFit")
      formatting.MergeCells = reader.GetBooleanFromInteger("MergeCells")
      formatting.Orientation = reader.GetInteger("Orientation")

      '' Bit field
      '01: bold, 02: Italic, 04: Strikeout, 08: underline, 16: superscript,32: subscript
      Dim drawingFontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
      ' Stored bit flags are cast to ColumnFontStyles and tested one by one.
      Dim fontFormat As ColumnFontStyles = CType(reader.GetInteger("FontStyles"), ColumnFontStyles)
      If (fontFormat And ColumnFontStyles.Bold) <> 0 Then
        drawingFontStyle = drawingFontStyle Or System.Drawing.FontStyle.Bold
      End If
      If (fontFormat And ColumnFontStyles.Italic) <> 0 Then
        drawingFontStyle = drawingFontStyle Or System.Drawing.FontStyle.Italic
      End If
      If (fontFormat And ColumnFontStyles.Strikeout) <> 0 Then
        drawingFontStyle = drawingFontStyle Or System.Drawing.FontStyle.Strikeout
      End If
      If (fontFormat And ColumnFontStyles.Underline) <> 0 Then
        drawingFontStyle = drawingFontStyle Or System.Drawing.FontStyle.Underline
      End If
      ' These two flags are kept on the formatting object, not on the font.
      formatting.Superscript = (fontFormat And ColumnFontStyles.Superscript) <> 0
      formatting.Subscript = (fontFormat And ColumnFontStyles.Subscript) <> 0

      ' The size is read as an integer before the font is built.
      Dim fontSizeInPts As Integer = reader.GetInteger("FontSize")
      Dim fontFaceName As String = reader.GetString("FontName")
      Try
        ' If the font cannot be built, for example from an unusable name, the previous Font is
        ' kept.
        formatting.Font = New System.Drawing.Font(fontFaceName, CSng(fontSizeInPts), drawingFontStyle)
      Catch ex As Exception
      End Try
      ' Codes 0 to 4 mirror the writer; any other code leaves UnderlineStyle as it was.
      Select Case reader.GetInteger("FontUnderlineStyle")
        Case 0
          formatting.UnderlineStyle = SpreadsheetGear.UnderlineStyle.None
        Case 1
          formatting.UnderlineStyle = SpreadsheetGear.UnderlineStyle.Single
        Case 2
          formatting.UnderlineStyle = SpreadsheetGear.UnderlineStyle.Double
        Case 3
          formatting.UnderlineStyle = SpreadsheetGear.UnderlineStyle.SingleAccounting
        Case 4
          formatting.UnderlineStyle = SpreadsheetGear.UnderlineStyle.DoubleAccounting
      End Select

    End Sub
    ''' <summary>
    ''' Adds number format, background and pattern to the basic reader's result.
    ''' </summary>
    Private Shared Sub SetCellFormattingFromDataReader(reader As DbDataReader, formatting As CellFormatting)
      SetBasicCellFormattingFromDataReader(reader, formatting)

      formatting.NumberFormat = reader.GetString("NumberFormat")
      formatting.BackgroundColor = CType(SpreadsheetGear.Drawing.Color.FromArgb(reader.GetInteger("BackColor")), System.Drawing.Color)

      formatting.PatternColor = CType(SpreadsheetGear.Drawing.Color.FromArgb(reader.GetInteger("PatternColor")), System.Drawing.Color)
      formatting.PatternStyle = CType(reader.GetInteger("PatternStyle"), SpreadsheetGear.Pattern)
    End Sub

    ''' <summary>
    ''' Booleans are stored as 1 for True and 0 for False.
    ''' </summary>
    Private Shared Function BooleanToSqlInteger(value As Boolean) As Integer
      If value Then
        Return 1
      End If
      Return 0
    End Function
    ''' <summary>
    ''' Any non-zero value counts as True.
    ''' </summary>
    Private Shared Function SqlIntegerToBoolean(value As Integer) As Boolean
      Return Not value = 0
    End Function

#Region "Wbs Workbook-based import methods (for Expanded sheet)"
    ''' <summary>
    ''' Pairs a field read from the expanded sheet with its first column and the number of columns
    ''' it spans; FindMasterBreakdownFieldForColumn uses the span to tell whether a later column
    ''' belongs to a master.
    ''' </summary>
    Private Class WbsFieldColumnInfo
      Public Property Field As WbsField
      Public Property Column As Integer
      ''' <summary>
      ''' A span above 1 only occurs for multi-column breakdown masters.
      ''' </summary>
      Public Property ColumnCount As Integer = 1

      Public Sub New(fieldDefinition As WbsField, columnIndex As Integer, columnSpan As Integer)
        Me.Field = fieldDefinition
        Me.Column = columnIndex
        Me.ColumnCount = columnSpan
      End Sub
    End Class

    ''' <summary>
    ''' Imports fields formatted in the WBS workbook. Existing fields matched by numeric ID are overwritten when requested
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ImportWbsFieldsFromWbsWorkbook(overwriteExisting As Boolean) As IEnumerable(Of WbsField)
      ' Reads the field definitions laid out in the estimate's WBS workbook and stores them:
      ' unknown IDs are added as admin fields, known ones are overwritten only when
      ' overwriteExisting is True. Returns the fields actually added or overwritten; the repaint
      ' queue is dropped in Finally, so the caller has to refresh the WBS itself.
      Dim importedFields As New List(Of WbsField)

      Dim origValidatorEnabled As Boolean = Me.Validator.Enabled
      Try
        Me.Validator.Enabled = False

        ' Extraction happens before any transaction, so reading the sheet does not touch the
        ' database.
        Dim newFields As IEnumerable(Of WbsField) = Me.GetWbsFieldsFromWbsWorkbook(Me.Estimate.WBSWorkbook)
        ' Joins a pending transaction instead of opening a nested one.
        Dim hasOwnTransaction As Boolean = Not Me.Estimate.IsTransactionPending
        Try
          If hasOwnTransaction Then
            Me.Estimate.BeginTransaction("Import WBS fields from expanded WBS worksheet", False)
          End If
          ' Stays empty when no profile is loaded; in that case the formatting-only update below
          ' resolves the empty user to the admin rows again.
          Dim userNameOrIndicator As String = ""
          If Me.Estimate.UserProfile IsNot Nothing Then
            userNameOrIndicator = Me.Estimate.UserProfile.ProfileID
          End If
          For Each fld In newFields
            ' Fields are matched with the repository by NumericID, the value read from row 1 of
            ' the column or assigned during extraction.
            If Me.GetField(fld.NumericID) IsNot Nothing Then
              If overwriteExisting Then
                ' Definitions are always written as admin.
                Me.UpdateField(fld, "Admin", WbsFieldUpdateMode.DefinitionAndFormatting)
                If userNameOrIndicator <> "Admin" Then
                  ' A non-admin profile also gets its own formatting rows copied from the sheet.
                  Me.UpdateField(fld, WbsFieldUpdateMode.FormattingOnly)
                End If
                importedFields.Add(fld)
              End If
            Else
              ' AddField on a master also adds its children.
              Me.AddField(fld, "Admin")
              If userNameOrIndicator <> "Admin" Then
                Me.UpdateField(fld, WbsFieldUpdateMode.FormattingOnly)
              End If
              importedFields.Add(fld)
            End If
          Next
          If hasOwnTransaction Then
            Me.Estimate.CommitTransaction(False, False)
          End If
        Catch ex As Exception
          If hasOwnTransaction Then
            Me.Estimate.RollbackTransaction(False)
          End If
          Throw
        End Try
      Finally
        Me.Validator.Enabled = origValidatorEnabled
        '" This repaint of change needs to be done instead by app level
        Me.ResetChangesScheduledForWbsRepaint()
      End Try

      ' Only masters and single fields are listed; children are reached through their master.
      Return importedFields
    End Function

    ''' <summary>
    ''' Extracts the valid field definitions that are formatted in the WBS workbook
    ''' </summary>
    ''' <param name="wbsWorkbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetWbsFieldsFromWbsWorkbook(wbsWorkbook As SpreadsheetGear.IWorkbook) As IEnumerable(Of WbsField)
      ' Extracts field definitions from columns 26 to 255 of the workbook's second worksheet,
      ' completes IDs and mnemonics, and rewrites formulas from cell references to [mnemonic]
      ' references; validation is off during the whole extraction.
      Dim origValidatorEnabled As Boolean = Me.Validator.Enabled
      Dim newFields As IEnumerable(Of WbsField)
      Try
        Me.Validator.Enabled = False

        ' Columns before index 26 are never read as fields.
        Const WBS_FIRST_DATA_COLUMN_INDEX As Integer = 26
        Const WBS_LAST_DATA_COLUMN_INDEX As Integer = 255

        Dim fields As New List(Of WbsFieldColumnInfo)
        ' Each column is read with the fields found so far, so a column inside a multi-column
        ' master's span is recognised as one of its children.
        For colIdx As Integer = WBS_FIRST_DATA_COLUMN_INDEX To WBS_LAST_DATA_COLUMN_INDEX
          ' Nothing comes back for empty or unknown columns and for children, which register
          ' themselves on their master instead.
          Dim fieldInfo As WbsFieldColumnInfo = Me.ReadWbsFieldDefinitionFromWbsWorkbook(wbsWorkbook, colIdx, fields)
          If fieldInfo IsNot Nothing Then
            fields.Add(fieldInfo)
            '' Read the first column of a multi-column breakdown again as a discrete value
            If fieldInfo.Field.Kind = WbsFieldKind.BreakdownField And fieldInfo.ColumnCount > 1 Then
              colIdx -= 1
            End If
          End If
        Next

        ' Deferred projection of the masters and single fields collected above.
        newFields = fields.Select(Function(fieldInfo) fieldInfo.Field)

        '" The imported numeric IDs will be improper for generation of unique mnemonics for the breakdowns' columns
        '" Complete the storage of the discrete values of the breakdown fields and assign IDs to those with -1
        Dim importedFields As New List(Of WbsField)
        ' Children are listed after their master so IDs, mnemonics and formulas below cover them
        ' too.
        For Each fld In newFields
          importedFields.Add(fld)
          If (Not fld.BreakdownInfo Is Nothing) AndAlso (Not fld.BreakdownInfo.MasterBreakdown Is Nothing) Then
            For Each discreteValueFld In fld.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues
              importedFields.Add(discreteValueFld)
            Next
          End If
        Next

        ' New IDs are numbered after the largest ID read from the sheet. Example: read IDs 301 and
        ' 305 plus two fields at -1 give those two 306 and 307.
        Dim maxNumericId As Integer = -1
        For Each fld In importedFields
          If fld.NumericID > -1 Then
            maxNumericId = Math.Max(maxNumericId, fld.NumericID)
          End If
        Next

        ' Fields at -1 are multi-column masters and children of single-column masters, whose IDs
        ' could not be taken from the sheet.
        For Each fld In importedFields
          If fld.NumericID = -1 Then
            maxNumericId += 1
            fld.SetNumericID(maxNumericId)
          End If
        Next

        ' Mnemonics must be fixed before formulas are converted, since the conversion writes
        ' [mnemonic] references.
        Me.GenerateMnemonicsInImportedFields(importedFields)

        '' Convert the cell references in formulas to field mnemonics
        For Each fld In importedFields
          If Not String.IsNullOrEmpty(fld.Formula) Then
            ' Formulas were read from row index 4, so that row is used as the anchor for relative
            ' references.
            fld.Formula = ConvertExcelFormulaToFieldFormula(fld.Formula, Globalization.CultureInfo.InvariantCulture, 4, importedFields)
          End If
        Next

      Finally
        Me.Validator.Enabled = origValidatorEnabled
      End Try

      ' Returns masters and single fields only, with their children reachable through the masters.
      Return newFields
    End Function
    ''' <summary>
    ''' Internally a mnemonic is attributed to each field. refer to the usage of mnemonic in formulas of other fields
    ''' </summary>
    ''' <param name="allFields"></param>
    ''' <remarks></remarks>
    Private Sub GenerateMnemonicsInImportedFields(allFields As IEnumerable(Of WbsField))
      ' Gives every breakdown and progress field a mnemonic unique in allFields and rewrites
      ' references to its previous names in the other fields. The key "#" plus the NumericID is
      ' replaced in every field; the ConstructedID is replaced in every field for progress fields
      ' but only in progress fields for breakdown fields. Example: breakdown 310 renamed M maps
      ' "#310" to M everywhere and its ConstructedID to M only inside progress fields.
      Dim replacedMnemonics As New Dictionary(Of String, Tuple(Of String, Integer))
      For Each fld In allFields
        Select Case fld.Kind
          Case WbsFieldKind.BreakdownField
            Dim mnem As String = Me.Validator.GenerateUniqueMnemonic(fld, allFields)
            Dim lookupId As String

            ' The first entry for a key is kept; later fields with the same key do not override
            ' it.
            lookupId = "#" & fld.NumericID.ToString
            If Not replacedMnemonics.ContainsKey(lookupId) Then
              replacedMnemonics.Add(lookupId, New Tuple(Of String, Integer)(mnem, 0))
            End If

            ' Condition 1 limits this replacement to progress fields.
            lookupId = fld.ConstructedID
            If Not replacedMnemonics.ContainsKey(lookupId) Then
              replacedMnemonics.Add(lookupId, New Tuple(Of String, Integer)(mnem, 1))
            End If

            fld.Mnemonic = mnem

          Case WbsFieldKind.ProgressField
            ' Progress fields get the same kind of generated mnemonic.
            Dim mnem As String = Me.Validator.GenerateUniqueMnemonic(fld, allFields)
            Dim lookupId As String

            lookupId = "#" & fld.NumericID.ToString
            If Not replacedMnemonics.ContainsKey(lookupId) Then
              replacedMnemonics.Add(lookupId, New Tuple(Of String, Integer)(mnem, 0))
            End If

            ' Condition 0 applies this replacement to every field.
            lookupId = fld.ConstructedID
            If Not replacedMnemonics.ContainsKey(lookupId) Then
              replacedMnemonics.Add(lookupId, New Tuple(Of String, Integer)(mnem, 0))
            End If

            fld.Mnemonic = mnem
        End Select
      Next

      ' Renames are applied after all mnemonics are generated, so every field sees every new name.
      For Each kv In replacedMnemonics
        Dim changedMnemonic As String = kv.Key
        Dim newMnemonic As String = kv.Value.Item1
        Dim changeCondition As Integer = kv.Value.Item2
        For Each fld In allFields
          Dim changeApplies As Boolean = False
          ' Condition 0 applies to all fields, condition 1 only to progress fields.
          If changeCondition = 0 Then
            changeApplies = True
          ElseIf changeCondition = 1 Then
            changeApplies = (fld.Kind = WbsFieldKind.ProgressField)
          End If
          If changeApplies Then
            ' False is passed because these are field mnemonics, not minutes columns.
            fld.UpdateWithChangedMnemonic(changedMnemonic, newMnemonic, False)
          End If
        Next
      Next
    End Sub
    ''' <summary>
    ''' Turns one expanded-sheet column into a field definition. Rows read: 0 kind marker, 1 numeric
    ''' ID, 2 formula flag, 3 totals keywords, 4 formula, 5 custom data, 6 letter flags, 7 mnemonic,
    ''' 8 by-field or extra codes, 9 discrete values or context letters, 10 and 11 header texts, 12
    ''' data formatting. Returns Nothing for unusable columns and for children, which are attached
    ''' to their master.
    ''' </summary>
    Private Function ReadWbsFieldDefinitionFromWbsWorkbook(ByVal wbsWorkbook As SpreadsheetGear.IWorkbook, ByVal columnIndex As Integer, availableFields As IEnumerable(Of WbsFieldColumnInfo)) As WbsFieldColumnInfo
      If wbsWorkbook Is Nothing Then
        Return Nothing
      End If

      ' Only data columns 26 to 255 are read.
      If (columnIndex < 26) OrElse (columnIndex > 255) Then
        Return Nothing
      End If
      Dim reqField As WbsField = Nothing
      Dim breakdownColumnCount As Integer = 1
      Dim rng As SpreadsheetGear.IRange
      '" Extract field definition from WBS worksheet
      Dim ws As SpreadsheetGear.IWorksheet = wbsWorkbook.Worksheets(1)
      ' All cells below come from the workbook's second worksheet.
      With ws
        Dim columnIdWbs As Integer
        ' A column without a numeric ID in row 1 is not a field.
        If Not IsNumeric(.Cells(1, columnIndex).Value) Then
          Return Nothing
        Else
          columnIdWbs = Convert.ToInt32(.Cells(1, columnIndex).Value)
        End If
        ' Row 7 holds the mnemonic used for the field, its special-name test and its progress
        ' reference.
        Dim originalMnemonic As String = Convert.ToString(.Cells(7, columnIndex).Value)

        Dim fieldKind As WbsFieldKind
        Dim isBreakdownFieldDiscreteValue As Boolean
        ' Row 0 holds the kind marker, the same strings GetFieldAlternateKind produces; any other
        ' text rejects the column.
        Select Case Convert.ToString(.Cells(0, columnIndex).Value)
          Case "Condensed"
            fieldKind = WbsFieldKind.NativeField
          Case "Field"
            fieldKind = WbsFieldKind.BreakdownField
          Case "User"
            ' A User column is special when its mnemonic is special, a breakdown when row 8
            ' contains "C", otherwise a plain user field.
            If IsSpecialField(originalMnemonic, Me.Estimate) Then
              fieldKind = WbsFieldKind.SpecialField
            ' Contains is case-sensitive, so only an upper-case "C" makes it a breakdown.
            ElseIf .Cells(8, columnIndex).Text.Contains("C") Then
              fieldKind = WbsFieldKind.BreakdownField
            Else
              fieldKind = WbsFieldKind.UserField
            End If
          ' Both expanded markers mean a progress field.
          Case "Expanded", "ExpandedField"
            fieldKind = WbsFieldKind.ProgressField
          Case Else
            Return Nothing
        End Select

        ' The ID from row 1 is used; multi-column masters replace it with -1 further down.
        reqField = WbsField.CreateInstance(Me.Estimate.MyAPI, Me, columnIdWbs, originalMnemonic, fieldKind)
        reqField.Mnemonic = originalMnemonic
        reqField.Comment = ""
        ' ConditionalFormat is read from the metadata part of row 5; a missing key gives Nothing,
        ' turned into "" below.
        reqField.ConditionalFormula = WbsFieldsRepository.GetExpandedWbsSheetCustomData(ws, columnIndex, "ConditionalFormat")
        If reqField.ConditionalFormula Is Nothing Then
          reqField.ConditionalFormula = ""
        End If
        reqField.EditContext = WbsFieldAllowedContext.None
        reqField.DisplayContext = WbsFieldAllowedContext.None

        ' The header is taken from the top-left cell of row 10's merge area, so every column of a
        ' merged header gets the same name.
        reqField.FieldName = .Cells(10, columnIndex).MergeArea.Cells(0, 0).Formula
        ' Row 11 provides the subheader formula as written in the cell.
        reqField.SubHeader = .Cells(11, columnIndex).Formula

        ' The formula is stored in US form so it can later be converted to [mnemonic] references.
        reqField.Formula = .Cells(4, columnIndex).Formula
        reqField.Formula = Common.FormatFormulaToUS(reqField.Formula)

        ' An "x" in row 2 marks a formula field; user and special fields use a looser test below.
        reqField.HasFormula = .Cells(2, columnIndex).Text.Contains("x")

        reqField.ProgressField = ""
        reqField.ProgressStatement = 0
        ' Row 6 letters: Z and Q feed the estimate and progress quantities, E and P hide the
        ' column in estimate or progress, W and U set breakdown totals and unit, H hides the
        ' column.
        reqField.ReturnValueToQuantityOfEstimate = .Cells(6, columnIndex).Text.Contains("Z")
        reqField.ReturnValueToQuantityOfProgress = .Cells(6, columnIndex).Text.Contains("Q")
        reqField.ShowInTotals = FieldShowInTotalsKind.No
        ' Row 3 holds "|"-separated keywords and the last recognised one wins. Example:
        ' "Sum|Branches" gives Sum; "Nothing" maps to No.
        Dim fldFormulae As String() = .Cells(3, columnIndex).Text.Split(Chr(124))
        For i As Integer = 0 To fldFormulae.Length - 1
          Select Case fldFormulae(i)
            Case "Nothing"
              reqField.ShowInTotals = FieldShowInTotalsKind.No
            Case "Sum"
              reqField.ShowInTotals = FieldShowInTotalsKind.Sum
            Case "Formula"
              reqField.ShowInTotals = FieldShowInTotalsKind.Formula
            Case "Branches"

            Case "ExtraRows"

            Case "Formatting"

          End Select
        Next
        ' Visibility flags are the negation of the E and P letters.
        reqField.VisibleInEstimate = Not .Cells(6, columnIndex).Text.Contains("E")
        reqField.VisibleInProgress = Not .Cells(6, columnIndex).Text.Contains("P")

        Select Case reqField.Kind
          Case WbsFieldKind.NativeField
            ' A native column without a mnemonic gets "WBS_" followed by its NumericID converted
            ' to CC.
            If reqField.Mnemonic = "" Then
              reqField.Mnemonic = "WBS_" & CType(reqField.NumericID, CC).ToString
            End If
            ' Native fields take their contexts from the validator defaults instead of sheet
            ' letters.
            Dim allowedContexts = Me.Validator.GetDefaultFieldAllowedContexts(reqField)
            reqField.EditContext = allowedContexts.EditContext
            reqField.DisplayContext = allowedContexts.DisplayContext

          Case WbsFieldKind.BreakdownField
            Dim masterField As WbsField = Nothing
            ' Looks among columns read so far for a master whose span covers this column.
            Dim masterFieldInfo = FindMasterBreakdownFieldForColumn(availableFields, columnIndex)
            If masterFieldInfo IsNot Nothing Then
              masterField = masterFieldInfo.Field
            End If
            If masterField IsNot Nothing Then
              ' Inside a multi-column master's span the column becomes a child; a covering master
              ' with span 1 rejects the column.
              If masterFieldInfo.ColumnCount > 1 Then
                '' This is the definition of a discrete value associated to the master
                Dim discreteValue As String = .Cells(9, columnIndex).Text
                ' Row 9 holds this child's single value.
                If discreteValue Is Nothing Then
                  Exit Select
                End If
                ' The child keeps the column's row-1 ID and copies every property read from this
                ' column.
                Dim breakdownField As WbsField = masterField.BreakdownInfo.MasterBreakdown.AddDiscreteValue(discreteValue, columnIdWbs)
                breakdownField.Mnemonic = reqField.Mnemonic
                breakdownField.Comment = reqField.Comment
                breakdownField.ConditionalFormula = reqField.ConditionalFormula
                breakdownField.FieldName = reqField.FieldName
                breakdownField.SubHeader = reqField.SubHeader
                breakdownField.Formula = reqField.Formula
                breakdownField.HasFormula = reqField.HasFormula
                breakdownField.ProgressField = reqField.ProgressField
                breakdownField.ProgressStatement = reqField.ProgressStatement
                breakdownField.ReturnValueToQuantityOfEstimate = reqField.ReturnValueToQuantityOfEstimate
                breakdownField.ReturnValueToQuantityOfProgress = reqField.ReturnValueToQuantityOfProgress
                breakdownField.ShowInTotals = reqField.ShowInTotals
                breakdownField.VisibleInEstimate = reqField.VisibleInEstimate
                breakdownField.VisibleInProgress = reqField.VisibleInProgress

                ' W and U in row 6 set the child's own totals and unit flags.
                breakdownField.BreakdownInfo.ShowTotals = .Cells(6, columnIndex).Text.Contains("W")
                breakdownField.BreakdownInfo.UseUnit = .Cells(6, columnIndex).Text.Contains("U")

                ' From here on the child is the result, so the check at the end returns Nothing
                ' for it.
                reqField = breakdownField
                ' The master's subheader is rebuilt to list all values registered so far.
                masterField.SubHeader = masterField.BreakdownInfo.MasterBreakdown.GetDiscreteValuesAsString

              Else
                ' Rejected: covered by a master whose span is a single column.
                Return Nothing
              End If
            Else
              '" This column defines the master of the breakdown
              Dim breakdownfld = reqField.BreakdownInfo
              ' The row 7 mnemonic becomes the breakdown's main field; the by-field is filled from
              ' row 8 below for Field columns.
              breakdownfld.MasterBreakdown.BreakdownMainField = originalMnemonic
              breakdownfld.MasterBreakdown.BreakdownByField = ""
              breakdownfld.MasterBreakdown.ShowMultipleFields = False
              breakdownfld.ShowTotals = .Cells(6, columnIndex).Text.Contains("W")
              breakdownfld.UseUnit = .Cells(6, columnIndex).Text.Contains("U")

              ' A User column marked as breakdown has no by-field and goes through the
              ' context-letter parsing below.
              If .Cells(0, columnIndex).Text = "User" Then
                isBreakdownFieldDiscreteValue = True
              Else
                ' Row 8 of a Field column holds the by-field mnemonic.
                breakdownfld.MasterBreakdown.BreakdownByField = .Cells(8, columnIndex).Text
                ' A positive count means a multi-column master spanning that many columns, whose
                ' own column is read again as the first child.
                Dim noOfBreakdownSubcolumns As Integer = GetBreakdownFieldSubColumnsCount(ws, columnIndex)
                If noOfBreakdownSubcolumns > 0 Then
                  ' The master gets -1 so GetWbsFieldsFromWbsWorkbook later assigns it a fresh ID,
                  ' leaving the row-1 ID of this column to its first child.
                  columnIdWbs = -1
                  reqField.SetNumericID(columnIdWbs)
                  breakdownfld.MasterBreakdown.ShowMultipleFields = True
                  reqField.SubHeader = ""
                  breakdownColumnCount = noOfBreakdownSubcolumns
                Else
                  ' The master has no columns associated: extract the discrete values from this column
                  breakdownfld.MasterBreakdown.ShowMultipleFields = False
                  ' A single-column master lists its values in row 9, separated by commas.
                  ' Example: "A,B" adds children A and B with ID -1.
                  Dim allDiscreteValues As String = .Cells(9, columnIndex).Text
                  ' An empty row 9 on a master without a by-field yields no values at all.
                  If (allDiscreteValues IsNot Nothing) AndAlso (allDiscreteValues.Length = 0) AndAlso (String.IsNullOrEmpty(breakdownfld.MasterBreakdown.BreakdownByField)) Then
                    '' In this case there is only a valueless column, which is ignored
                    allDiscreteValues = Nothing
                  End If
                  If allDiscreteValues IsNot Nothing Then
                    ' Each value is added as written, without trimming.
                    For Each v As String In allDiscreteValues.Split(","c)
                      breakdownfld.MasterBreakdown.AddDiscreteValue(v, -1)
                    Next
                  End If
                End If
                ' Field masters use validator default contexts.
                Dim allowedContexts = Me.Validator.GetDefaultFieldAllowedContexts(reqField)
                reqField.EditContext = allowedContexts.EditContext
                reqField.DisplayContext = allowedContexts.DisplayContext
              End If
            End If


          Case WbsFieldKind.ProgressField
            ' A progress mnemonic is split on "$": the first part is the referenced field and the
            ' second the statement number. Example: "Cost$3" gives ProgressField "Cost" and
            ' statement 3.
            Dim formularyParts As String() = originalMnemonic.Split(Chr(36))
            reqField.ProgressField = formularyParts(0)
            ' Underscores in the number part are read as minus signs before conversion.
            reqField.ProgressStatement = Convert.ToInt32(formularyParts(1).Replace(Chr(95), Chr(45)))
            ' Composite references: the part of row 8 before "$" and then row 9 are appended with
            ' "+" to ProgressField.
            If .Cells(0, columnIndex).Text = "ExpandedField" Then
              '' In case of composite fields, add these breakdown levels to the original one
              Dim secondaryFieldNames As String = .Cells(8, columnIndex).Text
              ' Row 9 is only considered when row 8 is not empty.
              If secondaryFieldNames <> "" Then
                formularyParts = secondaryFieldNames.Split(Chr(36))
                ' Only the part before the first "$" of row 8 is kept.
                reqField.ProgressField &= "+" & formularyParts(0)
                secondaryFieldNames = .Cells(9, columnIndex).Text
                If secondaryFieldNames <> "" Then
                  ' Row 9 is appended as it stands.
                  reqField.ProgressField &= "+" & secondaryFieldNames
                End If
              End If
            End If

          Case WbsFieldKind.UserField
            ' Any text in row 2 marks a user field as formula-driven, not only an "x".
            reqField.HasFormula = .Cells(2, columnIndex).Text <> ""
            isBreakdownFieldDiscreteValue = True

          Case WbsFieldKind.SpecialField
            reqField.HasFormula = .Cells(2, columnIndex).Text <> ""
            isBreakdownFieldDiscreteValue = True

        End Select

        ' Context letters in row 9: upper-case B, M and T add edit contexts and no S adds Tasks;
        ' when any edit letter was found the display contexts copy the edit ones, otherwise
        ' lower-case letters decide display and a non-empty display clears editing. Example: "BM"
        ' gives edit and display Accounting, Meetings and Tasks; "bm" gives display Accounting,
        ' Meetings and Tasks with no edit context.
        If isBreakdownFieldDiscreteValue Then
          Dim definedContext As Boolean = False

          rng = .Cells(9, columnIndex)

          ' Contexts start empty so only letters found in row 9 add to them.
          reqField.EditContext = WbsFieldAllowedContext.None
          If rng.Text.Contains("B") Then
            reqField.EditContext = reqField.EditContext Or WbsFieldAllowedContext.Accounting
            definedContext = True
          End If
          If rng.Text.Contains("M") Then
            reqField.EditContext = reqField.EditContext Or WbsFieldAllowedContext.Meetings
            definedContext = True
          End If
          If rng.Text.Contains("T") Then
            reqField.EditContext = reqField.EditContext Or WbsFieldAllowedContext.WbsEstimate
            definedContext = True
          End If
          ' Tasks is added when S is absent, but only an explicit S counts as a defined context.
          If Not rng.Text.Contains("S") Then
            reqField.EditContext = reqField.EditContext Or WbsFieldAllowedContext.Tasks
          Else
            definedContext = True
          End If
          ' An empty row 9 gives user fields Meetings on top of Tasks; a few special names take
          ' the validator defaults instead.
          If rng.Text = "" Then
            Select Case reqField.Kind
              Case WbsFieldKind.UserField
                reqField.EditContext = reqField.EditContext Or WbsFieldAllowedContext.Meetings
                definedContext = True
              Case WbsFieldKind.SpecialField
                '" Get defaults for special columns of previous versions:
                '   "_Owner", "_MergeId", "_SourceFile", "_MergingDate"
                '   "_Document", "_Workbook"
                '   "DESCRIPTION_" (special languages)
                '   "UNIT_" (special units)
                Dim patched As Boolean = False
                ' Only these special names and the DESCRIPTION_ and UNIT_ prefixes get defaults;
                ' other special fields keep the Tasks-only edit context.
                Select Case reqField.Mnemonic
                  Case "_Owner", "_MergeId", "_SourceFile", "_MergingDate"
                    patched = True
                  Case "_Document", "_Workbook"
                    patched = True
                  Case Else
                    If reqField.Mnemonic.StartsWith("Description".ToUpper & "_") OrElse reqField.Mnemonic.StartsWith("Unit".ToUpper & "_") Then
                      patched = True
                    End If
                End Select
                ' Defaults replace both contexts and count as defined, so display later copies
                ' edit.
                If patched Then
                  Dim allowedContexts = Me.Validator.GetDefaultFieldAllowedContexts(reqField)
                  reqField.EditContext = allowedContexts.EditContext
                  reqField.DisplayContext = allowedContexts.DisplayContext
                  definedContext = True
                End If
            End Select
          End If

          '' Task in Gantt column
          If reqField.Mnemonic = "TaskInGantt" Then
            ' TaskInGantt keeps its letters only when row 9 is exactly "BMTD"; otherwise it takes
            ' the validator defaults.
            If rng.Text <> "BMTD" Then
              Dim allowedContexts = Me.Validator.GetDefaultFieldAllowedContexts(reqField)
              reqField.EditContext = allowedContexts.EditContext
              reqField.DisplayContext = allowedContexts.DisplayContext
              definedContext = True
            End If
          End If

          ' Display is always recomputed from here, whatever was set before.
          reqField.DisplayContext = WbsFieldAllowedContext.None
          ' Lower-case letters are only read when no edit letter defined the contexts.
          If Not definedContext Then
            If rng.Text.Contains("b") Then
              reqField.DisplayContext = reqField.DisplayContext Or WbsFieldAllowedContext.Accounting
            End If
            If rng.Text.Contains("m") Then
              reqField.DisplayContext = reqField.DisplayContext Or WbsFieldAllowedContext.Meetings
            End If
            If rng.Text.Contains("t") Then
              reqField.DisplayContext = reqField.DisplayContext Or WbsFieldAllowedContext.WbsEstimate
            End If
            If Not rng.Text.Contains("s") Then
              reqField.DisplayContext = reqField.DisplayContext Or WbsFieldAllowedContext.Tasks
            End If
            ' A column with display letters becomes display-only.
            If reqField.DisplayContext <> WbsFieldAllowedContext.None Then
              reqField.EditContext = WbsFieldAllowedContext.None
            End If
          Else
            ' With defined edit contexts, display is exactly the edit set.
            reqField.DisplayContext = reqField.EditContext
          End If
        End If

        '" Read formatting properties
        ReadWbsFieldFormattingFromExpandedWorksheet(ws, columnIndex, reqField)

        ' An H in row 6 hides the column for everyone; the user flag starts equal to it.
        reqField.Formatting.HiddenByAdmin = (.Cells(6, columnIndex).Text.Contains("H"))
        reqField.Formatting.HiddenByUser = reqField.Formatting.HiddenByAdmin
        ' For a non-admin profile a visible column may still be hidden by that user's
        ' HiddenColumns row.
        If (Not reqField.Formatting.HiddenByAdmin) AndAlso (Me.Estimate.UserProfile IsNot Nothing) AndAlso (Not Me.Estimate.UserProfile.Admin) Then
          '" Check if the user has hidden the column
          Dim userName As String = Me.Estimate.UserProfile.ProfileID
          ' Same lookup as in LoadFieldsFromDB, keyed by profile ID and NumericID text.
          Dim cmdUserHiddenColumns As New SQLiteCommand("Select ColumnID From HiddenColumns Where User = @user AND ColumnID = @columnId AND Expanded = 1", Me.Estimate.EstimateConnection)
          cmdUserHiddenColumns.Parameters.AddWithValue("@user", userName)
          cmdUserHiddenColumns.Parameters.AddWithValue("@columnId", reqField.NumericID.ToString)
          If cmdUserHiddenColumns.ExecuteScalar IsNot Nothing Then
            reqField.Formatting.HiddenByUser = True
          End If
        End If
      End With
      ' The span is 1 except for multi-column masters.
      If reqField IsNot Nothing Then
        ' Children were attached to their master above, so they are not returned as separate
        ' columns.
        If (reqField.Kind = WbsFieldKind.BreakdownField) AndAlso (reqField.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByDiscreteValue) Then
          Return Nothing
        Else
          Return New WbsFieldColumnInfo(reqField, columnIndex, breakdownColumnCount)
        End If
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Copies a column's layout into the field: the position becomes the column index, the width
    ''' comes from the column, row 12 gives the data formatting and rows 10 and 11 the two header
    ''' formattings.
    ''' </summary>
    Public Shared Sub ReadWbsFieldFormattingFromExpandedWorksheet(expandedWorksheet As SpreadsheetGear.IWorksheet, columnIndex As Integer, field As WbsField)
      With expandedWorksheet
        ' The position is overwritten here, which is why SetFieldDefaultFormatting saves and
        ' restores it.
        field.Formatting.ColumnPosition = columnIndex
        ' The width is rounded to an integer by Convert.ToInt32.
        field.Formatting.ColumnWidth = Convert.ToInt32(.Cells(0, columnIndex).EntireColumn.ColumnWidth)

        ' Row 12 is the sample data cell; only it supplies background, pattern and number format.
        Dim rng As SpreadsheetGear.IRange = .Cells(12, columnIndex)
        field.Formatting.DataFormatting.BackgroundColor = ConvertSpreadsheetgearColorToSystem(rng.Interior.Color)
        field.Formatting.DataFormatting.Font = ConvertSpreadsheetgearFontToSystem(rng.Font)
        field.Formatting.DataFormatting.ForeColor = ConvertSpreadsheetgearColorToSystem(rng.Font.Color)
        field.Formatting.DataFormatting.HorizontalAlign = ConvertSpreadsheetgearHAlignToInternal(rng.HorizontalAlignment)
        field.Formatting.DataFormatting.MergeCells = rng.MergeCells
        ' The number format is normalised to US form before it is stored.
        field.Formatting.DataFormatting.NumberFormat = clGlobalization.FormatNumberToUS(rng.NumberFormat)
        field.Formatting.DataFormatting.Orientation = rng.Orientation
        field.Formatting.DataFormatting.PatternColor = ConvertSpreadsheetgearColorToSystem(rng.Interior.PatternColor)
        field.Formatting.DataFormatting.PatternStyle = rng.Interior.Pattern
        field.Formatting.DataFormatting.ShrinkToFit = rng.ShrinkToFit
        field.Formatting.DataFormatting.Subscript = rng.Font.Subscript
        field.Formatting.DataFormatting.Superscript = rng.Font.Superscript
        field.Formatting.DataFormatting.UnderlineStyle = rng.Font.Underline
        field.Formatting.DataFormatting.VerticalAlign = ConvertSpreadsheetgearVAlignToInternal(rng.VerticalAlignment)
        field.Formatting.DataFormatting.WrapText = rng.WrapText

        ' Row 10 supplies the first header's font, colour, alignment and text options.
        rng = .Cells(10, columnIndex)
        field.Formatting.Header1Formatting.Font = ConvertSpreadsheetgearFontToSystem(rng.Font)
        field.Formatting.Header1Formatting.ForeColor = ConvertSpreadsheetgearColorToSystem(rng.Font.Color)
        field.Formatting.Header1Formatting.HorizontalAlign = ConvertSpreadsheetgearHAlignToInternal(rng.HorizontalAlignment)
        field.Formatting.Header1Formatting.MergeCells = rng.MergeCells
        field.Formatting.Header1Formatting.Orientation = rng.Orientation
        field.Formatting.Header1Formatting.ShrinkToFit = rng.ShrinkToFit
        field.Formatting.Header1Formatting.Subscript = rng.Font.Subscript
        field.Formatting.Header1Formatting.Superscript = rng.Font.Superscript
        field.Formatting.Header1Formatting.UnderlineStyle = rng.Font.Underline
        field.Formatting.Header1Formatting.VerticalAlign = ConvertSpreadsheetgearVAlignToInternal(rng.VerticalAlignment)
        field.Formatting.Header1Formatting.WrapText = rng.WrapText

        ' Row 11 supplies the second header's formatting in the same way.
        rng = .Cells(11, columnIndex)
        field.Formatting.Header2Formatting.Font = ConvertSpreadsheetgearFontToSystem(rng.Font)
        field.Formatting.Header2Formatting.ForeColor = ConvertSpreadsheetgearColorToSystem(rng.Font.Color)
        field.Formatting.Header2Formatting.HorizontalAlign = ConvertSpreadsheetgearHAlignToInternal(rng.HorizontalAlignment)
        field.Formatting.Header2Formatting.MergeCells = rng.MergeCells
        field.Formatting.Header2Formatting.Orientation = rng.Orientation
        field.Formatting.Header2Formatting.ShrinkToFit = rng.ShrinkToFit
        field.Formatting.Header2Formatting.Subscript = rng.Font.Subscript
        field.Formatting.Header2Formatting.Superscript = rng.Font.Superscript
        field.Formatting.Header2Formatting.UnderlineStyle = rng.Font.Underline
        field.Formatting.Header2Formatting.VerticalAlign = ConvertSpreadsheetgearVAlignToInternal(rng.VerticalAlignment)
        field.Formatting.Header2Formatting.WrapText = rng.WrapText
      End With
    End Sub

    ''' <summary>
    ''' Returns the number of columns a multi-column breakdown master spans, itself included, or 0.
    ''' The column needs a merged row 10 header, the Field marker, a by-field in row 8 and a single
    ''' value in row 9; following columns inside the merge area count while they are Field columns
    ''' with the same rows 7 and 8 and a single value. Example: merge over 30 to 33 with 31 and 32
    ''' matching and 33 not gives 3.
    ''' </summary>
    Public Shared Function GetBreakdownFieldSubColumnsCount(expandedWorksheet As SpreadsheetGear.IWorksheet, columnIndex As Integer) As Integer
      '" If the column represents a multi-column breakdown field, this method identifies how many columns will be taken by 
      '" the definition of the master columns (including discrete values)
      Dim noOfSubColumns As Integer = 0
      With expandedWorksheet
        '" The header row should be merged if there is another column linked to it
        If .Cells(10, columnIndex).MergeCells AndAlso (Convert.ToString(.Cells(0, columnIndex).Value) = "Field") Then
          ' Counts only the columns after the master's own column.
          Dim noOfNonMasterNonemptyDiscreteValues As Integer = 0
          ' Without a by-field the column is a single-column breakdown, not a master.
          If String.IsNullOrEmpty(.Cells(8, columnIndex).Text) Then
            '" The column has no assigned breakdown field - it cannot be a master
            Return 0
          End If
          ' A comma means several values in one column, which single-column masters use.
          If .Cells(9, columnIndex).Text.Contains(",") Then
            '" The column contains more than one distinct discrete values - it cannot be a master
            Return 0
          End If
          ' The scan is bounded by the merged header of row 10.
          Dim mergedCellsRange = .Cells(10, columnIndex).MergeArea
          ' Starts right after the master's column and stops at the last merged column.
          For i As Integer = columnIndex + 1 To mergedCellsRange.Column + mergedCellsRange.ColumnCount - 1
            Dim isValidDiscreteValue As Boolean = False
            ' A follower must repeat the master's mnemonic and by-field.
            If (Convert.ToString(.Cells(0, i).Value) = "Field") AndAlso (.Cells(7, i).Text = .Cells(7, columnIndex).Text) AndAlso (.Cells(8, i).Text = .Cells(8, columnIndex).Text) Then
              If .Cells(9, i).Text.Contains(",") Then
                isValidDiscreteValue = False
              Else
                isValidDiscreteValue = True
              End If
            End If
            If Not isValidDiscreteValue Then
              '" A subcolumn which doesn't belong to the breakdown
              Exit For
            End If
            noOfNonMasterNonemptyDiscreteValues += 1
          Next
          ' At least one follower is needed; the master's own column is then added to the count.
          If noOfNonMasterNonemptyDiscreteValues > 0 Then
            noOfSubColumns = noOfNonMasterNonemptyDiscreteValues + 1
          End If
        End If
      End With

      ' 0 tells the caller the column is not a multi-column master.
      Return noOfSubColumns
    End Function
    ''' <summary>
    ''' Returns the first master whose span covers the column, meaning Column up to Column plus
    ''' ColumnCount minus 1. Example: a master at 30 with span 3 covers 30, 31 and 32.
    ''' </summary>
    Private Shared Function FindMasterBreakdownFieldForColumn(fields As IEnumerable(Of WbsFieldColumnInfo), columnIndex As Integer) As WbsFieldColumnInfo
      Return fields.FirstOrDefault(Function(fldInfo)
                                     Dim fld = fldInfo.Field
                                     If (fld.Kind = WbsFieldKind.BreakdownField) _
                                     AndAlso (fld.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField) Then
                                       ' The span test only applies to masters; other entries
                                       ' never match.
                                       Return (columnIndex >= fldInfo.Column) AndAlso (columnIndex < (fldInfo.Column + fldInfo.ColumnCount))
                                     Else
                                       Return False
                                     End If
                                   End Function)
    End Function

    ''' <summary>
    ''' Converts through the ARGB integer, so alpha and all three channels carry over.
    ''' </summary>
    Private Shared Function ConvertSpreadsheetgearColorToSystem(color As SpreadsheetGear.Color) As System.Drawing.Color
      Return CType(SpreadsheetGear.Drawing.Color.FromArgb(color.ToArgb()), System.Drawing.Color)
    End Function
    ''' <summary>
    ''' Builds a System.Drawing font with the same name, size in points and bold, italic, strikeout
    ''' and underline styles.
    ''' </summary>
    Private Shared Function ConvertSpreadsheetgearFontToSystem(font As SpreadsheetGear.IFont) As System.Drawing.Font
      Dim drawingFontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
      If font.Bold Then
        drawingFontStyle = drawingFontStyle Or System.Drawing.FontStyle.Bold
      End If
      If font.Italic Then
        drawingFontStyle = drawingFontStyle Or System.Drawing.FontStyle.Italic
      End If
      If font.Strikethrough Then
        drawingFontStyle = drawingFontStyle Or System.Drawing.FontStyle.Strikeout
      End If
      ' Any underline style, including the accounting ones, becomes the single Underline style.
      If font.Underline <> SpreadsheetGear.UnderlineStyle.None Then
        drawingFontStyle = drawingFontStyle Or System.Drawing.FontStyle.Underline
      End If
      ' GraphicsUnit.Point keeps the size in the same unit as the worksheet font.
      Return New System.Drawing.Font(font.Name, Convert.ToSingle(font.Size), drawingFontStyle, System.Drawing.GraphicsUnit.Point)
    End Function
    ''' <summary>
    ''' Each listed alignment value maps to the ColumnHalign with the same integer value.
    ''' </summary>
    Private Shared Function ConvertSpreadsheetgearHAlignToInternal(sgHAlign As SpreadsheetGear.HAlign) As Qdv.CommonApi.ColumnHalign
      ' Values not listed below fall back to 1.
      Dim internalHalign As Qdv.CommonApi.ColumnHalign = CType(1, Qdv.CommonApi.ColumnHalign)
      Select Case sgHAlign
        Case CType(2, SpreadsheetGear.HAlign)
          internalHalign = CType(2, Qdv.CommonApi.ColumnHalign)
        Case CType(6, SpreadsheetGear.HAlign)
          internalHalign = CType(6, Qdv.CommonApi.ColumnHalign)
        Case CType(7, SpreadsheetGear.HAlign)
          internalHalign = CType(7, Qdv.CommonApi.ColumnHalign)
        Case CType(4, SpreadsheetGear.HAlign)
          internalHalign = CType(4, Qdv.CommonApi.ColumnHalign)
        Case CType(0, SpreadsheetGear.HAlign)
          internalHalign = CType(0, Qdv.CommonApi.ColumnHalign)
        Case CType(5, SpreadsheetGear.HAlign)
          internalHalign = CType(5, Qdv.CommonApi.ColumnHalign)
        Case CType(1, SpreadsheetGear.HAlign)
          internalHalign = CType(1, Qdv.CommonApi.ColumnHalign)
        Case CType(3, SpreadsheetGear.HAlign)
          internalHalign = CType(3, Qdv.CommonApi.ColumnHalign)
      End Select
      Return internalHalign
    End Function
    ''' <summary>
    ''' Each listed alignment value maps to the ColumnValign with the same integer value.
    ''' </summary>
    Private Shared Function ConvertSpreadsheetgearVAlignToInternal(sgVAlign As SpreadsheetGear.VAlign) As Qdv.CommonApi.ColumnValign
      ' Values not listed below fall back to 2.
      Dim vColumnAlign As Qdv.CommonApi.ColumnValign = CType(2, Qdv.CommonApi.ColumnValign)
      Select Case sgVAlign
        Case CType(2, SpreadsheetGear.VAlign)
          vColumnAlign = CType(2, Qdv.CommonApi.ColumnValign)
        Case CType(1, SpreadsheetGear.VAlign)
          vColumnAlign = CType(1, Qdv.CommonApi.ColumnValign)
        Case CType(4, SpreadsheetGear.VAlign)
          vColumnAlign = CType(4, Qdv.CommonApi.ColumnValign)
        Case CType(3, SpreadsheetGear.VAlign)
          vColumnAlign = CType(3, Qdv.CommonApi.ColumnValign)
        Case CType(0, SpreadsheetGear.VAlign)
          vColumnAlign = CType(0, Qdv.CommonApi.ColumnValign)
      End Select
      Return vColumnAlign
    End Function

    ''' <summary>
    ''' Replaces relative cell references in a formula with [mnemonic] references to the field whose
    ''' ColumnPosition matches the referenced column; absolute references are left as they are. Any
    ''' exception returns the formula unchanged.
    ''' </summary>
    Public Shared Function ConvertExcelFormulaToFieldFormula(ByVal formula As String, ByVal formulaCulture As Globalization.CultureInfo, ByVal row As Integer, availableFields As IEnumerable(Of WbsField)) As String
      Try
        ' A Nothing culture is treated as invariant.
        If formulaCulture Is Nothing Then
          formulaCulture = System.Globalization.CultureInfo.InvariantCulture
        End If

        '"1: retrieve the cell's references into formula
        Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(formulaCulture)
        Dim wks As SpreadsheetGear.IWorksheet = wbk.Worksheets.Item(0)
        ' The formula is placed at the row it was read from, so its references mean what they
        ' meant on the sheet.
        wks.Cells(row, 0).Formula = formula

        '' Copy the formula to other rows, so that relative references change and can be located
        wks.Cells.Item(row, 0).Copy(wks.Cells.Item(0, 0), SpreadsheetGear.PasteType.Formulas, SpreadsheetGear.PasteOperation.None, False, False)
        ' Copying to row 0 rewrites every relative row number; copying that again to row 1 shifts
        ' them by one, so the only characters that differ between the two texts are relative row
        ' numbers. Example: "=AB5+AC5" at row 4 becomes "=AB1+AC1" and then "=AB2+AC2".
        Dim converted_formula As String = wks.Cells.Item(0, 0).Formula
        ' The second copy starts from row 0, not from the original row.
        wks.Cells.Item(0, 0).Copy(wks.Cells.Item(1, 0), SpreadsheetGear.PasteType.Formulas, SpreadsheetGear.PasteOperation.None, False, False)
        Dim relative_formula As String = wks.Cells.Item(1, 0).Formula
        wbk.Close()
        ' The comparison below is done character by character, so texts of different length are
        ' not processed and the formula is returned unchanged.
        If converted_formula.Length <> relative_formula.Length Then
          Return formula
        End If
        ' Builds the formula with each differing character replaced by the marker, for example
        ' "=AB" + marker + "+AC" + marker.
        Dim y As New System.Text.StringBuilder
        For c As Integer = 0 To converted_formula.Length - 1
          ' Equal characters are kept from the row-0 copy.
          If converted_formula.Chars(c) = relative_formula.Chars(c) Then
            y.Append(converted_formula.Chars(c))
          Else
            '" Marker used as a substitute for replaced context
            y.Append(excelFormulaReferenceMarker)
          End If
        Next
        ' refs now holds column letters followed by the marker wherever a relative reference was.
        Dim refs As String = y.ToString

        '"2: replace the references to cells, with the corresponding mnemonic by search for a WBS Field at this posn
        refs = excelFormulaReferenceRegex.Replace(refs,
          Function(match As System.Text.RegularExpressions.Match) As String
            ' The regex group holds the column letters in front of the marker.
            Dim aStr As String = match.Groups("a1_column").Value
            ' The letters are converted to a column number to compare with ColumnPosition.
            Dim columnNumber As Integer = Common.GetColumnAsNumber(aStr)
            ' The first field whose ColumnPosition equals the column is used.
            Dim referencedField As WbsField = availableFields.FirstOrDefault(Function(fld) fld.Formatting.ColumnPosition = columnNumber)
            If referencedField IsNot Nothing Then
              ' Mnemonics are wrapped in square brackets, the form UpdateWithChangedMnemonic works
              ' on.
              Return String.Format("[{0}]", referencedField.Mnemonic)
            Else
              '" Invalid - not corresponding to any field
              Return aStr & (row + 1).ToString
            End If
          End Function)

        ' A reference with no matching field is put back as its column letters and the row number
        ' counted from one, for example "AB5" when the anchor row is 4.
        Return refs
      Catch ex As Exception
        ' Any failure in the conversion leaves the formula as it was.
        Return formula
      End Try
    End Function
    ''' <summary>
    ''' Placeholder substituted for each differing character; the regex below finds column letters
    ''' immediately followed by it.
    ''' </summary>
    Private Const excelFormulaReferenceMarker As String = "_45D148F8_F627_476D_AF15_F756ABAB8725"
    ''' <summary>
    ''' Capture group a1_column takes one or more upper-case letters just before the marker.
    ''' </summary>
    Private Shared ReadOnly excelFormulaReferencePattern As String = String.Format("((?<a1_column>[A-Z]+){0})", excelFormulaReferenceMarker)
    ''' <summary>
    ''' Built once and compiled, since it runs for every formula conversion.
    ''' </summary>
    Private Shared ReadOnly excelFormulaReferenceRegex As New System.Text.RegularExpressions.Regex(excelFormulaReferencePattern, System.Text.RegularExpressions.RegexOptions.Compiled)
#End Region

#Region "Repair of imported incorrect fields"
    ''' <summary>
    ''' One entry of the summary returned by RepairIncorrectlyImportedFields, identifying a field
    ''' and whether it was changed automatically or needs manual attention.
    ''' </summary>
    Public Class RepairedFieldInfo
      ''' <summary>
      ''' The numeric ID of the field that was fixed
      ''' </summary>
      ''' <remarks></remarks>
      Public Property FieldNumericID As Integer
      ''' <summary>
      ''' True when the field was fixed and False when the repair could not be performed automatically
      ''' </summary>
      ''' <remarks></remarks>
      Public Property IsRepaired As Boolean = False
      ''' <summary>
      ''' A human-readable message that documents the repairing process - OK or error description
      ''' </summary>
      ''' <remarks></remarks>
      Public Property RepairText As String = ""
    End Class

    ''' <summary>
    ''' Runs a sequence of repairs on breakdown and progress definitions unless the estimate's
    ''' information says the repair already ran and nothing is left unrepaired. Steps: normalise
    ''' positions, split multi-value children into their own breakdowns, delete empty masters,
    ''' report masters with no data, drop lone empty values, rename fields with "Field_&lt;id&gt;"
    ''' mnemonics and propagate the renames, then record both flags. Returns one entry per repaired
    ''' or reported field.
    ''' </summary>
    Public Function RepairIncorrectlyImportedFields() As IEnumerable(Of RepairedFieldInfo)
      Dim fixingSummary As New List(Of RepairedFieldInfo)

      Dim origValidatorEnabled As Boolean = Me.Validator.Enabled
      Dim repairIsDone As Boolean = False
      Dim unrepairedFieldsExist As Boolean = False
      Try
        ' A missing or unreadable information value counts as not done.
        repairIsDone = (Me.Estimate.GetInformationValue("RepairForUpgradedWbsFieldsWasExecuted", False) = 1)
      Catch ex As Exception
      End Try
      Try
        unrepairedFieldsExist = (Me.Estimate.GetInformationValue("UnrepairedUpgradedWbsFieldsExist", False) = 1)
      Catch ex As Exception
      End Try
      ' Both flags decide: done with no unrepaired fields means nothing to do and an empty list.
      If repairIsDone AndAlso (Not unrepairedFieldsExist) Then
        Return fixingSummary
      End If

      Try
        Dim settledRepairWarning As Boolean = False
        ' Validation, and with it AddField's permission checks, is off for all repairs;
        ' DeleteField still checks them, which is why Admin is passed everywhere.
        Me.Validator.Enabled = False

        ' -1 sends fields without a position to the end.
        Me.AdaptFieldsPositions(-1)

        '" Split the discrete values that hold several values into separate breakdown fields
        For Each prevField In Me.GetFields.ToList
          ' Only multi-column masters can hold children with several comma-separated values.
          If prevField.IsMulticolumnBreakdownMasterField Then
            For Each prevDiscreteField In prevField.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues.ToList
              Dim prevDiscreteValue = prevDiscreteField.BreakdownInfo.DiscreteValue.Value
              ' A child whose value is "A,B" is replaced by a new single-column breakdown with the
              ' child's ID and mnemonic and two children A and B.
              If prevDiscreteValue.Contains(",") Then
                ' Reuses the child's NumericID and mnemonic, so references to the old column keep
                ' pointing at the replacement.
                Dim replacementField = WbsField.CreateInstance(Me.Estimate.MyAPI, Me, prevDiscreteField.NumericID, prevDiscreteField.Mnemonic, WbsFieldKind.BreakdownField)

                '' Redefine the breakdown
                replacementField.BreakdownInfo.MasterBreakdown.BreakdownMainField = prevField.BreakdownInfo.MasterBreakdown.BreakdownMainField
                ' The new breakdown keeps the master's main and by-fields but shows as a single
                ' column.
                replacementField.BreakdownInfo.MasterBreakdown.BreakdownByField = prevField.BreakdownInfo.MasterBreakdown.BreakdownByField
                replacementField.BreakdownInfo.MasterBreakdown.ShowMultipleFields = False
                replacementField.BreakdownInfo.ShowTotals = prevDiscreteField.BreakdownInfo.ShowTotals
                replacementField.BreakdownInfo.UseUnit = prevDiscreteField.BreakdownInfo.UseUnit

                '' Redefine the formatting / formula
                prevDiscreteField.CopyCommonPropertiesTo(replacementField)

                '"Redefine the names
                replacementField.FieldNameMultilingual.RawString = prevField.FieldNameMultilingual.RawString
                ' When the subheader has exactly two languages and one of them is the empty code,
                ' the empty-code text is set to the other language's text. Example: languages ""
                ' and "EN" get the EN text under "" as well.
                If replacementField.SubHeaderMultilingual.Languages.Count = 2 Then
                  Dim subheaderForEmptyLanguage As String = Nothing
                  Dim foundEmptyLanguage As Boolean = False
                  For Each lng In replacementField.SubHeaderMultilingual.Languages
                    If lng = "" Then
                      foundEmptyLanguage = True
                    Else
                      subheaderForEmptyLanguage = replacementField.SubHeaderMultilingual.GetText(lng)
                    End If
                  Next
                  If foundEmptyLanguage Then
                    replacementField.SubHeaderMultilingual.SetText(subheaderForEmptyLanguage, "")
                  End If
                End If
                replacementField.BreakdownInfo.MasterBreakdown.ShowMultipleFields = False
                ' Each part between commas becomes its own child.
                For Each singleDiscreteValue In prevDiscreteValue.Split(","c)
                  ' Children without a mnemonic get one that is unique among the stored fields.
                  Dim discreteField = replacementField.BreakdownInfo.MasterBreakdown.AddDiscreteValue(singleDiscreteValue)
                  ' Mnemonics set by AddDiscreteValue are kept.
                  If String.IsNullOrEmpty(discreteField.Mnemonic) Then
                    discreteField.Mnemonic = Me.Validator.GenerateUniqueMnemonic(discreteField, Me.fields.Values)
                  End If
                Next

                ' The combined value is removed from the old master before it is saved.
                prevField.BreakdownInfo.MasterBreakdown.RemoveDiscreteValue(prevDiscreteValue)
                ' This update must run before AddField: its cascade deletes the old child whose
                ' value was just removed, which frees the NumericID for the replacement; in the
                ' other order Dictionary.Add would throw on the duplicate ID.
                Me.UpdateField(prevField, "Admin", WbsFieldUpdateMode.DefinitionAndFormatting)
                ' Adds the replacement and, through the cascade, its single-value children.
                Me.AddField(replacementField, "Admin")

                Dim repairInfo As New RepairedFieldInfo
                repairInfo.FieldNumericID = replacementField.NumericID
                repairInfo.IsRepaired = True
                fixingSummary.Add(repairInfo)

              End If
            Next
            ' A master whose values were all moved out is deleted.
            If prevField.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues.Count = 0 Then
              '" Delete masters without discrete values
              Me.DeleteField(prevField.NumericID, "Admin")
            End If
          End If
        Next

        '" Report breakdown masters that cannot be repaired automatically
        For Each fld In Me.GetFields.ToList
          ' Only masters are checked here; children follow their master.
          If (fld.Kind = WbsFieldKind.BreakdownField) AndAlso (fld.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField) Then
            ' A master with no main field, no by-field and no values cannot be repaired
            ' automatically and is reported instead.
            If String.IsNullOrEmpty(fld.BreakdownInfo.MasterBreakdown.BreakdownMainField) AndAlso String.IsNullOrEmpty(fld.BreakdownInfo.MasterBreakdown.BreakdownByField) AndAlso (fld.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues.Count = 0) Then
              Dim repairInfo As New RepairedFieldInfo
              repairInfo.FieldNumericID = fld.NumericID
              repairInfo.IsRepaired = False
              Dim fldLabel = fld.FieldName
              ' The label joins name and subheader with " / " only when both are non-empty, then
              ' appends the ID, as in "Cost / Total [#312]".
              If (fldLabel.Length > 0) AndAlso (fld.SubHeader.Length > 0) Then
                fldLabel = fldLabel & " / " & fld.SubHeader
              End If
              ' The ID is always appended so fields with equal names can be told apart.
              fldLabel = fldLabel & String.Format(" [#{0}]", fld.NumericID.ToString)
              ' The label is inserted into the WbsFieldWasUpgradedIncorrectlyCase2 resource text.
              repairInfo.RepairText = String.Format(My.Resources.WbsFieldWasUpgradedIncorrectlyCase2, fldLabel)
              fixingSummary.Add(repairInfo)
              settledRepairWarning = True
            End If
          End If
        Next

        '" Remove the single empty discrete value of breakdowns without breakdown field
        For Each fld In Me.GetFields.ToList
          ' A master with a main field, no by-field and a single empty value loses that value and
          ' is saved, leaving it with no children.
          If (fld.Kind = WbsFieldKind.BreakdownField) AndAlso (fld.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField) _
              AndAlso (Not String.IsNullOrEmpty(fld.BreakdownInfo.MasterBreakdown.BreakdownMainField)) _
              AndAlso (String.IsNullOrEmpty(fld.BreakdownInfo.MasterBreakdown.BreakdownByField)) _
              AndAlso (fld.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues.Count = 1) _
              AndAlso (fld.BreakdownInfo.MasterBreakdown.BreakdownByDiscreteValues.First.BreakdownInfo.DiscreteValue.Value = "") Then
            ' Removing the value first means the UpdateField cascade below deletes the matching
            ' child.
            fld.BreakdownInfo.MasterBreakdown.RemoveDiscreteValue("")
            ' Saved as admin so the definition rows are written and the cascade runs.
            Me.UpdateField(fld, "Admin", WbsFieldUpdateMode.DefinitionAndFormatting)

            Dim repairInfo As New RepairedFieldInfo
            repairInfo.FieldNumericID = fld.NumericID
            repairInfo.IsRepaired = True
            fixingSummary.Add(repairInfo)
          End If
        Next

        ' Collects old-to-new mnemonic pairs for the propagation at the end of the renaming.
        Dim upgradedMnemonicByOrigMnemonic As New Dictionary(Of String, String)

        '" Give proper mnemonics to breakdown masters that got generic ones
        If Not repairIsDone Then
          ' Renaming runs only once, on the first pass; a later call triggered only by unrepaired
          ' fields skips it.
          For Each prevField In Me.GetFields.ToList
            Dim prevFieldMnemonic = prevField.Mnemonic
            ' Example: the field with ID 312 is renamed only while its mnemonic is exactly
            ' "Field_312".
            If prevFieldMnemonic = "Field_" & prevField.NumericID.ToString Then
              If prevField.Kind = WbsFieldKind.BreakdownField Then
                If (prevField.BreakdownInfo.Kind = WbsBreakdownFieldKind.BreakdownByField) _
                 AndAlso (Not String.IsNullOrEmpty(prevField.BreakdownInfo.MasterBreakdown.BreakdownMainField)) _
                 AndAlso (String.IsNullOrEmpty(prevField.BreakdownInfo.MasterBreakdown.BreakdownByField)) Then
                  ' Uniqueness is checked against every stored field, children included.
                  Dim correctMnemonic = Me.Validator.GenerateUniqueMnemonic(prevField, Me.GetAllFields)
                  ' Case-insensitive comparison, so a change of case only is not treated as a
                  ' rename.
                  If Not correctMnemonic.Equals(prevField.Mnemonic, StringComparison.CurrentCultureIgnoreCase) Then
                    ' Keys are distinct because each comes from its own "Field_<id>" mnemonic, and
                    ' masters renamed here no longer match in the second pass.
                    upgradedMnemonicByOrigMnemonic.Add(prevField.Mnemonic, correctMnemonic)
                    prevField.Mnemonic = correctMnemonic
                    Me.UpdateField(prevField, "Admin", WbsFieldUpdateMode.DefinitionAndFormatting)

                    If Not fixingSummary.Any(Function(f) f.FieldNumericID = prevField.NumericID) Then
                      Dim repairInfo As New RepairedFieldInfo
                      repairInfo.FieldNumericID = prevField.NumericID
                      repairInfo.IsRepaired = True
                      fixingSummary.Add(repairInfo)
                    End If

                  End If
                End If
              End If
            End If
          Next
        End If

        '" Give proper mnemonics to breakdown and progress fields that got generic ones
        If Not repairIsDone Then
          ' Second pass over all fields, children included, for breakdown fields with a master
          ' main field and for progress fields with a statement and a reference.
          For Each prevField In Me.GetAllFields.ToList
            Dim prevFieldMnemonic = prevField.Mnemonic
            ' Same "Field_<id>" pattern as the first pass.
            If prevFieldMnemonic = "Field_" & prevField.NumericID.ToString Then
              Dim changeMnemonic As Boolean = False
              Select Case prevField.Kind
                Case WbsFieldKind.BreakdownField
                  ' The master's main field is used, so children of a usable breakdown are renamed
                  ' too.
                  If (Not String.IsNullOrEmpty(prevField.BreakdownInfo.GetMasterField.BreakdownInfo.MasterBreakdown.BreakdownMainField)) Then
                    changeMnemonic = True
                  End If
                Case WbsFieldKind.ProgressField
                  ' A progress field needs both a non-zero statement and a reference to be
                  ' renamed.
                  If (prevField.ProgressStatement <> 0) AndAlso (Not String.IsNullOrEmpty(prevField.ProgressField)) Then
                    changeMnemonic = True
                  End If
              End Select
              If changeMnemonic Then
                ' Generated against the current set, which already contains the names given in the
                ' first pass.
                Dim correctMnemonic = Me.Validator.GenerateUniqueMnemonic(prevField, Me.GetAllFields)
                If Not correctMnemonic.Equals(prevField.Mnemonic, StringComparison.CurrentCultureIgnoreCase) Then
                  upgradedMnemonicByOrigMnemonic.Add(prevField.Mnemonic, correctMnemonic)
                  prevField.Mnemonic = correctMnemonic
                  Me.UpdateField(prevField, "Admin", WbsFieldUpdateMode.DefinitionAndFormatting)

                  If Not fixingSummary.Any(Function(f) f.FieldNumericID = prevField.NumericID) Then
                    Dim repairInfo As New RepairedFieldInfo
                    repairInfo.FieldNumericID = prevField.NumericID
                    repairInfo.IsRepaired = True
                    fixingSummary.Add(repairInfo)
                  End If
                End If
              End If
            End If
          Next
          ' Rewrites every formula and reference that used an old mnemonic; an empty map writes
          ' nothing.
          Me.UpdateWithChangedMnemonics(upgradedMnemonicByOrigMnemonic, "Admin", False)
        End If
        ' Marks the repair as done so later calls return at once unless unrepaired fields were
        ' reported.
        Me.Estimate.SetInformation("RepairForUpgradedWbsFieldsWasExecuted", 1, "", False, True)
        ' The second flag records whether any master was reported as not repairable, which keeps
        ' later calls running the repair.
        If settledRepairWarning Then
          Me.Estimate.SetInformation("UnrepairedUpgradedWbsFieldsExist", 1, "", False, True)
        Else
          Me.Estimate.SetInformation("UnrepairedUpgradedWbsFieldsExist", 0, "", False, True)
        End If
      Finally
        Me.Validator.Enabled = origValidatorEnabled
        Me.ResetChangesScheduledForWbsRepaint()
      End Try
      Return fixingSummary
    End Function
#End Region

#Region "WBS column custom data (Description/Unit bound to language distinction)"
    ''' <summary>
    ''' Stores one key/value in the metadata part of row 5 of a column. The cell keeps visible text
    ''' before the first "|" and escaped key/value pairs after it; setting Nothing removes the key.
    ''' Example: "Label" plus ConditionalFormat "x&gt;0" is written as
    ''' "Label|ConditionalFormat|x&gt;0".
    ''' </summary>
    Public Shared Sub SetExpandedWbsSheetCustomData(expandedWorksheet As SpreadsheetGear.IWorksheet, column As Integer, key As String, data As String)
      '" Read previously available data
      Dim oldData As String = expandedWorksheet.Cells(5, column).Text

      ' Without a "|" the whole cell is the visible part and there is no metadata.
      Dim visualPartial As String = oldData
      Dim metaDataPart As String = ""
      ' The first "|" separates the visible text from the metadata.
      Dim iDelimiterPos As Integer = visualPartial.IndexOf("|")
      If iDelimiterPos >= 0 Then
        visualPartial = oldData.Substring(0, iDelimiterPos)
        metaDataPart = oldData.Substring(iDelimiterPos + 1)
      End If

      ' Parses the existing pairs so other keys are kept.
      Dim metaDataDict As New InStringDelimitedDictionary(metaDataPart)
      ' Assigning Nothing removes the key instead of storing it.
      metaDataDict(key) = data
      metaDataPart = metaDataDict.Text

      ' With no metadata left the separator is dropped and only the visible text is written back.
      If String.IsNullOrEmpty(metaDataPart) Then
        ' The leading apostrophe makes the cell keep its content as text.
        expandedWorksheet.Cells(5, column).Value = "'" & visualPartial
      Else
        expandedWorksheet.Cells(5, column).Value = "'" & visualPartial & "|" & metaDataPart
      End If
    End Sub
    ''' <summary>
    ''' Reads one key from the metadata part of row 5; a missing key or a cell without metadata
    ''' gives Nothing.
    ''' </summary>
    Public Shared Function GetExpandedWbsSheetCustomData(expandedWorksheet As SpreadsheetGear.IWorksheet, column As Integer, key As String) As String
      Dim data As String = expandedWorksheet.Cells(5, column).Text

      Dim visualPartial As String = data
      Dim metaDataPart As String = ""
      ' Same split as the setter: the first "|" starts the metadata.
      Dim iDelimiterPos As Integer = visualPartial.IndexOf("|")
      If iDelimiterPos >= 0 Then
        visualPartial = data.Substring(0, iDelimiterPos)
        metaDataPart = data.Substring(iDelimiterPos + 1)
      End If

      ' The metadata is parsed into key/value pairs, keeping the keys as written.
      Dim metaDataDict As New InStringDelimitedDictionary(metaDataPart)
      ' Returns Nothing when the key is missing.
      Return metaDataDict.Item(key)
    End Function

#Region "Dictionary data stores"

    ''' <summary>
    ''' Key/value store serialised in a string: entries are separated by "|", a literal "\" is
    ''' written as "\\" and a literal "|" as "\|".
    ''' </summary>
    Private Class InStringDelimitedDictionary
      Public ReadOnly Property Text As String
        Get
          Return DictToString(dict)
        End Get
      End Property
      ''' <summary>
      ''' A Nothing backing string gives an empty store.
      ''' </summary>
      Public Sub New(backingString As String)
        If backingString Is Nothing Then
          backingString = ""
        End If
        ' The dictionary is filled once at construction; later edits are only visible through
        ' Text.
        LoadDictFromString(Me.dict, backingString)
      End Sub
      Private dict As New Dictionary(Of String, String)
      ''' <summary>
      ''' Parses alternating key and value tokens. Example: "a|1|b|2" gives a=1 and b=2; an odd
      ''' number of tokens, such as "a", gives an empty store.
      ''' </summary>
      Private Sub LoadDictFromString(dict As Dictionary(Of String, String), str As String)
        dict.Clear()
        ' Escaped backslashes and bars are swapped for placeholder strings before splitting, so
        ' escaped bars do not split tokens; both are turned back into plain characters afterwards.
        str = str.Replace("\\", "{7E11FE83-DE4E-4B12-8952-467D5AB3470C}")
        str = str.Replace("\|", "{4EA14DC8-B2BA-4E8D-9473-930C53800F3A}")
        ' Splitting is only done on bars that were not escaped.
        Dim tokens As String() = str.Split("|"c)
        ' Tokens are read in pairs, so the count must be even.
        If (tokens.Length > 0) AndAlso (tokens.Length Mod 2 = 0) Then
          For t As Integer = 0 To tokens.Length - 1 Step 2
            Dim key As String = tokens(t)
            key = key.Replace("{7E11FE83-DE4E-4B12-8952-467D5AB3470C}", "\")
            key = key.Replace("{4EA14DC8-B2BA-4E8D-9473-930C53800F3A}", "|")
            Dim value As String = tokens(t + 1)
            value = value.Replace("{7E11FE83-DE4E-4B12-8952-467D5AB3470C}", "\")
            value = value.Replace("{4EA14DC8-B2BA-4E8D-9473-930C53800F3A}", "|")
            dict.Add(key, value)
          Next
        End If
      End Sub
      ''' <summary>
      ''' Writes each key, a "|" and its value, escaping backslashes before bars so the escapes
      ''' themselves are not escaped again.
      ''' </summary>
      Private Function DictToString(dict As Dictionary(Of String, String)) As String
        Dim val As New System.Text.StringBuilder
        For Each kv In dict
          Dim token As String = kv.Key
          ' Backslashes are escaped first, otherwise the "\" added for a bar would be doubled.
          token = token.Replace("\", "\\")
          token = token.Replace("|", "\|")
          val.Append(token)
          val.Append("|"c)
          token = kv.Value
          token = token.Replace("\", "\\")
          token = token.Replace("|", "\|")
          val.Append(token)
        Next
        Return val.ToString
      End Function
      ''' <summary>
      ''' Reading a missing key returns Nothing; a Nothing key throws.
      ''' </summary>
      Default Public Property Item(key As String) As String
        Get
          If key Is Nothing Then
            Throw New ArgumentNullException("key")
          End If
          Dim value As String = Nothing
          dict.TryGetValue(key, value)
          Return value
        End Get
        Set(value As String)
          ' Setting Nothing deletes the key, which is how SetExpandedWbsSheetCustomData removes
          ' entries.
          If value Is Nothing Then
            dict.Remove(key)
          Else
            dict(key) = value
          End If
        End Set
      End Property
    End Class
    ''' <summary>
    ''' Key/value store kept as an XML document of the form &lt;dictionary&gt;&lt;value
    ''' key="..."&gt;text&lt;/value&gt;&lt;/dictionary&gt;; Text returns the document's outer XML.
    ''' </summary>
    Private Class InStringXmlDictionary
      Public ReadOnly Property Text As String
        Get
          Return xd.OuterXml
        End Get
      End Property
      Public Sub New(backingString As String)
        ' No XmlResolver, so external references in the loaded text are not resolved.
        xd.XmlResolver = Nothing
        ' An empty backing string starts from an empty dictionary element.
        If Not String.IsNullOrEmpty(backingString) Then
          xd.LoadXml(backingString)
        Else
          ' The root element new entries are appended to.
          xd.LoadXml("<dictionary/>")
        End If
      End Sub
      Private xd As New System.Xml.XmlDocument
      Default Public Property Item(key As String) As String
        Get
          If key Is Nothing Then
            Throw New ArgumentNullException("key")
          End If
          ' The key is placed in the XPath attribute test to find the single matching value
          ' element.
          Dim x = xd.SelectSingleNode(String.Format("/dictionary/value[@key='{0}']", key))
          If x Is Nothing Then
            Return Nothing
          End If
          Return x.InnerText
        End Get
        Set(value As String)
          '' Get the existing element
          Dim x = xd.SelectSingleNode(String.Format("/dictionary/value[@key='{0}']", key))

          ' A missing element is created only when there is a value; setting Nothing on a missing
          ' key does nothing.
          If x Is Nothing Then
            '' The element doesn't exist
            If value IsNot Nothing Then
              '' We are allowed to create it if we have a value
              Dim newElement = xd.CreateElement("value")
              newElement.SetAttribute("key", key)
              newElement.InnerText = value
              xd.DocumentElement.AppendChild(newElement)
            End If
          Else
            If value IsNot Nothing Then
              x.InnerText = value
            Else
              x.ParentNode.RemoveChild(x)
            End If
          End If
        End Set
      End Property
    End Class

#End Region
#End Region

#Region "Enums"
    ''' <summary>
    ''' Stored in the AffectedColumnSection column as 0 Common, 1 Header1, 2 Header2 and 3 Data;
    ''' each field has one formatting row per section and user.
    ''' </summary>
    Private Enum WbsColumnSection As Integer
      Common
      Header1
      Header2
      Data
    End Enum
    ''' <summary>
    ''' Chooses which parts SaveFieldToDB writes; only FormattingOnly leaves UpdateField without
    ''' validation, reload, cascades and repaint.
    ''' </summary>
    Public Enum WbsFieldUpdateMode As Integer
      DefinitionOnly
      FormattingOnly
      DefinitionAndFormatting
    End Enum
    'Flags:
    '1 for bold
    '2 for italic
    '4 for strikeout
    '8 for underline
    '16 for superscript
    '32 for subscript
    <Flags>
    Private Enum ColumnFontStyles As Integer
      ''' <summary>
      ''' Bit values stored in the FontStyles column; several can be combined, for example 3 for
      ''' bold italic.
      ''' </summary>
      None = 0
      Bold = 1
      Italic = 2
      Strikeout = 4
      Underline = 8
      Superscript = 16
      Subscript = 32
    End Enum
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
      ' Cleanup runs once; with disposing True it detaches the schema handler and closes the
      ' cached evaluation workbook.
      If Not Me.disposedValue Then
        If disposing Then
          ' Removing the handler lets the estimate stop referencing this repository.
          If Me.Estimate IsNot Nothing Then
            RemoveHandler Me.Estimate.EstimateChanged, AddressOf EstimateChanged
          End If
          ' The workbook only exists if EvaluateLocalizedFormula was called.
          If Me.dummyWorkbookForFormulaEvaluattion IsNot Nothing Then
            Me.dummyWorkbookForFormulaEvaluattion.Close()
          End If
        End If
      End If
      ' Set even when disposing is False, so later calls skip cleanup.
      Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Scratch workbook created on demand by EvaluateLocalizedFormula and rebuilt when the current
    ''' culture changes; Dispose closes it.
    ''' </summary>
    Private dummyWorkbookForFormulaEvaluattion As SpreadsheetGear.IWorkbook = Nothing

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
      '' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
    End Sub
#End Region


  End Class
End Namespace
