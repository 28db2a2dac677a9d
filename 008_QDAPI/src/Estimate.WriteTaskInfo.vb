' Updates one existing BoQ task row in the estimate's SQLite database from a TaskInfo object.
' WriteTaskInfo checks the index, starts an internal transaction when transactions are automatic,
' loads only the columns the task mask allows into a DataSet, edits that single row and writes it
' back through a command builder. Edits that affect computations set local flags. After the row is
' saved, those flags drive follow-up SQL on option lines and Minutes rows, the BoQ wrong-data
' flags, quantity recalculation and minute checks, and then a change event is raised. A failure
' inside the main block rolls back the internal transaction and is rethrown as a QDAPIException.
Imports System.Data.SQLite
Imports QDAPI
Imports ADB = LorsaTro.Data
Imports QDC = LorsaTro.Common
Imports DevExpress
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports QDVP = LorsaTro.Common.Printing
Imports QdV.CommonApi
Imports QdV.UserApi
Imports Qdv
Imports LorsaTro.Common
Imports Dispatcher

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable 'Explicit the method for terminating the current dataset

    'Provides a description of the last TX

#Region "Access to TaskInfo fields"


    ''' <summary>
    ''' Writes data starting with the selected taskindex cell.
    ''' </summary>
    Public Sub WriteTaskInfo(ByRef taskinfoobject As TaskInfo, ByVal taskindex As String)
        ' Set by any change that alters computed values (quantity, ByTotal, forced
        ' mode/price/coeff, link data, custom values, option state). When it is True,
        ' SetBoQIsWrongFlags runs after the save.
        Dim IsQuantityChanged As Boolean = False 'Flag to know if the quantities must be recalculated
        ' A narrower flag, set only by changes to quantity, ByTotal or option state, or by the
        ' top-level option reset. When it is True and the index starts with "0",
        ' RecalcInternalQuantities runs.
        Dim NeedsSignificantRecalculation As Boolean = False
        ' Holds a deferred bulk UPDATE for the rows that share this task's index prefix. It is
        ' built during an option transition and executed only after the adapter has saved the task
        ' row. An empty string means there is nothing to run.
        Dim UpdateStrandedOptionLines As String = ""
        ' Set by a ByTotal change and also by either option transition. On a progress statement it
        ' triggers the Minutes invalidation after the save.
        Dim ThisIsAnUpdateOfByTotal As Boolean = False
        ' Collects tags naming which properties were written, such as WBS_Item or WBS_Quantity.
        ' The list is passed to CheckMinutesNeedsCalc near the end.
        Dim TempOptions As List(Of String)
        ' Both checks run before any transaction or database write, so a bad index fails without
        ' side effects.
        If Len(taskindex) <> 24 Then Throw New QDAPIException(30017) 'The entered taskindex is wrong
        ' taskindex is placed inside single-quoted SQL literals in every statement below, so an
        ' apostrophe in it would end the literal early.
        If taskindex.Contains("'") Then Throw New QDAPIException(30017) 'The entered taskindex is wrong
        ' Updating requires the row to exist already. The count of at least one row also
        ' guarantees that Rows(0) exists after Fill further down.
        If GetCount("FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & taskindex & "'") <= 0 Then
            Throw New QDAPIException(30019) 'The entered taskindex is wrong - Try to insert a new task rather than updating an existing one
        End If
        ' Under automatic control, a transaction is started before the first write so the Catch
        ' block can roll everything back. With manual transactions the caller owns the transaction
        ' and nothing is started here.
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("WriteTaskInfo") 'Transaction control is automatic
        'First, we build a field list
        Dim fields As String = "RowID, BOQSellingDataIsWrong, BOQDataIsWrong, BOQIsAnOption, BOQProgressPosOnScreen"

        ' Each column is added when the mask is off or when its mask flag is set. With the mask
        ' off, every column is selected. RowID gives the command builder a key to build its
        ' UPDATE. BOQIsAnOption and BOQProgressPosOnScreen are always in the base list because
        ' code below reads or writes them even when their mask flags are off.
        With taskinfoobject
            If .TaskMaskObject.Label Or Not .UseTaskMask Then
                fields &= ", BOQLabel"
            End If
            If .TaskMaskObject.Unit Or Not .UseTaskMask Then
                fields &= ", BOQUnit"
            End If
            If .TaskMaskObject.Quantity Or Not .UseTaskMask Then
                fields &= ", BOQQuantity"
            End If
            If .TaskMaskObject.ByTotal Or Not .UseTaskMask Then
                fields &= ", BOQByTotal"
            End If
            If .TaskMaskObject.ForcedMode Or Not .UseTaskMask Then
                fields &= ", BOQForcedMode"
            End If
            If .TaskMaskObject.ForcedPrice Or Not .UseTaskMask Then
                fields &= ", BOQForcedPrice"
            End If
            If .TaskMaskObject.ForcedCoeff Or Not .UseTaskMask Then
                fields &= ", BOQForcedCoeff"
            End If
            If .TaskMaskObject.DataMemo Or Not .UseTaskMask Then
                fields &= ", BOQDataMemo"
            End If
            If .TaskMaskObject.Description Or Not .UseTaskMask Then
                fields &= ", BOQDescription"
            End If
            If .TaskMaskObject.SheetInExcel Or Not .UseTaskMask Then
                fields &= ", BOQSheetInExcel"
            End If
            If .TaskMaskObject.LineInExcel Or Not .UseTaskMask Then
                fields &= ", BOQLineInExcel"
            End If
            If .TaskMaskObject.ColumnInExcel Or Not .UseTaskMask Then
                fields &= ", BOQColumnInExcel"
            End If
            If .TaskMaskObject.IsAnOption Or Not .UseTaskMask Then
                fields &= ", BOQIsAnOption"
            End If
            If .TaskMaskObject.TheTaskOwner Or Not .UseTaskMask Then
                fields &= ", BOQTheTaskOwner"
            End If
            If .TaskMaskObject.Guid Or Not .UseTaskMask Then
                fields &= ", BOQGuid"
            End If
            If .TaskMaskObject.LinkedToParent Or Not .UseTaskMask Then
                fields &= ", BOQLinkedToParent"
            End If
            If .TaskMaskObject.TypeOfLink Or Not .UseTaskMask Then
                fields &= ", BOQTypeOfLink"
            End If
            ' Custom texts, custom values and alternate quantities are each masked as one group of
            ' five columns, so they are selected all together or not at all.
            If .TaskMaskObject.CoCTexts Or Not .UseTaskMask Then
                fields &= ", BOQCoCText00, BOQCoCText01, BOQCoCText02, BOQCoCText03, BOQCoCText04"
            End If
            If .TaskMaskObject.CoCValues Or Not .UseTaskMask Then
                fields &= ", BOQCoCValue00, BOQCoCValue01, BOQCoCValue02, BOQCoCValue03, BOQCoCValue04"
            End If
            If .TaskMaskObject.AlternateQuantities Or Not .UseTaskMask Then
                fields &= ", BOQAlternateQty00, BOQAlternateQty01, BOQAlternateQty02, BOQAlternateQty03, BOQAlternateQty04"
            End If
        End With

        ' The SELECT fixes which columns exist in the DataTable and which columns the generated
        ' UPDATE writes. A column can only be edited below if it was added to the list above.
        Dim ThisDataAdapter As New SQLiteDataAdapter("SELECT " & fields & " FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & taskindex & "'", EstimateConnection)
        ' The command builder derives the adapter's UPDATE command from this SELECT. No UPDATE
        ' text is written by hand.
        Dim ThisCommandBuilder As New SQLiteCommandBuilder(ThisDataAdapter)

        'On charge maintenant les données du curseur
        Dim ThisDataSet As New DataSet()
        ' Loads the matching row. All edits below work on Rows(0) in memory and reach the database
        ' only at the adapter Update call.
        ThisDataAdapter.Fill(ThisDataSet, "BoQ")

        'Initialisation de la liste des propriétés modifiées
        TempOptions = New List(Of String)

        ' Everything from the edits to the change event sits inside this Try. An exception
        ' anywhere in it, including one from a handler of the raised event, goes to the rollback
        ' path.
        Try
            With taskinfoobject

                'If the mask is off, we update everything
                If Not .UseTaskMask Then
                    'Each field is tested to see if it is necessary to update it
                    ThisDataSet.Tables("Boq").Rows(0)("BOQLabel") = .Label
                    ' The label is written unconditionally and WBS_Item is always tagged, even
                    ' when the label is unchanged. Description, by contrast, is tagged only when
                    ' it differs.
                    TempOptions.Add("WBS_Item")
                    ThisDataSet.Tables("Boq").Rows(0)("BOQUnit") = .Unit
                    ' Each value is compared with the stored one first, so the flags are raised
                    ' only by real changes. Rewriting the same quantity sets no flag.
                    If .Quantity <> ThisDataSet.Tables("Boq").Rows(0)("BOQQuantity") Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQQuantity") = .Quantity
                        IsQuantityChanged = True
                        NeedsSignificantRecalculation = True
                        TempOptions.Add("WBS_Quantity")
                    End If
                    ' ByTotal is stored through Common.Bool2SQLValue and read back with CBool, so
                    ' the comparison is done as a Boolean. A change also resets the progress
                    ' position to 0.0.
                    If .ByTotal <> CBool(ThisDataSet.Tables("Boq").Rows(0)("BOQByTotal")) Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQByTotal") = Common.Bool2SQLValue(.ByTotal)
                        ThisDataSet.Tables("Boq").Rows(0)("BOQprogressPosOnscreen") = 0.0
                        ThisIsAnUpdateOfByTotal = True
                        IsQuantityChanged = True
                        NeedsSignificantRecalculation = True
                    End If
                    ' Forced mode, forced price and forced coeff set only IsQuantityChanged. Their
                    ' changes mark the BoQ data as wrong but do not trigger
                    ' RecalcInternalQuantities.
                    If .ForcedMode <> ThisDataSet.Tables("Boq").Rows(0)("BOQForcedMode") Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQForcedMode") = .ForcedMode
                        IsQuantityChanged = True
                    End If
                    If .ForcedPrice <> ThisDataSet.Tables("Boq").Rows(0)("BOQForcedPrice") Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQForcedPrice") = .ForcedPrice
                        IsQuantityChanged = True
                    End If
                    If .ForcedCoeff <> ThisDataSet.Tables("Boq").Rows(0)("BOQForcedCoeff") Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQForcedCoeff") = .ForcedCoeff
                        IsQuantityChanged = True
                    End If
                    ThisDataSet.Tables("Boq").Rows(0)("BOQDataMemo") = .DataMemo

                    ' Only a changed description is written and tagged as WBS_Description.
                    If ThisDataSet.Tables("Boq").Rows(0)("BOQDescription") <> .Description Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQDescription") = .Description
                        TempOptions.Add("WBS_Description")
                    End If
                    ' The Excel location fields are written unconditionally and raise no flags.
                    ThisDataSet.Tables("Boq").Rows(0)("BOQSheetInExcel") = .SheetInExcel
                    ThisDataSet.Tables("Boq").Rows(0)("BOQLineInExcel") = .LineInExcel
                    ThisDataSet.Tables("Boq").Rows(0)("BOQColumnInExcel") = .ColumnInExcel

                    'Option management here.
                    If ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") <> .IsAnOption Then
                        ' Only two transitions are handled. From 0 to 1, the task becomes 1 and
                        ' the other rows under its significant prefix get 2 through the deferred
                        ' statement. From 1 to 0, every row with that prefix, including the task
                        ' itself, returns to 0. Any other pair of values, such as one involving 2,
                        ' leaves the column unchanged.
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = 0 And .IsAnOption = 1 Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = .IsAnOption
                            ThisDataSet.Tables("Boq").Rows(0)("BOQprogressPosOnscreen") = 0.0
                            ' The statement is stored rather than run at once, so that the adapter
                            ' writes the task row before the bulk update touches rows with the
                            ' same prefix.
                            UpdateStrandedOptionLines = "UPDATE BoQ SET BOQIsAnOption = 2, BoQProgressPosOnScreen = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%' AND BOQHexIndex <> '" & taskindex & "'"
                            ThisIsAnUpdateOfByTotal = True
                            IsQuantityChanged = True
                            NeedsSignificantRecalculation = True
                            TempOptions.Add("WBS_IsOption")
                        ElseIf ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = 1 And .IsAnOption = 0 Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = .IsAnOption
                            ThisDataSet.Tables("Boq").Rows(0)("BOQprogressPosOnscreen") = 0.0
                            UpdateStrandedOptionLines = "UPDATE BoQ SET BOQIsAnOption = 0, BoQProgressPosOnScreen = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'"
                            ThisIsAnUpdateOfByTotal = True
                            IsQuantityChanged = True
                            NeedsSignificantRecalculation = True
                            TempOptions.Add("WBS_IsOption")
                        End If
                    End If

                    ' The owner is always written and always tagged as WBS_Owner.
                    ThisDataSet.Tables("Boq").Rows(0)("BOQTheTaskOwner") = .TheTaskOwner
                    TempOptions.Add("WBS_Owner")
                    ThisDataSet.Tables("Boq").Rows(0)("BOQGuid") = .Guid

                    'A task is either linked to its parent or not, and this data cannot be over-ridden
                    If CommonFunctions.EnsureNotNullString(ThisDataSet.Tables("Boq").Rows(0)("BOQLinkedToParent")) <> .LinkedToParent Then
                        IsQuantityChanged = True
                        ThisDataSet.Tables("Boq").Rows(0)("BOQLinkedToParent") = .LinkedToParent
                    End If

                    If ThisDataSet.Tables("Boq").Rows(0)("BOQTypeOfLink") <> .TypeOfLink Then
                        IsQuantityChanged = True
                        ThisDataSet.Tables("Boq").Rows(0)("BOQTypeOfLink") = .TypeOfLink
                    End If

                    'Management of Custom columns - First the texts
                    ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText00") = .CoCText00
                    If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue00") <> .CoCValue00 Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue00") = .CoCValue00
                        IsQuantityChanged = True
                    End If
                    ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText01") = .CoCText01
                    If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue01") <> .CoCValue01 Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue01") = .CoCValue01
                        IsQuantityChanged = True
                    End If
                    ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText02") = .CoCText02
                    If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue02") <> .CoCValue02 Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue02") = .CoCValue02
                        IsQuantityChanged = True
                    End If
                    ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText03") = .CoCText03
                    If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue03") <> .CoCValue03 Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue03") = .CoCValue03
                        IsQuantityChanged = True
                    End If
                    ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText04") = .CoCText04
                    If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue04") <> .CoCValue04 Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue04") = .CoCValue04
                        IsQuantityChanged = True
                    End If

                    'Management of Alternate Quantities
                    ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty00") = .AlternateQty00
                    ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty01") = .AlternateQty01
                    ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty02") = .AlternateQty02
                    ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty03") = .AlternateQty03
                    ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty04") = .AlternateQty04
                Else
                    If .TaskMaskObject.Label Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQLabel") = .Label
                        TempOptions.Add("WBS_Item")
                    End If
                    If .TaskMaskObject.Unit Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQUnit") = .Unit
                    End If
                    ' AndAlso matters here: when the Quantity flag is off, BOQQuantity was not
                    ' selected, so reading it would fail. The nested Ifs below guard their reads
                    ' the same way.
                    If .TaskMaskObject.Quantity AndAlso ThisDataSet.Tables("Boq").Rows(0)("BOQQuantity") <> .Quantity Then
                        IsQuantityChanged = True
                        NeedsSignificantRecalculation = True
                        ThisDataSet.Tables("Boq").Rows(0)("BOQQuantity") = .Quantity
                        TempOptions.Add("WBS_Quantity")
                    End If
                    ' A ByTotal change has the same effects as in the unmasked branch: the
                    ' progress position is reset, and both recalculation flags and the ByTotal
                    ' marker are set.
                    If .TaskMaskObject.ByTotal Then
                        If .ByTotal <> CBool(ThisDataSet.Tables("Boq").Rows(0)("BOQByTotal")) Then
                            IsQuantityChanged = True
                            NeedsSignificantRecalculation = True
                            ThisDataSet.Tables("Boq").Rows(0)("BOQByTotal") = Common.Bool2SQLValue(.ByTotal)
                            ThisDataSet.Tables("Boq").Rows(0)("BOQprogressPosOnscreen") = 0.0
                            ThisIsAnUpdateOfByTotal = True
                        End If
                    End If
                    If .TaskMaskObject.ForcedMode Then
                        If .ForcedMode <> ThisDataSet.Tables("Boq").Rows(0)("BOQForcedMode") Then
                            IsQuantityChanged = True
                            ThisDataSet.Tables("Boq").Rows(0)("BOQForcedMode") = .ForcedMode
                        End If
                    End If
                    If .TaskMaskObject.ForcedPrice Then
                        If .ForcedPrice <> ThisDataSet.Tables("Boq").Rows(0)("BOQForcedPrice") Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQForcedPrice") = .ForcedPrice
                            IsQuantityChanged = True
                        End If
                    End If
                    If .TaskMaskObject.ForcedCoeff Then
                        If .ForcedCoeff <> ThisDataSet.Tables("Boq").Rows(0)("BOQForcedCoeff") Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQForcedCoeff") = .ForcedCoeff
                            IsQuantityChanged = True
                        End If
                    End If
                    If .TaskMaskObject.DataMemo Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQDataMemo") = .DataMemo
                    End If
                    If .TaskMaskObject.Description Then
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQDescription") <> .Description Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQDescription") = .Description
                            TempOptions.Add("WBS_Description")
                        End If
                    End If
                    If .TaskMaskObject.SheetInExcel Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQSheetInExcel") = .SheetInExcel
                    End If
                    If .TaskMaskObject.LineInExcel Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQLineInExcel") = .LineInExcel
                    End If
                    If .TaskMaskObject.ColumnInExcel Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQColumnInExcel") = .ColumnInExcel
                    End If

                    'Option management here. 
                    If .TaskMaskObject.IsAnOption Then
                        ' Same transition rules as the unmasked branch. Only a change from 0 to 1
                        ' or from 1 to 0 writes the column and queues the deferred statement.
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") <> .IsAnOption Then
                            If ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = 0 And .IsAnOption = 1 Then
                                ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = .IsAnOption
                                ThisDataSet.Tables("Boq").Rows(0)("BOQprogressPosOnscreen") = 0.0
                                UpdateStrandedOptionLines = "UPDATE BoQ SET BOQIsAnOption = 2, BoQProgressPosOnScreen = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%' AND BOQHexIndex <> '" & taskindex & "'"
                                ThisIsAnUpdateOfByTotal = True
                                IsQuantityChanged = True
                                NeedsSignificantRecalculation = True
                                TempOptions.Add("WBS_IsOption")
                            ElseIf ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = 1 And .IsAnOption = 0 Then
                                ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = .IsAnOption
                                ThisDataSet.Tables("Boq").Rows(0)("BOQprogressPosOnscreen") = 0.0
                                UpdateStrandedOptionLines = "UPDATE BoQ SET BOQIsAnOption = 0, BoQProgressPosOnScreen = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'"
                                ThisIsAnUpdateOfByTotal = True
                                IsQuantityChanged = True
                                NeedsSignificantRecalculation = True
                                TempOptions.Add("WBS_IsOption")
                            End If
                        End If
                    End If

                    ' WBS_Owner is tagged whenever the owner mask is set, whether or not the value
                    ' changed.
                    If .TaskMaskObject.TheTaskOwner Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQTheTaskOwner") = .TheTaskOwner
                        TempOptions.Add("WBS_Owner")
                    End If
                    If .TaskMaskObject.Guid Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQGuid") = .Guid
                    End If

                    'A task is either linked to its parent or not, and this data cannot be over-ridden
                    If .TaskMaskObject.LinkedToParent Then
                        If CommonFunctions.EnsureNotNullString(ThisDataSet.Tables("Boq").Rows(0)("BOQLinkedToParent")) <> .LinkedToParent Then
                            IsQuantityChanged = True
                            ThisDataSet.Tables("Boq").Rows(0)("BOQLinkedToParent") = .LinkedToParent
                        End If
                    End If
                    If .TaskMaskObject.TypeOfLink Then
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQTypeOfLink") <> .TypeOfLink Then
                            IsQuantityChanged = True
                            ThisDataSet.Tables("Boq").Rows(0)("BOQTypeOfLink") = .TypeOfLink
                        End If
                    End If

                    'Management of Custom columns - First the texts
                    If .TaskMaskObject.CoCTexts Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText00") = .CoCText00
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText01") = .CoCText01
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText02") = .CoCText02
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText03") = .CoCText03
                        ThisDataSet.Tables("Boq").Rows(0)("BOQCoCText04") = .CoCText04
                    End If
                    ' Each of the five custom values is compared separately. Any single difference
                    ' sets IsQuantityChanged.
                    If .TaskMaskObject.CoCValues Then
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue00") <> .CoCValue00 Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue00") = .CoCValue00
                            IsQuantityChanged = True
                        End If
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue01") <> .CoCValue01 Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue01") = .CoCValue01
                            IsQuantityChanged = True
                        End If
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue02") <> .CoCValue02 Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue02") = .CoCValue02
                            IsQuantityChanged = True
                        End If
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue03") <> .CoCValue03 Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue03") = .CoCValue03
                            IsQuantityChanged = True
                        End If
                        If ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue04") <> .CoCValue04 Then
                            ThisDataSet.Tables("Boq").Rows(0)("BOQCoCValue04") = .CoCValue04
                            IsQuantityChanged = True
                        End If
                    End If

                    'Management of Alternate Quantities
                    If .TaskMaskObject.AlternateQuantities Then
                        ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty00") = .AlternateQty00
                        ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty01") = .AlternateQty01
                        ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty02") = .AlternateQty02
                        ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty03") = .AlternateQty03
                        ThisDataSet.Tables("Boq").Rows(0)("BOQAlternateQty04") = .AlternateQty04
                    End If
                End If

                'Management of the case where a top level task would be an option
                If ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") > 0 AndAlso taskindex = "001000000000000000000000" Then
                    ThisDataSet.Tables("Boq").Rows(0)("BOQIsAnOption") = 0
                    UpdateStrandedOptionLines = ""
                    IsQuantityChanged = True
                    NeedsSignificantRecalculation = True
                End If

            End With 'End of the with .taskinfoobject bloc

            'Now, the changes are saved to the database
            ThisDataAdapter.Update(ThisDataSet, "BoQ")
            'and then we clean the mess.
            ThisDataSet.Dispose()
            ThisDataAdapter.Dispose()

            ' On a progress statement, a ByTotal change or an option transition marks Minutes rows
            ' as needing recalculation. The affected rows are those whose TaskIndex appears as
            ' BoQLinkedToParent on any BoQ row sharing this task's significant prefix.
            If IsProgressStatement Then
                If ThisIsAnUpdateOfByTotal Then
                    ' Each ad hoc statement gets its own command from GetNewCommand, which is
                    ' disposed right after use.
                    Dim CustomCmd As SQLiteCommand = GetNewCommand()
                    SQLiteExecNonQuery("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (Select Distinct BoQLinkedToParent From BoQ Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%')", CustomCmd)
                    CustomCmd.Dispose()
                End If
            End If

            ' The deferred option statement from the transition code runs here, after the row
            ' save. It is skipped when the top-level reset cleared it.
            If UpdateStrandedOptionLines <> "" Then
                Dim CustomCmd As SQLiteCommand = GetNewCommand()
                SQLiteExecNonQuery(UpdateStrandedOptionLines, CustomCmd)
                CustomCmd.Dispose()
            End If
            ' Runs when anything affecting computed values changed, including changes that do not
            ' need a full recalculation.
            If IsQuantityChanged Then
                SetBoQIsWrongFlags(True, "")
            End If
            'If a significant quantity is changed, all parents are recalculated
            If NeedsSignificantRecalculation And taskindex.StartsWith("0") Then RecalcInternalQuantities(False, taskindex, False)
            ' Runs on every successful write, even when TempOptions is empty.
            CheckMinutesNeedsCalc(taskindex, TempOptions, False)

            'Now we notify that something occured.
            RaiseDbaseChangedEvent(WhatIsChanged.TaskData, taskindex, 0)
            mustrecord = True

        Catch ex As Exception
            'In case of error
            'Commit is not done, thus automatically reverted,
            If Not TransactionsAreManual Then
                'we delete details about TX, and we raise an error
                RollbackInternalTransaction()
                ' Rollback and clearing of RollBackInfo happen only under automatic control. With
                ' manual transactions the caller must roll back its own transaction.
                RollBackInfo = ""
            End If
            ' The original exception is kept as the inner exception of code 30051, so the cause is
            ' still available to the caller.
            Throw New QDAPIException(30051, ex)
        End Try

    End Sub


#End Region

End Class
End Namespace
