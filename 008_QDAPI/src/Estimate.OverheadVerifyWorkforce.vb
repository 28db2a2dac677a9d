' Reads the overhead sheet that lists time kinds for one SOF value, checks each row, and brings
' the Workforce table of the estimate database into line with it. It then marks the dependent
' detail or planner rows that must be recomputed. OverheadVerifyWorkforce first records the basic
' unit in SetOfFieldInfo and loads the stored Workforce rows with a default status of Deleted. It
' then walks the sheet rows to insert, update or reclassify them, and finally deletes whatever
' kept the Deleted status. It shares state with the rest of Estimate through FixedTimeFrameRates,
' mustrecord and the recalculation flags. OverheadVerifyReferencedAreas runs the referenced-area
' check for eight query lists in a fixed order.
Imports System.Data.SQLite
Imports System
Imports System.Runtime.InteropServices
Imports System.Data
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Collections
Imports Stimulsoft.Report
Imports System.Data.Common
Imports System.Math

Imports DevExpress.Utils
Imports DevExpress.XtraEditors

Imports KS.Gantt

Imports LorsaTro.Data
Imports LorsaTro.Common
Imports Qdv.CommonApi
Imports Qdv.UserApi


Namespace QDAPI
    Partial Public Class Estimate
        Implements IDisposable

