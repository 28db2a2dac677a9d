' Holds the boolean editing options of one Estimate and stores each one in the estimate's
' information store under the key "#" plus the enum member name plus "#". The constructor sets
' defaults, then loads each stored value, and writes the default back through SetFlag when loading
' fails. SetFlag updates the in-memory array, persists the value and, for some options, changes
' BoQ rows or marks the estimate for reindexing or recalculation. The two dictionaries only record
' which options are linked or exclusive; nothing here enforces them.
Namespace QDAPI
Public Class clEditingOptions
    ''' <summary>
    ''' Member names are the storage keys, so renaming a member loses its stored value. LastField
    ''' only sizes the array. A member added after UseTotalModeByDefaultInWBS is not loaded unless
    ''' the constructor's loop bound changes.
    ''' </summary>
    Public Enum FL
        ForceQtyTo1ForTasks = 0
        ForceQtyTo1ForBranches
        CheckFirstInEstimate
        NoMsgWhenEditingNegoAndEfficiency
        UsePredefinedMinuteWorkbooks
        HandleRepFieldsOfForcedPricesAsNative
        CentralizedStorage
        EditDatabaseOfEstimatesInMinutes
        SynchronizeUniqueFieldsForAllRows
        MoveCursorDown
        MoveCursorRight
        MoveCursorDownWBS
        MoveCursorRightWBS
        DeleteMinutesWhenDraggingToWBS
        ShowWarningMessagesWhenEditing
        AllowHammockTasks
        ShowListOfReferences
        ShowListOfReferencesWithCheck
        ShowListOfDescriptions
        UseTotalModeByDefaultInWBS
        LastField
    End Enum

    ''' <summary>
    ''' The upper bound is LastField, so every member has a slot, and LastField's own slot is
    ''' unused.
    ''' </summary>
    Private flags(FL.LastField) As Boolean

    Public SetOthersWhenSet As New Dictionary(Of FL, List(Of FL))
    Public Only1Allowed As New Dictionary(Of FL, List(Of FL))
    Private estimate As Estimate

    Public Function GetFlag(ByVal flagId As FL) As Boolean
        Return flags(flagId)
    End Function

    ''' <summary>
    ''' Does nothing when the value is unchanged, unless forced. True is stored as CDbl(True), which
    ''' is -1, and loading treats any nonzero value as true.
    ''' </summary>
    Public Sub SetFlag(ByVal flagId As FL, ByVal value As Boolean, Optional ByVal forced As Boolean = False)
        If flags(flagId) <> value Or forced Then
            flags(flagId) = value
            Dim s As String = "#" & flagId.ToString & "#"
            estimate.AllowWritingPrivateVariables = True
            estimate.SetInformation(s, CDbl(value), "", False, Not forced)
            estimate.AllowWritingPrivateVariables = False

            Using cmd As New System.Data.SQLite.SQLiteCommand("", estimate.EstimateConnection)

            ' Options listed with no body are only persisted. The cursor-direction options also
            ' mark the estimate for reindexing.
            Select Case flagId
                Case clEditingOptions.FL.CheckFirstInEstimate
                Case FL.NoMsgWhenEditingNegoAndEfficiency
                Case FL.UsePredefinedMinuteWorkbooks
                Case FL.HandleRepFieldsOfForcedPricesAsNative
                Case FL.CentralizedStorage
                Case FL.EditDatabaseOfEstimatesInMinutes
                Case FL.MoveCursorDown, FL.MoveCursorRight,
                     FL.MoveCursorDownWBS, FL.MoveCursorRightWBS
                    estimate.MustReindex = True
                ' Acts only when the option is switched on: every non-minute row of the current
                ' progress statement gets quantity 1. Switching it off leaves quantities as they
                ' are.
                Case FL.ForceQtyTo1ForBranches
                    If value Then
                        cmd.CommandText = "Update BoQ Set BoQQuantity = 1 Where ProgressStatementItBelongs = " & estimate.ProgressStatement &
                            " AND BoQIsAMinute = 0"
                        cmd.ExecuteNonQuery()
                        estimate.MustRecalcDetailRows = True
                        estimate.MustReindex = True
                    End If
                ' Same as above, but for minute rows (BoQIsAMinute = 1).
                Case FL.ForceQtyTo1ForTasks
                    If value Then
                        cmd.CommandText = "Update BoQ Set BoQQuantity = 1 Where ProgressStatementItBelongs = " & estimate.ProgressStatement &
                            " AND BoQIsAMinute = 1"
                        cmd.ExecuteNonQuery()
                        estimate.MustRecalcDetailRows = True
                        estimate.MustReindex = True
                    End If
                ' Runs the synchronization inside a transaction. On an exception it rolls back and
                ' swallows the error, so the flag stays set and persisted.
                Case FL.SynchronizeUniqueFieldsForAllRows
                    If value Then
                        Try
                            estimate.BeginTransaction("clEditingOptions1", False)
                            estimate.SynchronizeUniqueFields(Nothing)
                            estimate.CommitTransaction(False, False)
                        Catch ex As Exception
                            estimate.RollbackTransaction(False)
                        End Try

                    End If
            End Select
            End Using
        End If


    End Sub

    Public Sub New(estimate As Estimate, NewCreatedEstimate As Boolean)
        Me.estimate = estimate
        flags(FL.ForceQtyTo1ForBranches) = False
        flags(FL.ForceQtyTo1ForTasks) = False
        flags(FL.CheckFirstInEstimate) = False
        flags(FL.NoMsgWhenEditingNegoAndEfficiency) = False
        flags(FL.UsePredefinedMinuteWorkbooks) = False ' We suppose here that false = 0
        flags(FL.HandleRepFieldsOfForcedPricesAsNative) = False
        flags(FL.CentralizedStorage) = False
        flags(FL.EditDatabaseOfEstimatesInMinutes) = False
        flags(FL.SynchronizeUniqueFieldsForAllRows) = False
        flags(FL.MoveCursorDown) = False
        flags(FL.MoveCursorRight) = False
        flags(FL.MoveCursorDownWBS) = False
        flags(FL.MoveCursorRightWBS) = False
        flags(FL.DeleteMinutesWhenDraggingToWBS) = False
        flags(FL.ShowWarningMessagesWhenEditing) = True
        flags(FL.AllowHammockTasks) = False
        flags(FL.ShowListOfReferences) = False
        flags(FL.ShowListOfReferencesWithCheck) = False
        flags(FL.ShowListOfDescriptions) = False
        flags(FL.UseTotalModeByDefaultInWBS) = False

        Dim fieldId As FL
        Dim s As String
        Dim f1 As List(Of FL)

        ' When reading fails, the default is written with forced = True, which also runs the side
        ' effects. A cursor-direction option therefore marks the estimate for reindexing, while
        ' the Force options, which default to False, change no rows.
        For fieldId = FL.ForceQtyTo1ForTasks To FL.UseTotalModeByDefaultInWBS
            s = "#" & fieldId.ToString & "#"
            Try
                flags(fieldId) = estimate.GetInformationValue(s, False) <> 0.0#
            Catch ex As Exception
                SetFlag(fieldId, flags(fieldId), True)
            End Try
        Next fieldId
        f1 = New List(Of FL)
        f1.Add(FL.ForceQtyTo1ForBranches)
        SetOthersWhenSet.Add(FL.ForceQtyTo1ForTasks, f1)

        f1 = New List(Of FL)
        f1.Add(FL.MoveCursorDown)
        f1.Add(FL.MoveCursorRight)
        ' Both keys of a pair point to the same list instance, so a change made through one key
        ' also shows through the other.
        Only1Allowed.Add(FL.MoveCursorDown, f1)
        Only1Allowed.Add(FL.MoveCursorRight, f1)

        f1 = New List(Of FL)
        f1.Add(FL.MoveCursorDownWBS)
        f1.Add(FL.MoveCursorRightWBS)
        Only1Allowed.Add(FL.MoveCursorDownWBS, f1)
        Only1Allowed.Add(FL.MoveCursorRightWBS, f1)

        f1 = New List(Of FL)
        f1.Add(FL.ShowListOfReferences)
        f1.Add(FL.ShowListOfReferencesWithCheck)
        Only1Allowed.Add(FL.ShowListOfReferences, f1)
        Only1Allowed.Add(FL.ShowListOfReferencesWithCheck, f1)

    End Sub

End Class
End Namespace
