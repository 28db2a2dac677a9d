Imports DevExpress.XtraEditors
Imports SpreadsheetGear
Imports System.IO
Imports System.Collections.Concurrent
Imports Qdv.CommonApi
Imports Dispatcher
Imports Microsoft.VisualBasic.FileIO

Namespace QDAPI
    Partial Public Class Common


        ''' <summary>
        ''' Writes a security category into row lastRow + 9 of each overhead sheet. The category is
        ''' chosen by the sheet type in cell IV2 and, for added columns, by the marker in row
        ''' lastRow + 5. User sheets and sheets tagged CUSTOM COLUMNS, CASHDATA, SUMMARY or NAMES
        ''' are left untouched.
        ''' </summary>
        Private Shared Sub UpgradeOverheadWithSecurityInfo(estimate As Estimate)

            Dim wb As IWorkbook = estimate.GetOverheadWorkbook()

            estimate.GetColumnDefinitionMap(Estimate.View.General, False, "")
            Dim NotSoldOverheads = estimate.GetFieldsDependingOnCalcSellingPrices


            For Each w As IWorksheet In wb.Worksheets

                If Estimate.IsUserSheet(w) Then
                    Continue For
                End If

                Select Case w.Cells("IV2").Text
                    Case "CUSTOM COLUMNS"

                    Case "CASHDATA"

                    Case "SUMMARY"


                    Case "NAMES"

                    Case "WBS"
                        ' Each #FreeField# column without an ID in row 8 gets a new GUID. Existing
                        ' IDs are kept, so reruns don't change them.
                        w.Unprotect("")
                        Dim lastColumn As Integer = Estimate.GetLastColumn(w)
                        For j As Integer = 1 To lastColumn
                            If w.Cells(7, j).Text = "#FreeField#" Then
                                If w.Cells(8, j).Text = "" Then
                                    w.Cells(8, j).Value = System.Guid.NewGuid.ToString
                                End If
                            End If
                        Next
                        w.Protect("")

                    Case Else
                        w.Unprotect("")
                        Dim lastRow As Integer = Estimate.GetLastRow(w)
                        Dim lastNonRemovableColumn As Integer = Estimate.GetLastNonRemovableColumn(w)
                        Dim lastColumn As Integer = Estimate.GetLastColumn(w)
                        ' Only columns after the last non-removable one are tagged here. The fixed
                        ' columns are set below by sheet type.
                        For j As Integer = lastNonRemovableColumn + 1 To lastColumn
                            Select Case (w.Cells(lastRow + 5, j).Text)
                                Case "FREE COL", "FREE_SET"
                                    Dim ColumnHeader As String = w.Cells(7, j).Text
                                    If ColumnHeader = "" Then
                                        ' An empty-header column whose row-12 formula has an
                                        ' absolute reference takes the category of the column to
                                        ' its left. Otherwise it is Selling.
                                        If w.Cells(12, j).Formula.Contains("$") Then
                                            w.Cells(lastRow + 9, j).Value = w.Cells(lastRow + 9, j - 1).Value
                                        Else
                                            w.Cells(lastRow + 9, j).Value = "Selling"
                                        End If
                                    Else
                                        ' Headers listed by GetFieldsDependingOnCalcSellingPrices
                                        ' are Selling and all others Costs. With no list, every
                                        ' named column is Costs.
                                        If NotSoldOverheads IsNot Nothing AndAlso NotSoldOverheads.ContainsKey(ColumnHeader) Then
                                            w.Cells(lastRow + 9, j).Value = "Selling"
                                        Else
                                            w.Cells(lastRow + 9, j).Value = "Costs"
                                        End If
                                    End If
                                Case "COST COL RETURN"
                                    w.Cells(lastRow + 9, j).Value = "CostFactor"
                                Case "FREE COL RETURN"
                                    w.Cells(lastRow + 9, j).Value = "SellingFactor"
                            End Select
                        Next

                        Select Case w.Cells("IV2").Text                                'Security categories, may not have been defined or may have changed for others
                            Case "CURRENCIES"
                                ' Column indexes here are zero-based, and assigning to a range
                                ' fills every cell in it.
                                w.Cells(lastRow + 9, 0, lastRow + 9, 1).Value = "DefinitionEdit"
                                w.Cells(lastRow + 9, 2).Value = "RatesEdit"
                                w.Cells(lastRow + 9, 3).Value = "Rates"
                                w.Cells(lastRow + 9, 4, lastRow + 9, 6).Value = "Costs"
                                w.Cells(lastRow + 9, 7, lastRow + 9, 9).Value = "Selling"
                            Case "MATERIAL"
                                w.Cells(lastRow + 9, 0, lastRow + 9, 1).Value = "DefinitionEdit"
                                w.Cells(lastRow + 9, 2, lastRow + 9, 7).Value = "Costs"
                                ' This must follow the Costs fill of columns 2 to 7, which it
                                ' partly overwrites. If the two lines are swapped, column 5 stays
                                ' Costs.
                                w.Cells(lastRow + 9, 5).Value = "Negotiation"
                                w.Cells(lastRow + 9, 8, lastRow + 9, 9).Value = "SellingFactor"
                                w.Cells(lastRow + 9, 10, lastRow + 9, 11).Value = "Selling"
                            Case "WORKFORCE"
                                w.Cells(lastRow + 9, 0, lastRow + 9, 1).Value = "DefinitionEdit"
                                w.Cells(lastRow + 9, 2, lastRow + 9, 5).Value = "RatesEdit"
                                w.Cells(lastRow + 9, 6, lastRow + 9, 14).Value = "Costs"
                                ' This overrides one cell of the Costs range 6 to 14 above, so it
                                ' has to stay after that line.
                                w.Cells(lastRow + 9, 9).Value = "Efficiency"
                                w.Cells(lastRow + 9, 15, lastRow + 9, 16).Value = "SellingFactor"
                                w.Cells(lastRow + 9, 17, lastRow + 9, 19).Value = "Selling"
                            Case "LIST BOX"
                                w.Cells(lastRow + 9, 0, lastRow + 9, 1).Value = "DefinitionEdit"
                            Case "FAMILIES", "MANUFACTURERS", "SUPPLIERS", "USER DEFINED FIELDS"
                                w.Cells(lastRow + 9, 0).Value = "Definition"
                            Case "CUSTOM COLUMNS", "CASHDATA", "SUMMARY"

                            Case "PLANNER"
                                w.Cells(lastRow + 9, 0, lastRow + 9, 2).Value = "Definition"
                            Case Else

                        End Select
                        w.Protect("")

                End Select
            Next

        End Sub
        Public Shared Function GetLatestDatabaseInDirectory(fileName As String) As String

            'This is to deal with the new specs, V13.16.
            ' We need to return the full name of the database with the latest date from the directory of the one given
            ' If the folder is not a shared folder, we also need to modify the file's creation date using the actual date and time, otherwise we have to reuse the same date
            ' In Windows , each backup and each new estimate will have a versionned name
            ' On the other hand, under ASP.NET only new estimates have a versionned name. For those existing we should not make a version of them.  
            ' With this new feature, versions no stay in the same directory

            ' If the link database is not a path like this, for ex, kejqljmsdq/sqdhk.db3 , we exit here
            If QdvDatabasePath.IsRemotePath(fileName) Then
                ' Si le nom complet contient à la fin un nom entre crochets avec la date du backup ( sous la forme [####.##.## - Thu.Fri], nous sauvons l'estimate du même folder
                ' ce qui veut dire que le folder remote sera sous la forme xxxxxxx[2021.10.11].EST
                If fileName Like "* [[]####.##.## - *].*" Then
                    ' Drops the space and the bracketed part and keeps the extension, e.g. "x/est
                    ' [yyyy.mm.dd - a].db3" gives "x/est.db3". The pattern above guarantees a "["
                    ' exists.
                    Return fileName.Substring(0, fileName.LastIndexOf("[") - 1) & Path.GetExtension(fileName)
                Else
                    ' If there is no such name, we just use the file name
                    Return fileName
                End If
            End If

            'Create a dictionary (map) to store all the databases we have encountered. They will be used when reopening
            'on the last database we used during the same run. This is needed because in Windows, every estimate save
            '(from the menu) will copy the estimate, renaming it using the current date and hour and minutes. Then, any
            'future link to the databases needs to reflect such change and should point at the last databases saved with its
            'last creation date. Thus, we store in a dictionary the file, and if we have already evaluated it, we are
            'aksing for the latest date on such a directory, or otherwise we get the saved one it is in.
            Static AlreadyComputedDBForAliases As Dictionary(Of String, String) =
                    New Dictionary(Of String, String)
            Dim Directory = Path.GetDirectoryName(fileName)

            ' A missing directory, like an empty version list, falls through to returning fileName
            ' unchanged.
            If IO.Directory.Exists(Directory) Then
                Dim qdvDB As New QdvDatabasePath(0, fileName)
                Dim extension = Path.GetExtension(fileName)
                Dim localFileName = Directory & "\" & qdvDB.ShortName & extension
                ' The cache is a Static local, so it lives for the whole process and is never
                ' cleared here. Once a name is resolved, later copies saved in the directory are
                ' not picked up.
                If AlreadyComputedDBForAliases.ContainsKey(localFileName) Then
                    Return AlreadyComputedDBForAliases(localFileName)
                End If
                Dim qdvDBList = QdvDatabasePath.GetVersionedDatabases(Directory, qdvDB.ShortName, extension)
                If qdvDBList.Count > 0 Then
                    ' Keeps the newest DateFromFileName and breaks ties with the higher
                    ' VersionFromFileName. On a full tie the earlier list entry stays.
                    qdvDB = qdvDBList(0)
                    For k = 1 To qdvDBList.Count - 1
                        Dim qdvDBK = qdvDBList(k)
                        If qdvDBK.DateFromFileName > qdvDB.DateFromFileName Then
                            qdvDB = qdvDBK
                        ElseIf qdvDBK.DateFromFileName = qdvDB.DateFromFileName Then
                            If qdvDBK.VersionFromFileName > qdvDB.VersionFromFileName Then
                                qdvDB = qdvDBK
                            End If
                        End If
                    Next
                    ' Only names with versioned copies are cached. A name with none is scanned
                    ' again on every call.
                    AlreadyComputedDBForAliases.Add(localFileName, qdvDB.FullPath)
                    Return qdvDB.FullPath
                End If
            End If

            'Default valiue when nothing yet done
            Return fileName
        End Function

        Public Shared Function MsgBox(BodyMessage As String, Optional Style As MsgBoxStyle = MsgBoxStyle.Exclamation,
                               Optional Title As String = "",
                               Optional ReturnResultWhenSilent As MsgBoxResult = 0) As MsgBoxResult
            Return MyMsgBoxForAPI(BodyMessage, Style, Title, ReturnResultWhenSilent)
        End Function

        Public Shared Function MyMsgBoxForAPI(BodyMessage As String, Optional Style As MsgBoxStyle = MsgBoxStyle.Exclamation, Optional Title As String = "", Optional ReturnResultWhenSilent As MsgBoxResult = 0) As MsgBoxResult

            ' The web path neither checks MustBeSilent nor uses ReturnResultWhenSilent.
            If UsageOfAPI = Usage.WebController Then

                Dispatcher.Logger.LogEventToAzure(Title + " " + BodyMessage, Nothing, Nothing)
                Dim workId = Guid.NewGuid
                ' Only vbCr is replaced, so a vbCrLf pair leaves its line feed after the <br />.
                BodyMessage = BodyMessage.Replace(vbCr, "<br />")
                Dim ActionForAskingToShow As New ClientAction With {
                        .type = "SHOW_DIALOG_DATA",
                        .payload = New With {.dialogID = workId, .body = BodyMessage, .title = Title, .style = Style, .isDialog = True}}
                ClientConnection.Log("MyMsgBoxForAPI: " & BodyMessage)

                ' Cancel is also returned if anything in the exchange throws, since the exception
                ' is only logged.
                Dim res As MsgBoxResult = MsgBoxResult.Cancel


                Try
                    Dim wq As Dispatcher.WorkQueue
                    Dim connection As ClientConnection = ClientConnection.GetClientConnectionFromCurrentThread
                    With connection.Callbacks

                        .dispatchToCaller(ActionForAskingToShow)

                        Dim workTask As WorkTask
                        With connection.WorkQueuesConnection

                            wq = New WorkQueue(New ConcurrentQueue(Of WorkTask)())
                            ' The queue is registered under the dialog ID sent to the client, and
                            ' removed once a result has been read from it.
                            .Add(workId.ToString(), wq)

                            workTask = wq.GetResultFromWorkQueue()
                            .Remove(workId.ToString())
                        End With
                        ' Answer to web
                        ActionForAskingToShow.payload = New With {.dialogID = workId}
                        ' The second dispatch reuses the action with only the dialog ID, after the
                        ' answer has been taken.
                        .dispatchToCaller(ActionForAskingToShow)
                        ' The answer comes back as Invoker and is read as a MsgBoxResult number.
                        ' No answer counts as Cancel.
                        If workTask.Invoker IsNot Nothing Then
                            res = Convert.ToInt32(workTask.Invoker)
                        Else
                            res = vbCancel
                        End If
                    End With

                Catch ex As Exception
                    Dispatcher.ClientConnection.Log("MyMsgBoxForAPI: " & ex.ToString)
                End Try


                Return res
            Else
                If Common.MustBeSilent Then
                    'We cannot push any of the messages with question or active answers: just give to the default answer
                    If (Style And (MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.YesNo)) = 0 Then
                        PushOnSilentStack(BodyMessage)
                    End If
                    ' With no ReturnResultWhenSilent the function ends without a return value and
                    ' gives 0, which is no MsgBoxResult member, so callers must handle 0.
                    If ReturnResultWhenSilent <> 0 Then
                        Return ReturnResultWhenSilent
                    End If
                Else
                    ' The progress display is stopped before the modal box is shown.
                    RaiseEvent Progress(Estimate.ProgressEvents.StopShowing, "")
                    ' An empty title falls back to the General_Warning resource.
                    Title = IIf(Title.Length > 0, Title, My.Resources.Resources.General_Warning)
                    Return Interaction.MsgBox(BodyMessage, Style, Title)
                End If
            End If

        End Function

        Public Shared Sub PushOnSilentStack(Message As String)
            ' Nothing stands for an empty stack. The first push creates a one-element array, and
            ' each later push grows it by one, keeping order.
            If IsNothing(SilentMessagesStack) Then
                ReDim SilentMessagesStack(0)
                SilentMessagesStack(0) = Message
            Else
                ReDim Preserve SilentMessagesStack(UBound(SilentMessagesStack) + 1)
                SilentMessagesStack(UBound(SilentMessagesStack)) = Message
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when no message was queued, and hands out the stored array itself rather
        ''' than a copy.
        ''' </summary>
        Public Shared Function GetSilentMessageStack() As String()
            Return SilentMessagesStack
        End Function

        Public Shared Sub EmptySilentMessageStack()
            SilentMessagesStack = Nothing
        End Sub

        Public Shared Sub AddToLogForWeb(TextToAdd As String)
            ' Appends one line to a fixed file, creating the file if it is missing.
            Dim sw As StreamWriter = New StreamWriter("C:\Windows\Temp\WinInQDVlog.txt", True)
            sw.WriteLine(TextToAdd)
            sw.Close()
        End Sub


        ''' <summary>
        ''' Builds the column list of a report query, leaving {0} and {1} in the Quantity
        ''' expressions for a later String.Format. ColList is replaced with the field names plus
        ''' TaskIndex and LineNumber, each mapped to 0. Returns "" after showing a warning when a
        ''' time unit or currency does not match.
        ''' </summary>
        Private Function GetRelevantCols(fields As Dictionary(Of String, PivotTemplate.FieldInfo),
         VarColsNomen As Dictionary(Of String, ColumnDefiner), ByRef ColList As Dictionary(Of String, Integer),
         estimate As Estimate, EstimateFile As String, Optional forQDVBrowser As Boolean = False) As String


            '    Prepare list of stuff to be extracted
            Dim Result As String = ""
            ColList = New Dictionary(Of String, Integer)
            Dim fols As New List(Of String)

            For Each fld As String In fields.Keys
                If Not ColList.ContainsKey(fld) Then ColList.Add(fld, 0)
            Next

            ' We need to know what are the set of fields for the time units
            Dim units As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
            Dim sqlCreateSetOfFields As New SQLite.SQLiteCommand("Select SetOfFields, UnitOfTheList From SetOfFieldInfo", estimate.EstimateConnection)
            Dim adapterSetOfFields As SQLite.SQLiteDataAdapter = New SQLite.SQLiteDataAdapter(sqlCreateSetOfFields)
            Dim datatableSetOfFields As DataTable = New DataTable()
            adapterSetOfFields.Fill(datatableSetOfFields)
            sqlCreateSetOfFields.Dispose()
            For Each resultatSetOfFieldsItem As DataRow In datatableSetOfFields.Rows()
                ' If a SetOfFields is listed twice in SetOfFieldInfo, Add throws.
                units.Add(CStr(resultatSetOfFieldsItem(0)), CInt(resultatSetOfFieldsItem(1)))

            Next

            For Each fld As String In ColList.Keys
                If Result.Length > 0 Then
                    Result = Result & ","
                End If
                If VarColsNomen.ContainsKey(fld) Then
                    Dim fldc As ColumnDefiner = VarColsNomen(fld)
                    If fld = "Quantity" Then
                        Result = Result & "(m." & fld & "{0}) as " & fld
                    ElseIf fld = "QuantityInOptions" Then
                        Result = Result & "(m.Quantity{1}) as " & fld
                    ElseIf fld = "QuantityInMinutes"
                        Result += "m.Quantity as QuantityInMinutes"
                    ElseIf fldc.FieldFormat = FieldFormat.NumberN Or fldc.FieldFormat = FieldFormat.NumberQ _
                                     And fldc.NeedsSum Then
                        ' And binds tighter than Or, so every NumberN field takes this branch, but
                        ' a NumberQ field only when NeedsSum is set.
                        Result = Result & "(m." & fld & "{0}) as " & fld
                    ElseIf fldc.FieldFormat = FieldFormat.TEXT_LIST Then
                        Result = Result & "m." & fld & " as " & fld
                    Else
                        Result = Result & "m." & fldc.ColumnIDWithBrackets & " as " & fldc.ColumnIDWithBrackets
                    End If

                    ' A mismatch is reported only when the set of fields has a unit recorded and
                    ' both units are below 9. The first mismatch stops the whole list.
                    If fldc.IsTimeField AndAlso (fldc.Filter <> "") AndAlso units.ContainsKey(fldc.SetOfFields) AndAlso
                    fields.Item(fld).TimeUnit <> units(fldc.SetOfFields) AndAlso fields.Item(fld).TimeUnit < 9 AndAlso units(fldc.SetOfFields) < 9 Then
                        Dim TimeToWord As String() = {My.Resources.Resources.Second, My.Resources.Resources.HourHundreths,
                            My.Resources.Resources.Minute, My.Resources.Resources.Hour,
                            My.Resources.Resources.Day, My.Resources.Resources.Week,
                            My.Resources.Resources.Month, My.Resources.Resources.Year, My.Resources.Resources.HalfDay}
                        Dim mesg As String = String.Format(My.Resources.Resources.TimeUnitsNotCompatible,
                            EstimateFile, TimeToWord(units(fldc.SetOfFields)), TimeToWord(fields.Item(fld).TimeUnit), fldc.SetOfFieldNameL(""))
                        Common.MyMsgBoxForAPI(mesg, MsgBoxStyle.Exclamation, My.Resources.Resources.WarningX)
                        Return ""

                    End If

                    ' If we define the list of fields, it might be in a currency that is not the main one...

                    If Not forQDVBrowser Then
                        ' Skipped for the browser. Otherwise any currency field whose currency
                        ' differs from the master currency aborts the whole list.
                        If fldc.IsCurrencyField AndAlso (estimate.MasterCurrency <> fields.Item(fld).Currency) Then
                            Dim mesg As String = String.Format(My.Resources.Resources.CurrencyNotCompatible,
                            EstimateFile, estimate.MasterCurrency, fields.Item(fld).Currency)
                            Common.MyMsgBoxForAPI(mesg, MsgBoxStyle.Exclamation, My.Resources.Resources.WarningX)
                            Return ""
                        End If
                    End If

                Else

                    ' A field with no column definition still gets a NULL column, so each
                    ' requested name has an output column.
                    Result = Result & "NULL as " & fld
                End If


            Next
            ' The fixed trailing columns are always appended, so a successful result is never
            ' empty.
            If Result.Length > 0 Then Result = Result & ","

            Result = Result & " 1 as NumOfRows, m.TaskIndex as TaskIndex, m.LineNumber as Linenr, PosOnScreen" _
            & ", m.BoQHexIndex as BoQHexIndex, IDInMinutes"
            If Not ColList.ContainsKey("TaskIndex") Then ColList.Add("TaskIndex", 0)
            If Not ColList.ContainsKey("LineNumber") Then ColList.Add("LineNumber", 0)

            Return Result


        End Function

        Public Shared Event Progress As ProgressEventHandler

    End Class


End Namespace
