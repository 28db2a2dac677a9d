' Keeps an Estimate's overhead workbook in step with its column definitions. Sheets are identified
' by marker cells: IV2 holds a type tag, IV3 can mark the sheet as TEMPLATE or NATIVE, and IV4
' holds the set-of-fields key. ConformOverheadSheetsToEstimate matches tagged sheets against
' column definers, deletes sheets that no definer claims, inserts missing ones, drops workbook
' names whose prefix no longer matches a sheet, then rebuilds formulas. The other routines remove
' sheet-local names that shadow workbook names, delete the sheets of given sets of fields, and
' classify sheets by their IV2 tag. They share OverheadWorkbook and OverheadMustBeSaved.
Imports System.Math
Imports QDAPI.CommonGraphic
Imports LorsaTro.Data.ExtentionMethods
Imports LorsaTro.Common
Imports QDAPI.Common
Imports System.IO
Imports System.Windows.Forms
Imports System.Data.SQLite
Imports DocumentFormat.OpenXml
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells

Namespace QDAPI


Partial Public Class Estimate
    Implements IDisposable

    'private variables


    ''' <summary>
    ''' Fix some specifics in an Estimate File when a new Template is applied.
    ''' Specifically it ensures that
    ''' 1) for all Data Columns, the questionmark is either SETOFFIELD or LISTBOX, and thus a SetOfFieldSheet exists as needed.
    ''' 2) In case GANTT is disallowed, the Planner sheet is hidden.
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ConformOverheadSheetsToEstimate()

        ' Defaults to Automatic so the Finally block restores a sensible mode if an exception
        ' occurs before the real mode is read.
        Dim PreviousCalculationMode As SpreadsheetGear.Calculation = SpreadsheetGear.Calculation.Automatic

        Try


            ' Raised for the whole run and lowered in Finally, so a failure part way cannot leave
            ' it set.
            Me.DoNotCreateMinutesView = True

            Initialize(False)

            ' Build a map of Sheets used
            Dim Sheetmap As SortedList(Of String, IWorksheet) = New SortedList(Of String, IWorksheet)
            ' Cache additional Delete-List 
            Dim DeleteListMT As List(Of ColumnDefiner) = New List(Of ColumnDefiner)
            ' Despite their names, these lists collect definers whose sheet is missing and must be
            ' created, one list per source table.
            Dim DeleteListWF As List(Of ColumnDefiner) = New List(Of ColumnDefiner)
            Dim DeleteListPL As List(Of ColumnDefiner) = New List(Of ColumnDefiner)

            Dim DeleteListListBox As List(Of ColumnDefiner) = New List(Of ColumnDefiner)

            ' Save Recalculation  mode and set it to manual (code might sense it)
            PreviousCalculationMode = OverheadWorkbook.WorkbookSet.Calculation
            ' Calculation stays manual while sheets are deleted and inserted; the saved mode is
            ' put back in Finally.
            OverheadWorkbook.WorkbookSet.Calculation = SpreadsheetGear.Calculation.Manual

            Dim ColumnMap As Dictionary(Of String, ColumnDefiner)

            ' Loop through all Sheets in Overheads (except Template sheets) which have a setOfField name
            For Each Sheet As IWorksheet In OverheadWorkbook.Worksheets
                ' First pass maps the IV4 key to its sheet, matched case-sensitively, for data
                ' sheets that are neither TEMPLATE nor NATIVE; on a duplicate key the first sheet
                ' wins.
                If Sheet.Cells("IV3").Text <> "TEMPLATE" AndAlso Sheet.Cells("IV3").Text <> "NATIVE" Then
                    Dim DataType As String = Sheet.Cells("IV2").Text
                    If DataType = "MATERIAL" OrElse DataType = "WORKFORCE" OrElse DataType = "LIST BOX" OrElse DataType = "TIMEFRAMEM" OrElse DataType = "TIMEFRAMEW" Then
                        If Not Sheetmap.ContainsKey(Sheet.Cells("IV4").Text) Then
                            Sheetmap.Add(Sheet.Cells("IV4").Text, Sheet)
                        End If
                    End If
                End If

            Next

            ColumnMap = GetColumnDefinitionMap(Estimate.View.Minutes, False, "")

            ' Loop through all possible ColumnDefiners
            For Each c As ColumnDefiner In ColumnMap.Values

                ' If a sheet is supposed to exist, but doesn't, add to the list of needed sheets
                If c.SetOfFields <> "" And (c.HardColumnName = "MaterialKindID" Or c.HardColumnName = "TimeKindID" Or c.HardColumnName = "PlannerKindID") Then
                    If Not Sheetmap.ContainsKey(c.SetOfFields) Then
                        Select Case c.FromWhichTable
                            Case QDAPI.FromWhichTableEnum.DataMinutesMT
                                DeleteListMT.Add(c)
                            Case QDAPI.FromWhichTableEnum.DataMinutesWF
                                DeleteListWF.Add(c)
                            Case QDAPI.FromWhichTableEnum.DataMinutesPL
                                DeleteListPL.Add(c)
                        End Select
                    Else
                        ' Setting the entry to Nothing marks the sheet as claimed, so the deletion
                        ' loop below skips it while the key stays in the map.
                        Sheetmap(c.SetOfFields) = Nothing
                    End If

                End If
            Next

            ' Loop for List boxes
            For Each c As ColumnDefiner In ColumnMap.Values
                ' List-box columns are matched by ColumnId against IV4; for example, a column with
                ' id C12 keeps a LIST BOX sheet whose IV4 is C12.
                If c.ListBox >= 2 Then
                    If Not Sheetmap.ContainsKey(c.ColumnId) Then
                        DeleteListListBox.Add(c)
                    Else
                        Sheetmap(c.ColumnId) = Nothing
                    End If
                End If
            Next

            ' Delete the sheets in SheetMap if they exist
            For Each r As IWorksheet In Sheetmap.Values
                ' Entries that still hold a sheet were claimed by no definer. For example, a
                ' MATERIAL sheet with IV4 "Pipes" is deleted when no column refers to "Pipes".
                If r IsNot Nothing Then r.Delete()
            Next

            ' Check Gantt feature
            If Me.GanttFeature = Estimate.EGantt.NotPermitted Then
                ' Only the first PLANNER sheet found is hidden.
                For Each Sheet As IWorksheet In OverheadWorkbook.Worksheets
                    If Sheet.Cells("IV2").Text = "PLANNER" Then
                        Sheet.Visible = SheetVisibility.Hidden
                        Exit For
                    End If
                Next
            End If

            ' Add the needed sheets
            For Each c As ColumnDefiner In DeleteListMT
                ' Adding the key keeps the map in step with the new sheet, but the map is cleared
                ' after the insert loops.
                InsertNewMaterialSheet(c.SetOfFields, c.SetOfFieldNameL(""))
                Sheetmap.Add(c.SetOfFields, Nothing)
            Next

            For Each c As ColumnDefiner In DeleteListWF
                InsertNewWorkforceSheet(c.SetOfFields, c.SetOfFieldNameL(""))
                Sheetmap.Add(c.SetOfFields, Nothing)
            Next

            For Each c As ColumnDefiner In DeleteListPL
                ' Time-frame sheets also need the SetOfFieldInfo for their key.
                Dim p As SetOfFieldInfo = GetSetOfFieldInfo(c.SetOfFields)
                InsertNewTimeFrameSheet(c.SetOfFields, c.SetOfFieldNameL(""), p)
                Sheetmap.Add(c.SetOfFields, Nothing)
            Next

            For Each c As ColumnDefiner In DeleteListListBox
                InsertNewListBoxSheet(c)
                ' Among the insert loops, only list-box insertion sets OverheadMustBeSaved.
                OverheadMustBeSaved = True
                Sheetmap.Add(c.ColumnId, Nothing)
            Next

            ' The map is rebuilt with lowercase keys and now covers every sheet that can own named
            ' ranges, so the name cleanup compares against the current sheets.
            Sheetmap.Clear()

            For Each s As IWorksheet In OverheadWorkbook.Worksheets
                ' This time NATIVE sheets are included; only TEMPLATE sheets are skipped.
                If s.Cells("IV3").Text <> "TEMPLATE" Then
                    Select Case s.Cells("IV2").Text
                        Case "MATERIAL", "LIST BOX", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW"
                            If Not Sheetmap.ContainsKey(s.Cells("IV4").Text.ToLower()) Then
                                Sheetmap.Add(s.Cells("IV4").Text.ToLower(), s)
                            End If
                        Case "CURRENCIES", "CUSTOM COLUMNS", "SUPPLIERS", "MANUFACTURERS", "USER DEFINED FIELDS", "FAMILIES", "PLANNER"
                            If Not Sheetmap.ContainsKey(s.Cells("IV2").Text.ToLower().Replace(" ", "_")) Then
                                ' These sheets are keyed by type tag, so "USER DEFINED FIELDS"
                                ' becomes "user_defined_fields".
                                Sheetmap.Add(s.Cells("IV2").Text.ToLower().Replace(" ", "_"), s)
                            End If

                        Case "CASHDATA"

                            ' CASHDATA sheets are keyed by a normalised sheet name: "Cash (Q1)"
                            ' becomes "cash_(q1)" and then "cash_q1".
                            If Not Sheetmap.ContainsKey(s.Name.ToLower().Replace(" ", "_").Replace("(", "").Replace(")", "").Replace("-", "_").Replace("+", "_").Replace("'", "_")) Then
                                Sheetmap.Add(s.Name.ToLower().Replace(" ", "_").Replace("(", "").Replace(")", "").Replace("-", "_").Replace("+", "_").Replace("'", "_"), s)
                            End If
                    End Select
                End If
            Next


            ' Names are collected first and deleted afterwards, so the Names collection is not
            ' changed while it is enumerated.
            Dim StaleNames As List(Of IName) = New List(Of IName)
            For Each n As IName In OverheadWorkbook.Names
                Dim SetOfFieldName As String = n.Name.ToLower
                If SetOfFieldName.Contains("_Global_Range".ToLower) Then
                    ' The text before the first suffix is taken as the key; "Pipes_Global_Range"
                    ' gives "pipes", and the name survives only if a sheet keyed "pipes" exists.
                    ' Names with neither suffix are left alone.
                    SetOfFieldName = SetOfFieldName.Substring(0, SetOfFieldName.IndexOf("_Global_Range".ToLower))
                    If Not Sheetmap.ContainsKey(SetOfFieldName) Then
                        StaleNames.Add(n)
                    End If
                ElseIf SetOfFieldName.Contains("_Items_Range".ToLower) Then
                    SetOfFieldName = SetOfFieldName.Substring(0, SetOfFieldName.IndexOf("_Items_Range".ToLower))
                    If Not Sheetmap.ContainsKey(SetOfFieldName) Then
                        StaleNames.Add(n)
                    End If
                End If

            Next

            For Each n As IName In StaleNames
                n.Delete()
            Next

            ' Clean Up Formulas
            BuildFormulasAcrossSheets()
            CheckReturnColumns(Nothing)
        Finally
            OverheadWorkbook.WorkbookSet.Calculation = PreviousCalculationMode
            Me.DoNotCreateMinutesView = False
            ' Runs even when the body throws, after calculation mode and the flag have been
            ' restored.
            CalcInit(True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes sheet-local names that duplicate a workbook-level name, but only system names with
    ''' the listed prefixes or suffixes.
    ''' </summary>
    Public Sub RemoveDoubleNamesInOverhead()

        Dim overheadWb As IWorkbook = GetOverheadWorkbook()

        'get the names in the lists
        Dim ListOverheadWbNames As List(Of String) = New List(Of String)


        For Each eName As IName In overheadWb.Names
            'exclude the local names (that have a sheetname with and "!")
            If Not eName.Name.Contains("!") Then
                ' Workbook-level names are those without "!"; sheet-qualified ones are skipped.
                ListOverheadWbNames.Add(eName.Name)

            End If

        Next
        'loop through the worksheets
        For Each ws As IWorksheet In overheadWb.Worksheets
            Dim ListWsNames As List(Of IName) = New List(Of IName)
            For Each eName As IName In ws.Names
                Dim s As String = eName.Name
                Dim p As Integer = s.IndexOf("!")
                If p > -1 Then
                    ' "Sheet1!SYS_Rate" is stripped to "SYS_Rate" so it can be compared with the
                    ' workbook-level list.
                    s = s.Substring(p + 1)

                End If

                ' List.Contains compares case-sensitively, so names that differ only in case are
                ' kept.
                If ListOverheadWbNames.Contains(s) Then
                    'only handle the items that are in the list of non local names.
                    If s.StartsWith("SYS_") OrElse s.StartsWith("GLV_") OrElse s.StartsWith("PMP_") OrElse s.StartsWith("MGT_") OrElse s.EndsWith("_Range_Base") OrElse s.EndsWith("_Range_Options") OrElse s.EndsWith("_Range_Overhead") Then
                        ListWsNames.Add(eName)

                    End If


                End If


            Next
            ' Deletion waits until the sheet's names have been enumerated.
            For Each eName As IName In ListWsNames
                eName.Delete()
            Next


        Next

    End Sub

    ''' <summary>
    ''' Deletes, for each given key, the first non-user, non-template data sheet whose IV4 equals
    ''' the key, then rebuilds formulas once.
    ''' </summary>
    Private Sub RemoveSetOfFields(ByVal SetOfFields As List(Of String))


        ' Find the sheets related to the sets of fields to be erased
        For Each SetOfField As String In SetOfFields

            For Each Sheet As IWorksheet In OverheadWorkbook.Worksheets
                If Not IsUserSheet(Sheet) AndAlso Sheet.Cells("IV3").Text <> "TEMPLATE" Then
                    ' Every scanned system sheet is unprotected with an empty password and
                    ' protected again. A deleted sheet leaves by Exit For and skips the
                    ' re-protect.
                    Sheet.Unprotect("")
                    Dim Datatype As String = Sheet.Cells("IV2").Text
                    If Datatype = "MATERIAL" OrElse Datatype = "WORKFORCE" OrElse Datatype = "TIMEFRAMEM" OrElse Datatype = "TIMEFRAMEW" Then
                        ' Exact, case-sensitive match; sheets of other types, such as LIST BOX,
                        ' are unprotected and re-protected but never deleted.
                        If Sheet.Cells("IV4").Text = SetOfField Then
                            Sheet.Delete()
                            OverheadMustBeSaved = True
                            'expect no more than one sheet for the same set of field
                            Exit For
                        End If

                    End If
                    Sheet.Protect("")
                End If
            Next
        Next

        BuildFormulasAcrossSheets()
        CheckReturnColumns(Nothing)
    End Sub

    ''' <summary>
    ''' True for any sheet whose IV2 tag is not in this list, including sheets with a blank IV2.
    ''' </summary>
    Public Shared Function IsUserSheet(ByVal Sheet As IWorksheet) As Boolean
        'UserSheet is not removed if not allowed
        Return Not (Sheet.Cells("IV2").Text = "SUMMARY" _
                    OrElse Sheet.Cells("IV2").Text = "CURRENCIES" _
                    OrElse Sheet.Cells("IV2").Text = "MATERIAL" _
                    OrElse Sheet.Cells("IV2").Text = "WORKFORCE" _
                    OrElse Sheet.Cells("IV2").Text = "TIMEFRAMEM" _
                    OrElse Sheet.Cells("IV2").Text = "TIMEFRAMEW" _
                    OrElse Sheet.Cells("IV2").Text = "FAMILIES" _
                    OrElse Sheet.Cells("IV2").Text = "PLANNER" _
                    OrElse Sheet.Cells("IV2").Text = "CASHDATA" _
                    OrElse Sheet.Cells("IV2").Text = "MANUFACTURERS" _
                    OrElse Sheet.Cells("IV2").Text = "SUPPLIERS" _
                    OrElse Sheet.Cells("IV2").Text = "USER DEFINED FIELDS" _
                    OrElse Sheet.Cells("IV2").Text = "CUSTOM COLUMNS" _
                    OrElse Sheet.Cells("IV2").Text = "LIST BOX" _
                    OrElse Sheet.Cells("IV2").Text = "NAMES" _
                    OrElse Sheet.Cells("IV2").Text = "WBS")
    End Function

    ''' <summary>
    ''' The final OrElse makes every tagged sheet hideable except NAMES sheets and TEMPLATE sheets.
    ''' A MATERIAL sheet gives True, but False when its IV3 is TEMPLATE; a NAMES sheet always gives
    ''' False, and an untagged sheet always gives True.
    ''' </summary>
    Public Shared Function IsHideableSheet(ByVal sheet As IWorksheet) As Boolean

        Return Not (sheet.Cells("IV2").Text = "SUMMARY" _
                    OrElse sheet.Cells("IV2").Text = "CURRENCIES" _
                    OrElse sheet.Cells("IV2").Text = "MATERIAL" _
                    OrElse sheet.Cells("IV2").Text = "WORKFORCE" _
                    OrElse sheet.Cells("IV2").Text = "TIMEFRAMEM" _
                    OrElse sheet.Cells("IV2").Text = "TIMEFRAMEW" _
                    OrElse sheet.Cells("IV2").Text = "FAMILIES" _
                    OrElse sheet.Cells("IV2").Text = "PLANNER" _
                    OrElse sheet.Cells("IV2").Text = "CASHDATA" _
                    OrElse sheet.Cells("IV2").Text = "MANUFACTURERS" _
                    OrElse sheet.Cells("IV2").Text = "SUPPLIERS" _
                    OrElse sheet.Cells("IV2").Text = "USER DEFINED FIELDS" _
                    OrElse sheet.Cells("IV2").Text = "CUSTOM COLUMNS" _
                    OrElse sheet.Cells("IV2").Text = "LIST BOX" _
                    OrElse sheet.Cells("IV2").Text = "WBS" _
                    OrElse sheet.Cells("IV2").Text = "NAMES") _
                    OrElse (sheet.Cells("IV2").Text <> "NAMES" AndAlso sheet.Cells("IV3").Text <> "TEMPLATE")

    End Function

End Class


End Namespace
