' Groups several Estimate members that work on one shared estimate: releasing the API protection
' on the overhead workbook, converting serialized set-image input fields for the public API, and
' showing or hiding variable columns per view and user. It also covers clearing a detail row,
' GemBox licensing, and progress-statement state and ordering. The SQL members use
' EstimateConnection, and most queries are filtered by the current ProgressStatement value.
' CheckIfProgressStatement sets the flag that IsProgressStatement returns, and FillProgressGuids
' uses that flag to choose between copying positions and interpolating them. It should therefore
' run after the check whenever ProgressStatement changes. The visibility methods raise a
' MinutesFieldsSchema change event when they finish.
Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Acts only while the overhead workbook is marked as protected through the user API. It
    ''' unprotects the workbook, unprotects the sheets flagged NATIVE, and then protects every sheet
    ''' with an empty password. Any exception returns False and leaves the flag set, so a later call
    ''' tries again. When the flag is already clear, it returns True without touching the workbook.
    ''' </summary>
    Public Function ReleaseUserAPILockOnWorkbook(ByVal WhichWorkbook As Estimate.SelectWorkbook) As Boolean
        If _OverheadWorkbookIsProtectedThruUserAPI Then
            Try
                Dim ThisWorkbook As SpreadsheetGear.IWorkbook = GetOverheadWorkbook()
                ThisWorkbook.Unprotect("IaesQDV7123456")
                For Each WSin As SpreadsheetGear.IWorksheet In ThisWorkbook.Worksheets
                    ' A sheet counts as NATIVE when the text of the merged area around IV3 reads
                    ' NATIVE. Other sheets are not unprotected here before the protect loop below.
                    If WSin.Range("IV3").MergeArea.Text = "NATIVE" Then WSin.Unprotect("IaesQDV7123456")
                Next

                For Each WSin As SpreadsheetGear.IWorksheet In ThisWorkbook.Worksheets
                    ' Every sheet, NATIVE or not, ends this loop protected with an empty password.
                    WSin.Protect("")
                Next

                ' The flag is cleared only after both loops finish. An exception partway through
                ' leaves it True.
                _OverheadWorkbookIsProtectedThruUserAPI = False

                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            _OverheadWorkbookIsProtectedThruUserAPI = False
            Return True
        End If
    End Function

    ''' <summary>
    ''' Deserializes the blob and copies each field, in the same order, into the API type. It
    ''' returns Nothing when deserialization yields Nothing, so callers must tell that case apart
    ''' from an empty field list.
    ''' </summary>
    Public Shared Function GetInputFieldsInUserAPIFormat(ByVal blob() As Byte) As Qdv.CommonApi.SetImageManagement.InputFieldsFromSetImage
        Dim InputFieldsForSetImage As InputFields = InputFields.Deserialize(blob)
        Dim InputFieldsInAPI As New Qdv.CommonApi.SetImageManagement.InputFieldsFromSetImage

        If Not IsNothing(InputFieldsForSetImage) Then
            For Each iField As InputFields.InputField In InputFieldsForSetImage.Fields
                Dim thisField As New Qdv.CommonApi.SetImageManagement.InputFieldFromSetImage
                thisField.ControlAddress = iField.CtrlAddress
                thisField.ControlSheetIndex = iField.CtrlSheetIdx
                thisField.FieldName = iField.FieldName
                ' A missing value stays Nothing rather than becoming an empty string. Any other
                ' value is stored as its ToString text.
                If iField.Value Is Nothing Then
                    thisField.Value = Nothing
                Else
                    thisField.Value = iField.Value.ToString
                End If

                InputFieldsInAPI.Fields.Add(thisField)
            Next
            Return InputFieldsInAPI
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' In MinColsFormatting, PositionOfField 0 means hidden and a positive value is the 1-based
    ''' column order. For each user layout of the view, the method first removes the given fields
    ''' and closes the gaps. It then picks an insertion point and opens room so the fields land
    ''' there consecutively, in the order given.
    ''' </summary>
    Public Sub MakeFieldsVisible(ByVal fields As IEnumerable(Of String), ByVal view As Estimate.View, ByVal forUsers As Qdv.CommonApi.FieldUserScope, ByVal fieldsPlacement As Qdv.CommonApi.FieldPlacementPosition, Optional ByVal referenceField As String = "")

        'Validate fields are visible
        For Each fie As String In fields
            ' AllowedDef bit 1 permits the Minutes view and bit 2 permits WBS, Gantt and Hub
            ' views. An unknown or disallowed field throws before any database write, so a bad
            ' field leaves every layout unchanged.
            If Not VarColsMinutes.ContainsKey(fie) Then Throw New QDAPIException(30300, fie)
            Select Case view
                Case Estimate.View.Minutes
                    If (VarColsMinutes(fie).AllowedDef And 1) = 0 Then Throw New QDAPIException(30301, fie)
                Case Estimate.View.WBS, Estimate.View.Gantt, Estimate.View.HubView
                    If (VarColsMinutes(fie).AllowedDef And 2) = 0 Then Throw New QDAPIException(30302, fie)
                    ' If the WBS feature is off or Gantt is disabled, the method returns at the
                    ' first field that reaches this check. It then makes no change and raises no
                    ' change event.
                    If view = Estimate.View.WBS AndAlso Not WBSFeature Then Exit Sub
                    If view = Estimate.View.Gantt AndAlso GanttFeature = Estimate.EGantt.Disabled Then Exit Sub
            End Select
        Next

        ' Each distinct User value is one stored layout for this view. An empty User denotes the
        ' public layout.
        Dim ThisCommand As New SQLite.SQLiteCommand("SELECT Distinct User FROM MinColsFormatting WHERE ViewedWhere = " & Format(CInt(view), "0"), EstimateConnection)
        Dim DA As New SQLite.SQLiteDataAdapter(ThisCommand)
        Dim DT As New DataTable
        DA.Fill(DT)

        For Each who As DataRow In DT.Rows
            Dim UserWhoScopes As String = who(0).ToString
            ' PublicOnly keeps only the public layout. UserOnly keeps the public layout and the
            ' current profile's own. Any other scope value processes every layout found.
            If forUsers = Qdv.CommonApi.FieldUserScope.PublicOnly AndAlso UserWhoScopes <> "" Then Continue For
            If forUsers = Qdv.CommonApi.FieldUserScope.UserOnly AndAlso Not UserWhoScopes = "" AndAlso Not UserWhoScopes = Me.UserProfile.ProfileID Then Continue For

            ' Hiding pass. Example: with columns at 1..5 and the field at 3, the field becomes 0
            ' and columns 4 and 5 become 3 and 4. A field with no row or already at 0 is left
            ' alone.
            For Each fie As String In fields 'Remove all entries for the specific fields
                ThisCommand.CommandText = "SELECT PositionOfField FROM MinColsFormatting WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND ColumnID = '" & fie.Replace("'", "''") & "'"
                Dim FieldIdExists As Object = ThisCommand.ExecuteScalar
                If Not FieldIdExists Is Nothing AndAlso Not IsDBNull(FieldIdExists) Then
                    Dim PositionOfField As Integer = Convert.ToInt32(FieldIdExists)
                    If PositionOfField > 0 Then 'remove column entry and down all columns with higher names by 1
                        ThisCommand.CommandText = "Update MinColsFormatting Set PositionOfField = 0 WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND ColumnID = '" & fie.Replace("'", "''") & "'"
                        ThisCommand.ExecuteNonQuery()
                        ThisCommand.CommandText = "Update MinColsFormatting Set PositionOfField = PositionOfField -1 WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND PositionOfField > " & PositionOfField
                        ThisCommand.ExecuteNonQuery()
                    End If
                End If
            Next

            'Now define the order number of the new column

            ThisCommand.CommandText = "SELECT MAX(PositionOfField) FROM MinColsFormatting WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "'"
            ' Read after the hiding pass, so it counts only the columns still visible. If every
            ' column is hidden, the maximum is 0 and new fields start at 1.
            Dim LastPosition As Integer = Convert.ToInt32(ThisCommand.ExecuteScalar)

            ' refPos stays 0 unless Before or After was asked with a known reference field that is
            ' currently visible. A reference field that is in the list being moved was just
            ' hidden, so it yields 0 and the fields are appended.
            Dim refPos As Integer = 0
            Select Case fieldsPlacement
                Case Qdv.CommonApi.FieldPlacementPosition.Before, qdv.commonapi.fieldplacementposition.after
                    If Not referenceField = "" AndAlso VarColsMinutes.ContainsKey(referenceField) Then
                        ThisCommand.CommandText = "SELECT PositionOfField FROM MinColsFormatting WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND ColumnID = '" & referenceField.Replace("'", "''") & "'"
                        Dim RefPositionExists As Object = ThisCommand.ExecuteScalar
                        If Not RefPositionExists Is Nothing AndAlso Not IsDBNull(RefPositionExists) Then
                            refPos = CInt(RefPositionExists)
                        End If
                    End If
            End Select
            'LastPosition is the last position available for placement.

            Dim ThisPosition As Integer = 0
            ' Example: reference at 4 gives ThisPosition 5 for After, or 4 for Before, which
            ' pushes the reference to 5. Without a reference, four visible columns give
            ' ThisPosition 5.
            If refPos > 0 Then
                If fieldsPlacement = qdv.commonapi.fieldplacementposition.after Then ThisPosition = refPos + 1
                If fieldsPlacement = Qdv.CommonApi.FieldPlacementPosition.before Then ThisPosition = refPos
            Else
                ThisPosition = LastPosition + 1
                fieldsPlacement = Qdv.CommonApi.FieldPlacementPosition.After
            End If


            ' Each step shifts every column at or after ThisPosition down by one before writing
            ' the field there. Example: with ThisPosition 5 and fields A then B, A takes 5 and B
            ' takes 6, and the old column 5 ends at 7.
            For Each fie As String In fields 'Add all entries for the specific fields

                'First move down everything that needs to
                ThisCommand.CommandText = "Update MinColsFormatting Set PositionOfField = PositionOfField + 1 WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND PositionOfField >= " & ThisPosition
                ThisCommand.ExecuteNonQuery()
                'Then add the column at ThisPosition
                ThisCommand.CommandText = "Update MinColsFormatting Set PositionOfField = " & ThisPosition & " WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND ColumnID = '" & fie.Replace("'", "''") & "'"
                ThisCommand.ExecuteNonQuery()
                ThisPosition += 1
            Next

        Next

        'Warn the caller which fields Min columns have changed
        RaiseDbaseChangedEvent(Estimate.WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub
    ''' <summary>
    ''' Uses the same validation and layout scoping as MakeFieldsVisible but runs only the hiding
    ''' pass. Hidden fields get position 0, the later columns close up, and the same change event is
    ''' raised.
    ''' </summary>
    Public Sub MakeFieldsInvisible(ByVal fields As IEnumerable(Of String), ByVal view As Estimate.View, ByVal forUsers As Qdv.CommonApi.FieldUserScope)

        'Validate fields are visible
        For Each fie As String In fields
            ' Validation covers every field before any write, so one bad field changes nothing.
            If Not VarColsMinutes.ContainsKey(fie) Then Throw New QDAPIException(30300, fie)
            Select Case view
                Case Estimate.View.Minutes
                    If (VarColsMinutes(fie).AllowedDef And 1) = 0 Then Throw New QDAPIException(30301, fie)
                Case Estimate.View.WBS, Estimate.View.Gantt, Estimate.View.HubView
                    If (VarColsMinutes(fie).AllowedDef And 2) = 0 Then Throw New QDAPIException(30302, fie)
                    ' Returns early without writing or raising the event when the view's feature
                    ' is unavailable.
                    If view = Estimate.View.WBS AndAlso Not WBSFeature Then Exit Sub
                    If view = Estimate.View.Gantt AndAlso GanttFeature = Estimate.EGantt.Disabled Then Exit Sub
            End Select
        Next

        Dim ThisCommand As New SQLite.SQLiteCommand("SELECT Distinct User FROM MinColsFormatting WHERE ViewedWhere = " & Format(CInt(view), "0"), EstimateConnection)
        Dim DA As New SQLite.SQLiteDataAdapter(ThisCommand)
        Dim DT As New DataTable
        DA.Fill(DT)

        For Each who As DataRow In DT.Rows
            Dim UserWhoScopes As String = who(0).ToString
            If forUsers = Qdv.CommonApi.FieldUserScope.PublicOnly AndAlso UserWhoScopes <> "" Then Continue For
            If forUsers = Qdv.CommonApi.FieldUserScope.UserOnly AndAlso Not UserWhoScopes = "" AndAlso Not UserWhoScopes = Me.UserProfile.ProfileID Then Continue For

            For Each fie As String In fields 'Remove all entries for the specific fields
                ThisCommand.CommandText = "SELECT PositionOfField FROM MinColsFormatting WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND ColumnID = '" & fie.Replace("'", "''") & "'"
                Dim FieldIdExists As Object = ThisCommand.ExecuteScalar
                If Not FieldIdExists Is Nothing AndAlso Not IsDBNull(FieldIdExists) Then
                    Dim PositionOfField As Integer = Convert.ToInt32(FieldIdExists)
                    If PositionOfField > 0 Then 'remove column entry and down all columns with higher names by 1
                        ThisCommand.CommandText = "Update MinColsFormatting Set PositionOfField = 0 WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND ColumnID = '" & fie.Replace("'", "''") & "'"
                        ThisCommand.ExecuteNonQuery()
                        ThisCommand.CommandText = "Update MinColsFormatting Set PositionOfField = PositionOfField -1 WHERE ViewedWhere = " & Format(CInt(view), "0") & " AND User = '" & UserWhoScopes.Replace("'", "''") & "' AND PositionOfField > " & PositionOfField
                        ThisCommand.ExecuteNonQuery()
                    End If
                End If
            Next

        Next

        'Warn the caller which fields Min columns have changed
        RaiseDbaseChangedEvent(Estimate.WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub

    ''' <summary>
    ''' Works only for a positive LineNumber that matches a Minutes row of the current progress
    ''' statement. Otherwise nothing happens.
    ''' </summary>
    Public Sub ClearAllDataOnRow(ByVal TaskIndex As String, ByVal LineNumber As Integer)
        If LineNumber > 0 Then
            Dim ThisCommand As New SQLite.SQLiteCommand("Select RowID from Minutes where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND LineNumber = " & LineNumber, EstimateConnection)

            Dim RowIDexists As Object = ThisCommand.ExecuteScalar()
            If Not RowIDexists Is Nothing AndAlso Not IsDBNull(RowIDexists) Then
                Dim RowID As Long = CLng(RowIDexists)

                ' Clears the line by inserting one standalone normal row at LineNumber and then
                ' deleting one row at that same line. The detail row methods do the work instead
                ' of per-column updates, and the insert comes first.
                Me.InsertRowsIntoDetail(TaskIndex, LineNumber, 1, Estimate.InsertRowMode.Standalone, Common.RowType.Normal)
                Me.DeleteRowsFromDetail(TaskIndex, LineNumber, 1, True)
            End If
            ' The command is created and disposed only inside the positive LineNumber branch.
            ThisCommand.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Registers licenses for the GemBox document and spreadsheet components. Call this before any
    ''' GemBox API is used.
    ''' </summary>
    Public Sub InitializeGemBoxLicenses()
        GemBox.Document.ComponentInfo.SetLicense("PLACEHOLDER_GEMBOX_DOCUMENT_LICENSE")
        GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("PLACEHOLDER_GEMBOX_SPREADSHEET_LICENSE")
    End Sub

    Public Property VersionFrozen As Boolean
        Get
            Return _VersionFrozen
        End Get
        Set(value As Boolean)
            _VersionFrozen = value
        End Set
    End Property

    ''' <summary>
    ''' The warning message says 0 stands for estimates. Values of 255 or more only show a warning
    ''' and are still stored. The stored value is concatenated directly into the
    ''' ProgressStatementItBelongs filters in this file.
    ''' </summary>
    Public Property ProgressStatement() As Integer
        Get
            Return TheCurrentProgressStatement
        End Get
        Set(ByVal value As Integer)
            If value >= 255 Then Common.MyMsgBoxForAPI("Progress statements should range 0-254 where 0 stands for estimates.", MsgBoxStyle.Exclamation, "", Nothing)
            TheCurrentProgressStatement = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the value set by the last CheckIfProgressStatement call and is not recomputed on
    ''' read.
    ''' </summary>
    Public ReadOnly Property IsProgressStatement As Boolean
        Get
            Return _IsProgressStatement

        End Get
    End Property


    ''' <summary>
    ''' Convenience overload that passes two empty strings, 1/1/1900 and two False flags to the full
    ''' overload, and returns its result.
    ''' </summary>
    Public Function CreateNewProgressStatement(ByVal Type As Integer, ByVal Comment As String, ByVal CurrentDate As Date) As Integer
        Return CreateNewProgressStatement(Type, Comment, CurrentDate, "", "", #1/1/1900#, False, False)
    End Function


    ''' <summary>
    ''' Counts Versions rows of type 1. When ProgressStatement is above 0, only rows with a lower
    ''' statement number count. Example: for statement 3, a type-1 row for statement 0, 1 or 2 sets
    ''' the flag; for statement 0, any type-1 row sets it.
    ''' </summary>
    Private Sub CheckIfProgressStatement()
        Dim ThisCommand As New SQLite.SQLiteCommand("", EstimateConnection)
        ThisCommand.CommandText = "Select count(*) from Versions where type = 1"
        If Me.ProgressStatement > 0 Then ThisCommand.CommandText &= " And ProgressStatement < " & Me.ProgressStatement
        Dim ProgressExists As Object = ThisCommand.ExecuteScalar
        If Not ProgressExists Is Nothing AndAlso Not IsDBNull(ProgressExists) AndAlso CInt(ProgressExists) > 0 Then
            _IsProgressStatement = True
        Else
            _IsProgressStatement = False
        End If

    End Sub


    ''' <summary>
    ''' Keeps BoQ.BoQProgressPosOnScreen and Minutes.ProgressLineNumber filled. Without earlier
    ''' statements, current positions are copied unless OnlyUpdate is set. With earlier statements,
    ''' rows lacking a value get fractional positions interpolated between neighbours that have one.
    ''' </summary>
    Public Sub FillProgressGuids(ByVal OnlyUpdate As Boolean)
        Dim ThisCommand As New SQLite.SQLiteCommand("", EstimateConnection)
        'Make Minutes.Progresslinenumbers = linenumbers for new lines inserted
        Dim SubCommand As New SQLite.SQLiteCommand("", EstimateConnection)

        ' With no earlier statement there is no history to keep, so current positions become the
        ' progress positions wholesale.
        If IsProgressStatement = False Then
            If OnlyUpdate = False Then
                ThisCommand.CommandText = "Update BoQ Set BoQProgressPosOnScreen = BoQPosOnScreen Where ProgressStatementItBelongs = " & Me.ProgressStatement
                ThisCommand.ExecuteNonQuery()
                ThisCommand.CommandText = "Update Minutes Set ProgressLineNumber = LineNumber Where ProgressStatementItBelongs = " & Me.ProgressStatement
                ThisCommand.ExecuteNonQuery()
            End If
        Else
            ' Minutes lines under BoQ rows with no progress position take their own LineNumber.
            ' The whole task is new, so no neighbours need interpolating.
            ThisCommand.CommandText = "Update Minutes Set ProgressLineNumber = LineNumber Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And TaskIndex IN (" &
                "Select BoQHexIndex From BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And BoqProgressPosOnscreen = 0)"
            ThisCommand.ExecuteNonQuery()

            ' Make Boq.BoQProgressPosOnscreen = BoQPosOnscreen for new rows and entries in the same level (>100)
            ThisCommand.CommandText = "Update BoQ Set BoQProgressPosOnScreen = BoQPosOnScreen Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And BoQPosOnScreen <= 1"
            ThisCommand.ExecuteNonQuery()
            ' For rows with no history, interpolate what BoQProgressPosOnScreen should be from surrounding lines
            ThisCommand.CommandText = "Select RowID, BoQPosOnScreen, BoQProgressPosOnScreen from BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And BoQProgressPosOnScreen = 0 ORDER BY BoQPosOnScreen"
            Dim DA As New SQLite.SQLiteDataAdapter(ThisCommand)
            Dim ComBl As New SQLite.SQLiteCommandBuilder(DA)
            Dim DT As New DataTable
            DA.Fill(DT)
            Dim i As Integer
            Dim j As Integer, h As Integer
            ' Groups rows with consecutive BoQPosOnScreen values into runs, with i as the first
            ' row and h as the last. Example: rows at 7, 8, 9 and 12 form the run 7 to 9, because
            ' 12 is not 7+3, and then 12 alone.
            For i = 0 To DT.Rows.Count - 1 'Walk through the changed rows
                'Has to interpolate in BoQProgressPosOnScreen boundaries (it is the concept of being inserted between lines in the same level
                j = CInt(DT.Rows(i).Item(1))
                h = 0 ' At end of following loop h-1 will show the last row of this level
                For h = i + 1 To DT.Rows.Count - 1
                    If DT.Rows(h).Item(1) <> j + h - i Then Exit For 'Exit when you leave the current neighbor level in boQ
                Next
                h -= 1  'h will show the last row of this level, i the first
                Dim RowsInLevel As Integer = h + 1 - i  'Number of rows in the level that have changed

                'Find the previous and the next BoQProgressPosOnScreen existing and not 0
                Dim CellBefore As Double = 1
                Dim CellAfter As Double = 0
                ' Finds the nearest rows above and below the run that already have a progress
                ' position. CellAfter stays 0 when none follows, meaning the run sits at the end.
                SubCommand.CommandText = "Select Max(BoQPosOnScreen) From BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And BoQProgressPosOnScreen <> 0 And BoQPosOnScreen < " & j
                Dim ThisExists = SubCommand.ExecuteScalar()
                CellBefore = CDbl(ThisExists)
                SubCommand.CommandText = "Select Min(BoQPosOnScreen) From BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And BoQProgressPosOnScreen <> 0 And BoQPosOnScreen > " & j
                ThisExists = SubCommand.ExecuteScalar()
                If Not ThisExists Is Nothing AndAlso Not IsDBNull(ThisExists) Then CellAfter = CDbl(ThisExists)

                SubCommand.CommandText = "Select BoQProgressPosOnScreen From BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And BoQPosOnScreen = " & CellBefore
                Dim BrowBefore As Double = SubCommand.ExecuteScalar
                ' When nothing follows, the upper bound is one above the row before, so the run
                ' fits inside that unit gap.
                Dim BrowAfter As Double = BrowBefore + 1 'If nothing comes else up then the ProgStateBoqPos is equal to the line it references to, since it is new
                If CellAfter > 0 Then
                    SubCommand.CommandText = "Select BoQProgressPosOnScreen From BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And BoQPosOnScreen = " & CellAfter
                    BrowAfter = CDbl(SubCommand.ExecuteScalar)
                End If

                'Make sure that BrowAfter and BrowBefore are spaced enough for new lines introduced
                SubCommand.CommandText = "Select max(BoQProgressPosOnScreen) from BoQ Where BoQProgressPosOnScreen > @lowProgress And BoQProgressPosOnScreen < @highProgress"
                SubCommand.Parameters.AddWithValue("@lowProgress", BrowBefore)
                SubCommand.Parameters.AddWithValue("@highProgress", BrowAfter)
                ThisExists = SubCommand.ExecuteScalar
                If Not ThisExists Is Nothing AndAlso Not IsDBNull(ThisExists) AndAlso CDbl(ThisExists) > BrowBefore Then
                    BrowBefore = CDbl(ThisExists)
                End If

                ' Spreads the run evenly inside the open interval. Example: bounds 4 and 5 with
                ' three rows give an increment of 0.25, so the rows get 4.25, 4.5 and 4.75.
                Dim increment As Double = (BrowAfter - BrowBefore) / (RowsInLevel + 1)
                For g As Integer = i To h
                    DT.Rows(g).Item(2) = BrowBefore + increment * (g + 1 - i)
                Next
                ' Setting i to h makes the loop's Next continue at the first row after this run.
                i = h
            Next

            DA.Update(DT)

            '------------------------------------------
            ThisCommand.CommandText = "Select RowID, Taskindex, Linenumber, ProgressLinenumber from Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And ProgressLinenumber = -1 ORDER BY Taskindex, Linenumber"
            ' The adapter's select text changed, so the builder must regenerate its update command
            ' before the second DA.Update.
            ComBl.RefreshSchema()
            DT = New DataTable
            DA.Fill(DT)
            For i = 0 To DT.Rows.Count - 1 'Walk through the changed rows
                'Has to interpolate in ProgressLineNumber boundaries (it is the concept of being inserted between lines in the same task index
                Dim TaskIndex As String
                With DT.Rows(i)
                    TaskIndex = CStr(.Item(1))
                    j = CInt(.Item(2))
                End With
                h = 0 ' At end of following loop h-1 will show the last row of this level
                For h = i + 1 To DT.Rows.Count - 1
                    ' A run ends when the task changes or line numbers stop being consecutive.
                    If DT.Rows(h).Item(1) <> TaskIndex OrElse DT.Rows(h).Item(2) <> j + h - i Then Exit For 'Exit when you leave the current task index neighborhood in boQ
                Next
                h -= 1  'h will show the last row of this level, i the first
                Dim RowsInLevel As Integer = h + 1 - i  'Number of rows in the level that have changed

                'Find the previous and the next ProgressLinenumber existing and not -1
                Dim CellBefore As Double = 0
                Dim CellAfter As Double = 0
                ' CellBefore stays 0 when no earlier numbered line exists in the task. The lookup
                ' below then searches at Linenumber 0.
                SubCommand.CommandText = "Select Max(Linenumber) From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " And ProgressLinenumber <> -1 And TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND Linenumber < " & j
                Dim ThisExists = SubCommand.ExecuteScalar()
                If Not ThisExists Is Nothing AndAlso Not IsDBNull(ThisExists) Then CellBefore = CDbl(ThisExists)
                SubCommand.CommandText = "Select Min(Linenumber) From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND ProgressLinenumber <> -1 AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND Linenumber > " & j
                ThisExists = SubCommand.ExecuteScalar()
                If Not ThisExists Is Nothing AndAlso Not IsDBNull(ThisExists) Then CellAfter = CDbl(ThisExists)

                SubCommand.CommandText = "Select ProgressLinenumber From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND Linenumber = " & CellBefore
                Dim LrowBefore As Double = SubCommand.ExecuteScalar
                ' When no later numbered line exists, the upper bound is one above the lower
                ' bound.
                Dim LrowAfter As Double = LrowBefore + 1 'No history
                If CellAfter > 0 Then
                    SubCommand.CommandText = "Select ProgressLinenumber From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND Linenumber = " & CellAfter
                    LrowAfter = SubCommand.ExecuteScalar
                End If

                'Make sure that LrowAfter and LrowBefore are spaced enough for new lines introduced
                SubCommand.CommandText = "Select max(ProgressLinenumber) from Minutes Where TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND ProgressLinenumber > @lowProgress AND ProgressLinenumber < @highProgress"
                SubCommand.Parameters.AddWithValue("@lowProgress", LrowBefore)
                SubCommand.Parameters.AddWithValue("@highProgress", LrowAfter)
                ThisExists = SubCommand.ExecuteScalar
                If Not ThisExists Is Nothing AndAlso Not IsDBNull(ThisExists) AndAlso CDbl(ThisExists) > LrowBefore Then
                    LrowBefore = CDbl(ThisExists)
                End If

                ' Example: bounds 2 and 3 with one new line give 2.5. With two new lines they give
                ' about 2.33 and 2.67.
                Dim increment As Double = (LrowAfter - LrowBefore) / (RowsInLevel + 1)
                For g As Integer = i To h
                    DT.Rows(g).Item(3) = LrowBefore + increment * (g + 1 - i)
                Next
                i = h
            Next

            ' Writes the interpolated ProgressLinenumber values back through the refreshed command
            ' builder.
            DA.Update(DT)

        End If

    End Sub
End Class
End Namespace