#Region "MyClasses"
#End Region
#Region "Fields"

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Returns 0 when nothing relevant changed and 1 when the table changed in a way that needs
        ''' recording or recomputation. When Errordata is supplied, it returns 2 on the first
        ''' invalid row and writes the sheet, position and error kind into Errordata. When Errordata
        ''' is Nothing, invalid rows only set OverheadHasErrors and are skipped, so their stored
        ''' rows keep the Deleted status and are removed at the end. A return of 2 leaves earlier
        ''' rows already written to the database and skips the final deletion pass.
        ''' </summary>
        Private Function OverheadVerifyWorkforce(worksheet As IWorksheet, Errordata As OverheadErrorData) As Integer
            Dim i As Integer
            Dim rslt As Integer = 0

            ' The SOF value keys every query below and prefixes the field names rebuilt at the
            ' end; wherever it is concatenated into SQL, its single quotes are doubled.
            Dim SOF As String = worksheet.Cells("IV4").Text  ' SOF in IV4
            Dim cells As IValues = CType(worksheet, IValues)

            ' Nine unit names are read from column index 3, rows 0 to 8, of QDV_Names. A unit's
            ' position in this array is its numeric id, both for UnitOfTheList and for the
            ' TimeUnits cast further down.
            Dim LstTimeKinds(8) As String
            For i = 0 To 8
                LstTimeKinds(i) = worksheet.Workbook.Worksheets("QDV_Names").Cells(i, 3).Text
            Next

            ' The basic unit sits in I3 on a WORKFORCE sheet and in H3 otherwise.
            Dim BasicUnit As String = ""
            If worksheet.Cells("IV2").Text = "WORKFORCE" Then
                BasicUnit = worksheet.Cells("$I$3").Text
            Else
                BasicUnit = worksheet.Cells("$H$3").Text
            End If
            ' A name absent from the list gives -1; that value is still stored below and makes the
            ' quantity-per-unit check skip every row.
            Dim BasicUnitid As Integer = Array.IndexOf(LstTimeKinds, BasicUnit)

            'We record in database the minumum unit for this workforce:
            Using cmdd As New SQLiteCommand("", EstimateConnection)
            ' Inserts UnitOfTheList when no row or a null value comes back and updates it only
            ' when it differs. The schema-changed event is raised only in those two cases.
            cmdd.CommandText = "Select UnitOfTheList From SetOfFieldInfo Where SetOfFields = '" & SOF.Replace("'", "''") & "'"
            Dim rid As Object = cmdd.ExecuteScalar
            If rid Is Nothing OrElse IsDBNull(rid) Then
                cmdd.CommandText = "Insert Into SetOfFieldInfo (SetOfFields, UnitOfTheList) values ('" & SOF.Replace("'", "''") & "'," & BasicUnitid & ")"
                cmdd.ExecuteNonQuery()
                RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
            Else
                If CInt(rid) <> BasicUnitid Then
                    cmdd.CommandText = "Update SetOfFieldInfo Set UnitOfTheList = " & BasicUnitid & " Where SetOfFields = '" & SOF.Replace("'", "''") & "'"
                    cmdd.ExecuteNonQuery()
                    RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
                End If
            End If


            ' The parameters are created once with placeholder values and reused by every UPDATE,
            ' INSERT and DELETE below, with only their values reassigned per row. @SetOfFields
            ' keeps SOF throughout, so each of those statements is limited to this SOF.
            Common.AddParameter2Cmd(cmdd, "@CurrencyWF", DbType.String, 0, "")
            Common.AddParameter2Cmd(cmdd, "@TimeUnit", DbType.String, 0, "")
            Common.AddParameter2Cmd(cmdd, "@SellingCoefficientWF", DbType.Double, 0, 0)
            Common.AddParameter2Cmd(cmdd, "@TimeRate", DbType.Double, 0, 0)
            Common.AddParameter2Cmd(cmdd, "@TimePerBasicUnit", DbType.Double, 0, 0)
            Common.AddParameter2Cmd(cmdd, "@WorkforceRate", DbType.Double, 0, 0)
            Common.AddParameter2Cmd(cmdd, "@TimeKindID", DbType.String, 0, "")
            Common.AddParameter2Cmd(cmdd, "@SetOfFields", DbType.String, 0, SOF)
            Common.AddParameter2Cmd(cmdd, "@FullNameWF", DbType.String, 0, "")
            Common.AddParameter2Cmd(cmdd, "@CurrencyRateWF", DbType.Double, 0, 0)
            Common.AddParameter2Cmd(cmdd, "@CostOnly", DbType.Int32, 0, 0)
            Common.AddParameter2Cmd(cmdd, "@FixedRateOrFactor", DbType.Double, 0, 0)

            'We refresh he infos:
            Initialize(False)

            ' Every stored row for this SOF starts with Status 'Deleted'. The row loop overwrites
            ' the status of each time kind it meets, so rows still marked Deleted afterwards are
            ' no longer on the sheet and are removed in the final pass.
            Dim datad As SQLiteDataAdapter = New SQLiteDataAdapter("SELECT *, 'Deleted' as Status FROM Workforce WHERE SetOfFields = @SetOfFields", EstimateConnection)
            datad.SelectCommand.Parameters.AddWithValue("@SetOfFields", SOF)
            Dim tblw As New DataTable
            datad.Fill(tblw)
            ' TimeKindID as primary key lets Rows.Find return a sheet row's stored counterpart in
            ' one lookup.
            Dim pks(0) As DataColumn
            pks(0) = tblw.Columns.Item("TimeKindID")
            tblw.PrimaryKey = pks


            ' Holds the IDs accepted so far; it rejects repeats within the sheet and later checks
            ' that the default kind exists.
            Dim aVisitedTimeKindIDs As New SortedList(Of String, String)

            ' IK1 equal to 2 turns on the per-row selling coefficient; otherwise WORKFORCE rows
            ' store a selling coefficient of 0.
            Dim bWorkforceByUnits As Boolean = If(worksheet.Range("IK1").Value = 2, True, False)

            Dim NbOfRows As Integer = GetNbOfRows(worksheet)
            Dim nbChanged As Integer = 0
            ' Data rows start at row index 11. Row 11 itself may have an empty ID, takes no full
            ' name, skips the time unit checks and always stores a quantity of 1 per basic unit.
            For row = 11 To 10 + NbOfRows
                If RowIsAHeaderRow(worksheet, row) Then
                    Continue For
                End If
                ' IDs are upper-cased, trimmed and cut to 15 characters, so ' ab ' becomes 'AB'.
                ' The result is compared with the raw cell further down to decide whether to
                ' rewrite the cell or report an error.
                Dim TimeKindID As String = GetTextFromCell2(worksheet, row, 0, "").ToUpper.Trim
                If TimeKindID.Length > 15 Then
                    TimeKindID = TimeKindID.Substring(0, 15)
                End If
                If TimeKindID = "" And row > 11 Then
                    Continue For
                End If
                Dim FullName As String = ""
                If row <> 11 Then
                    FullName = GetTextFromCell(cells, row, 1, "").Trim
                End If
                ' The currency column is index 5 on a WORKFORCE sheet and 4 otherwise; a currency
                ' not found in Currencies gets a rate of 1.
                Dim Currency As String = GetTextFromCell(cells, row, If(worksheet.Cells("IV2").Text = "WORKFORCE", 5, 4), "")
                Dim TimeUnit As String = GetTextFromCell(cells, row, 2, "")
                Dim TimePerBasicUnit As Double = GetNumberFromCell(cells, row, 3, 0)
                Dim SellingCoefficientWF As Double = 1
                Dim WorkforceRate As Double = 0
                Dim TimeRate As Double = 0
                Dim CurrentCurrencyRateWF As Double = If(Currencies.ContainsKey(Currency), Currencies.Item(Currency), 1)
                Dim CostOnly As Integer = 0
                Dim FixedRateOrFactor As Double = 0
                ' WORKFORCE sheets read rates from columns 4 and 6 and leave CostOnly and
                ' FixedRateOrFactor at 0. Other sheets leave both rates at 0 and read a cost type
                ' and a fixed rate or factor instead.
                If (worksheet.Cells("IV2").Text = "WORKFORCE") Then
                    SellingCoefficientWF = If(bWorkforceByUnits, GetNumberFromCell(cells, row, 16, 0), 0)
                    WorkforceRate = GetNumberFromCell(cells, row, 4, 0)
                    TimeRate = GetNumberFromCell(cells, row, 6, 0)
                Else
                    ' The cost type text is matched against D11, D12 and D13 of QDV_Names to give
                    ' CostOnly 0, 1 or 2; text matching none of them leaves CostOnly at 0.
                    Dim CostTypeText As String = GetTextFromCell(cells, row, 5, "")
                    If CostTypeText = worksheet.Workbook.Worksheets("QDV_Names").Cells("D11").Text Then
                        CostOnly = 0
                    ElseIf CostTypeText = worksheet.Workbook.Worksheets("QDV_Names").Cells("D12").Text Then
                        CostOnly = 1
                    ElseIf CostTypeText = worksheet.Workbook.Worksheets("QDV_Names").Cells("D13").Text Then
                        CostOnly = 2
                    End If
                    FixedRateOrFactor = GetNumberFromCell(cells, row, 11, 0)
                    ' Converts the value by the currency rate and the quantity per basic unit,
                    ' e.g. 120 at rate 1.1 with 8 per basic unit gives 16.5. Values with CostOnly
                    ' 1 or 2, and row 11, are stored as typed.
                    ' A zero quantity per basic unit gives 0.
                    If CostOnly = 0 And row > 11 Then
                        FixedRateOrFactor = If(TimePerBasicUnit = 0, 0.0#, FixedRateOrFactor * CurrentCurrencyRateWF / TimePerBasicUnit)
                    End If
                End If
                ' A result of 1 is reported as NotAlphaNumeric at column 0; results 0 and 2 both
                ' let the row through.
                Select Case Common.IsAlphaNumeric(TimeKindID, False, True, False)
                    Case 1
                        OverheadHasErrors = True
                        If Errordata Is Nothing Then
                            Continue For
                        End If
                        Errordata.sheet = worksheet.Name
                        Errordata.row = row
                        Errordata.col = 0
                        Errordata.ErrNumber = OverheadErrorNumber.NotAlphaNumeric
                        Return 2
                    Case 0
                    Case 2
                End Select

                ' A repeated ID is reported as DoubleEntry, and the normalized ID is first written
                ' back unless the cell holds a formula. Without Errordata the repeat is skipped,
                ' so only the first occurrence reaches the database.
                If aVisitedTimeKindIDs.ContainsKey(TimeKindID) Then
                    OverheadHasErrors = True
                    If Errordata Is Nothing Then
                        Continue For
                    End If
                    Errordata.sheet = worksheet.Name
                    Errordata.row = row
                    Errordata.col = 0
                    Errordata.ErrNumber = OverheadErrorNumber.DoubleEntry
                    If Not worksheet.Cells(row, 0).HasFormula Then
                        cells.SetText(row, 0, TimeKindID)
                    End If
                    Return 2
                End If
                ' A normalized ID that differs from the cell text is written back into a plain
                ' cell. A formula cell is not rewritten; the difference becomes an error
                ' classified first by length over 15, then by case, and otherwise as surrounding
                ' blanks.
                If TimeKindID <> GetTextFromCell2(worksheet, row, 0, "") Then
                    If worksheet.Cells(row, 0).HasFormula Then
                        OverheadHasErrors = True
                        If Errordata Is Nothing Then
                            Continue For
                        End If
                        Errordata.sheet = worksheet.Name
                        Errordata.row = row
                        Errordata.col = 0
                        If GetTextFromCell2(worksheet, row, 0, "").Trim.Length > 15 Then
                            Errordata.ErrNumber = OverheadErrorNumber.ToLong
                        ElseIf TimeKindID <> GetTextFromCell2(worksheet, row, 0, "").Trim Then
                            Errordata.ErrNumber = OverheadErrorNumber.NotCapitals
                        Else
                            Errordata.ErrNumber = OverheadErrorNumber.StartsOrEndsWithBlank
                        End If
                        Return 2
                    Else
                        cells.SetText(row, 0, TimeKindID)
                    End If

                End If

                ' Only rows after row 11 with CostOnly 0 must name one of the nine units. The
                ' matching index is cast to TimeUnits, and no match reports InvalidTimeUnit at
                ' column 2.
                If LstTimeKinds IsNot Nothing And row > 11 And CostOnly = 0 Then
                    Dim TU As TimeUnits = -1
                    For i = 0 To LstTimeKinds.Length - 1
                        If TimeUnit = LstTimeKinds(i) Then
                            TU = CType(i, TimeUnits)
                            Exit For
                        End If
                    Next
                    If TU = -1 Then
                        OverheadHasErrors = True
                        If Errordata Is Nothing Then
                            Continue For
                        End If
                        Errordata.sheet = worksheet.Name
                        Errordata.row = row
                        Errordata.col = 2
                        Errordata.ErrNumber = OverheadErrorNumber.InvalidTimeUnit
                        Return 2
                    End If
                    ' When both units are known and both WorkforceUnitInHour values are at most 1,
                    ' the quantity per basic unit must equal their ratio exactly. For values 0.5
                    ' and 0.25 it must be 2, otherwise InvalidQtyPerTimeUnit is reported at column
                    ' 3. If either value exceeds 1, any quantity is accepted.
                    Dim newwfuid As Integer = Array.IndexOf(LstTimeKinds, worksheet.Cells(row, 2).Text)
                    If (newwfuid <> -1) And (BasicUnitid <> -1) Then
                        If WorkforceUnitInHour(newwfuid) <= 1 And WorkforceUnitInHour(BasicUnitid) <= 1 Then
                            If TimePerBasicUnit <> (WorkforceUnitInHour(newwfuid) / WorkforceUnitInHour(BasicUnitid)) Then
                                OverheadHasErrors = True
                                If Errordata Is Nothing Then
                                    Continue For
                                End If
                                Errordata.sheet = worksheet.Name
                                Errordata.row = row
                                Errordata.col = 3
                                Errordata.ErrNumber = OverheadErrorNumber.InvalidQtyPerTimeUnit
                                Return 2
                            End If
                        End If
                    End If

                End If

                ' Set after validation so row 11 always stores 1, whatever the sheet shows.
                If row = 11 Then
                    TimePerBasicUnit = 1
                End If

                ' An existing ID is classified in priority order. A change in any cost-related
                ' field gives DataChanged with a full update; otherwise a selling coefficient
                ' change gives SellingChanged; otherwise a name change gives NameChanged;
                ' otherwise the row is Normal.
                Dim wfRow As DataRow = tblw.Rows.Find(TimeKindID)
                If wfRow IsNot Nothing Then

                    ' FullName and SellingCoefficientWF are not part of this comparison, but the
                    ' full update still writes them.
                    If Currency <> wfRow("CurrencyWF") OrElse WorkforceRate <> wfRow.Item("WorkforceRate") OrElse TimeUnit <> wfRow.Item("TimeUnit") OrElse TimePerBasicUnit <> wfRow.Item("TimePerBasicUnit") OrElse TimeRate <> wfRow.Item("TimeRate") OrElse CostOnly <> wfRow.Item("CostOnly") OrElse FixedRateOrFactor <> wfRow.Item("FixedRateOrFactor") OrElse CurrentCurrencyRateWF <> wfRow("CurrencyRateWF") Then
                        cmdd.CommandText = "UPDATE Workforce SET CurrencyWF = @CurrencyWF,TimeUnit = @TimeUnit, SellingCoefficientWF = @SellingCoefficientWF, TimeRate = @TimeRate, TimePerBasicUnit = @TimePerBasicUnit, WorkforceRate = @WorkforceRate, FullNameWF = @FullNameWF, CurrencyRateWF = @CurrencyRateWF, CostOnly = @CostOnly, FixedRateOrFactor = @FixedRateOrFactor WHERE TimeKindID = @TimeKindID AND SetOfFields = @SetOfFields"

                        cmdd.Parameters.Item("@CurrencyWF").Value = Currency
                        cmdd.Parameters.Item("@TimeUnit").Value = TimeUnit
                        cmdd.Parameters.Item("@SellingCoefficientWF").Value = SellingCoefficientWF
                        cmdd.Parameters.Item("@TimeRate").Value = TimeRate
                        cmdd.Parameters.Item("@TimePerBasicUnit").Value = TimePerBasicUnit
                        cmdd.Parameters.Item("@WorkforceRate").Value = WorkforceRate
                        cmdd.Parameters.Item("@TimeKindID").Value = TimeKindID
                        cmdd.Parameters.Item("@FullNameWF").Value = FullName
                        cmdd.Parameters.Item("@CurrencyRateWF").Value = CurrentCurrencyRateWF
                        cmdd.Parameters.Item("@CostOnly").Value = CostOnly
                        cmdd.Parameters.Item("@FixedRateOrFactor").Value = FixedRateOrFactor
                        cmdd.ExecuteNonQuery()
                        wfRow.Item("Status") = "DataChanged"

                        ' Keeps FixedTimeFrameRates in step with the stored FixedRateOrFactor,
                        ' creating the SOF and ID entries on first use.
                        If Not FixedTimeFrameRates.ContainsKey(SOF) Then
                            FixedTimeFrameRates.Add(SOF, New Dictionary(Of String, Double))
                        End If
                        If Not FixedTimeFrameRates(SOF).ContainsKey(TimeKindID) Then
                            FixedTimeFrameRates(SOF).Add(TimeKindID, 0)
                        End If
                        FixedTimeFrameRates(SOF)(TimeKindID) = FixedRateOrFactor

                    ElseIf SellingCoefficientWF <> wfRow.Item("SellingCoefficientWF") AndAlso Common.RoundNumber(SellingCoefficientWF / wfRow.Item("SellingCoefficientWF"), 8) <> 1 Then
                        ' The ratio rounded to 8 decimals ignores tiny differences: 1.1 against
                        ' 1.100000001 rounds to a ratio of 1, so no update is made. Only this
                        ' branch counts toward nbChanged.
                        cmdd.CommandText = "UPDATE Workforce SET SellingCoefficientWF = @SellingCoefficientWF, FullNameWF = @FullNameWF WHERE TimeKindID = @TimeKindID AND SetOfFields = @SetOfFields"
                        cmdd.Parameters.Item("@SellingCoefficientWF").Value = SellingCoefficientWF
                        cmdd.Parameters.Item("@TimeKindID").Value = TimeKindID
                        cmdd.Parameters.Item("@FullNameWF").Value = FullName
                        cmdd.ExecuteNonQuery()
                        wfRow.Item("Status") = "SellingChanged"
                        nbChanged += 1
                    ElseIf FullName <> wfRow.Item("FullNameWF") Then
                        ' Only the name changed; the final pass then just sets mustrecord and
                        ' returns 1 for it.
                        cmdd.CommandText = "UPDATE Workforce SET FullNameWF = @FullNameWF WHERE TimeKindID = @TimeKindID AND SetOfFields = @SetOfFields"
                        cmdd.Parameters.Item("@TimeKindID").Value = TimeKindID
                        cmdd.Parameters.Item("@FullNameWF").Value = FullName
                        cmdd.ExecuteNonQuery()
                        wfRow.Item("Status") = "NameChanged"
                    Else
                        wfRow.Item("Status") = "Normal"
                    End If
                Else
                    ' A new ID is inserted with all its values and added to tblw as 'Added' with
                    ' only its key set, which is all the final pass reads.
                    cmdd.CommandText = "INSERT INTO Workforce (SetOfFields, TimeKindID, CurrencyWF, TimeUnit, SellingCoefficientWF, TimeRate, TimePerBasicUnit, WorkforceRate, FullNameWF, CurrencyRateWF, CostOnly, FixedRateOrFactor) Values(@SetOfFields,@TimeKindID,@CurrencyWF,@TimeUnit,@SellingCoefficientWF,@TimeRate,@TimePerBasicUnit,@WorkforceRate,@FullNameWF,@CurrencyRateWF,@CostOnly,@FixedRateOrFactor)"

                    cmdd.Parameters.Item("@CurrencyWF").Value = Currency
                    cmdd.Parameters.Item("@TimeUnit").Value = TimeUnit
                    cmdd.Parameters.Item("@SellingCoefficientWF").Value = SellingCoefficientWF
                    cmdd.Parameters.Item("@TimeRate").Value = TimeRate
                    cmdd.Parameters.Item("@TimePerBasicUnit").Value = TimePerBasicUnit
                    cmdd.Parameters.Item("@WorkforceRate").Value = WorkforceRate
                    cmdd.Parameters.Item("@TimeKindID").Value = TimeKindID
                    cmdd.Parameters.Item("@FullNameWF").Value = FullName
                    cmdd.Parameters.Item("@CurrencyRateWF").Value = CurrentCurrencyRateWF
                    cmdd.Parameters.Item("@CostOnly").Value = CostOnly
                    cmdd.Parameters.Item("@FixedRateOrFactor").Value = FixedRateOrFactor

                    cmdd.ExecuteNonQuery()
                    wfRow = tblw.NewRow
                    wfRow.Item("TimeKindID") = TimeKindID
                    wfRow.Item("Status") = "Added"
                    tblw.Rows.Add(wfRow)

                    If Not FixedTimeFrameRates.ContainsKey(SOF) Then
                        FixedTimeFrameRates.Add(SOF, New Dictionary(Of String, Double))
                    End If
                    If Not FixedTimeFrameRates(SOF).ContainsKey(TimeKindID) Then
                        FixedTimeFrameRates(SOF).Add(TimeKindID, 0)
                    End If
                    FixedTimeFrameRates(SOF)(TimeKindID) = FixedRateOrFactor
                End If
                ' Added only after the row passed every check and was written, so skipped rows are
                ' not treated as present.
                aVisitedTimeKindIDs.Add(TimeKindID, Nothing)
            Next

            ' The default kind at row 2, column 4 must match an accepted ID. Otherwise it is
            ' cleared, and with Errordata it is reported as DefaultValueInvalid.
            Dim DefaultKindID As String = GetTextFromCell2(worksheet, 2, 4, "").ToUpper
            If Not aVisitedTimeKindIDs.ContainsKey(DefaultKindID) Then
                DefaultKindID = ""
                If Errordata IsNot Nothing Then
                    Errordata.sheet = worksheet.Name
                    Errordata.row = 2
                    Errordata.col = 4
                    Errordata.ErrNumber = OverheadErrorNumber.DefaultValueInvalid
                    Return 2
                End If
            End If

            ' When the default differs from the column definition stored under SOF_KindID, the
            ' definition is updated and the default kinds are adapted. nbChanged is then set to
            ' NbOfRows, so the threshold below is exceeded for any non-zero row count.
            Dim varid As String = SOF & "_KindID"
            If VarColsMinutes.ContainsKey(varid) Then
                Dim cld As ColumnDefiner = VarColsMinutes(varid)
                If cld.DefaultValueTextField <> DefaultKindID Then
                    cld.DefaultValueTextField = DefaultKindID
                    SetColumnDefinition(View.General, cld, False, True, "", True)
                    AdaptDefaultKinds(SOF)
                    nbChanged = NbOfRows
                End If
            End If

            ' More than a fifth of the rows changed triggers a full selling recalculation; 3
            ' selling changes among 10 rows gives 0.3. Integer division here yields a Double, so
            ' with zero rows 0/0 is NaN and nothing is triggered.
            If nbChanged / NbOfRows > 0.2 Then
                MustRecalcDetailRowsSelling = True
                SetBoQIsWrongFlags(True, "")
                mustrecord = True
            End If

            ' Fields rebuilt for IDs whose workforce data changed. WORKFORCE sheets add the rate
            ' and selling fields; other sheets add CostOnly.
            Dim LstFieldsReborn As New List(Of String)
            LstFieldsReborn.Add(SOF & "_TimeUnit")
            LstFieldsReborn.Add(SOF & "_TimePerBasicUnit")
            LstFieldsReborn.Add(SOF & "_Currency")
            LstFieldsReborn.Add(SOF & "_CurrencyRate")
            If worksheet.Cells("IV2").Text = "WORKFORCE" Then
                LstFieldsReborn.Add(SOF & "_TimeRate")
                LstFieldsReborn.Add(SOF & "_SellingCoefficientFromOVH")
                LstFieldsReborn.Add(SOF & "_SellingCoefficient")
            Else
                LstFieldsReborn.Add(SOF & "_CostOnly")
            End If
            ' Narrower list used when only the selling coefficient changed.
            Dim LstFieldsRebornSelling As New List(Of String)
            LstFieldsRebornSelling.Add(SOF & "_SellingCoefficientFromOVH")
            LstFieldsRebornSelling.Add(SOF & "_SellingCoefficient")

            ' Status drives the follow-up for each ID. NameChanged only requests recording;
            ' Deleted, Added and DataChanged flag dependent rows for full recomputation;
            ' SellingChanged flags only the selling fields. Each non-Normal status returns 1.
            For Each RW As DataRow In tblw.Rows
                Dim st As Object = RW.Item("Status")
                If st <> "Normal" Then
                    If st = "NameChanged" Then
                        rslt = 1
                        mustrecord = True
                    ElseIf st = "Deleted" OrElse st = "Added" OrElse st = "DataChanged" Then
                        ' Per-ID flagging is skipped when MustRecalcAllDetailRows is already set.
                        If Not MustRecalcAllDetailRows Then
                            If worksheet.Cells("IV2").Text = "WORKFORCE" Then
                                SetDataIsWrongOnWorkforce(SOF, "TimeKindID", RW.Item("TimeKindID"), True, True, LstFieldsReborn)
                            Else
                                SetDataIsWrongOnPlanner(SOF, RW.Item("TimeKindID"), True, True, LstFieldsReborn)
                            End If
                        End If
                        ' TIMEFRAMEW sheets also flag planner rows of the current progress
                        ' statement whose minutes reference this ID in DataMinutesPL. The kind is
                        ' matched in upper case, and quotes are doubled in both values.
                        If worksheet.Cells("IV2").Text = "TIMEFRAMEW" Then
                            Dim sqlw As String = "ProgressStatementItBelongs = " & CStr(Format(TheCurrentProgressStatement, "0")) & " AND RowID IN (SELECT DISTINCT IDInMinutes FROM DataMinutesPL WHERE UPPER(PlannerKindID) = '{0}' AND SetOfFields = '{1}')"
                            Dim WheresqlPlanner As String = String.Format(sqlw, CStr(UCase(RW.Item("TimeKindID"))).Replace("'", "''"), SOF.Replace("'", "''"))
                            SetPlannerDataIsWrongFlags(WheresqlPlanner, False)
                        End If
                        rslt = 1
                    ElseIf st = "SellingChanged" Then
                        ' Per-ID selling flags are skipped when MustRecalcAllDetailRowsSelling is
                        ' already set; the False argument keeps the rest of the row's data intact.
                        If Not MustRecalcAllDetailRowsSelling Then
                            If worksheet.Cells("IV2").Text = "WORKFORCE" Then
                                SetDataIsWrongOnWorkforce(SOF, "TimeKindID", RW.Item("TimeKindID"), False, True, LstFieldsRebornSelling)
                            Else
                                SetDataIsWrongOnPlanner(SOF, RW.Item("TimeKindID"), False, True, LstFieldsRebornSelling)
                            End If
                        End If
                        rslt = 1
                    End If
                End If
                ' Stored rows still marked Deleted are removed only here, after their dependents
                ' were flagged.
                If RW.Item("Status") = "Deleted" Then
                    cmdd.CommandText = "DELETE FROM Workforce WHERE TimeKindID = @TimeKindID AND SetOfFields = @SetOfFields"
                    cmdd.Parameters.Item("@TimeKindID").Value = RW.Item("TimeKindID")
                    cmdd.ExecuteNonQuery()
                End If
            Next
            ' A single UndefinedData event covers all the changes made by this pass.
            If rslt = 1 Then
                RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
            End If
            ' Passes the same IK1 test used for bWorkforceByUnits, evaluated again here.
            SetWorkforceIsPartOfPrices(SOF, IIf(worksheet.Range("IK1").Value = 2, True, False))
            End Using
            Return rslt
        End Function

        ''' <summary>
        ''' Runs the referenced-area check once per calculation mode, each with its own row query
        ''' list, and passes CheckDiffs through unchanged. The order is costs, selling prices, all,
        ''' reports, all reports, collapsed groups, collapsed sets, then row 0.
        ''' </summary>
        Public Sub OverheadVerifyReferencedAreas(CheckDiffs As Boolean)
            OverheadVerifyReferencedAreas(RowQueriesForCosts, CalcMode.Costs, CheckDiffs)
            OverheadVerifyReferencedAreas(RowQueriesForSellingPrices, CalcMode.SellingPrices, CheckDiffs)
            OverheadVerifyReferencedAreas(RowQueriesForAll, CalcMode.All, CheckDiffs)
            OverheadVerifyReferencedAreas(RowQueriesForReports, CalcMode.Reports, CheckDiffs)
            OverheadVerifyReferencedAreas(RowQueriesForAllReports, CalcMode.AllReports, CheckDiffs)
            OverheadVerifyReferencedAreas(RowQueriesForCollapsedGroups, CalcMode.CollapsedGroups, CheckDiffs)
            OverheadVerifyReferencedAreas(RowQueriesForCollapsedSets, CalcMode.CollapsedSets, CheckDiffs)
            OverheadVerifyReferencedAreas(RowQueriesForRow0, CalcMode.Row0, CheckDiffs)

        End Sub

#End Region

    End Class
End Namespace
