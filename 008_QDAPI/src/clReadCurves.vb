' Loads repartition curve definitions from two spreadsheets into the shared DataCurve cache, then
' uses them to spread an amount over a number of periods. The first workbook comes from
' Common.WorkbookForSystemCurves. The second holds custom curves, taken from the estimate's stored
' blob or, if that is missing, from a template. Every query method calls
' EnsureRepartitionCurvesAreLoaded first; it runs LoadCurves when the cache is empty or when
' SetMustReload has put its marker in element 0. FillPeriods picks its computation from the
' curve's mode: linear weights, straight-line points integrated per period, step-shaped relative
' percentages, peaks counted per period, or a 550-byte profile summed per period. The linear,
' points, relative-percent, peaks and graphic branches then rescale their raw weights so the
' periods add up to the amount. System mnemonics are stored with a leading backslash and custom
' ones as written, which matters for every lookup by name.
Imports QDAPI.ApiCommon
Imports QDAPI.Qdv
Imports Qdv.CommonApi

Namespace QDAPI

''' <summary>
''' Keeps one cache of curve definitions per instance in DataCurve. Each query method below loads
''' that cache on first use through EnsureRepartitionCurvesAreLoaded.
''' </summary>
Public Class clReadCurves

    ''' <summary>
    ''' One parsed row of either workbook. Which fields count depends on CurveMode. Points and
    ''' RelativePercent use CurveAsPoints as (x, y) pairs. Peaks uses column 0 of its first three
    ''' rows as the occurrence count, the unit code and the sync flag. The graphic path uses the 550
    ''' bytes in CurveData.
    ''' </summary>
    Public Structure CurveDefinition
        Public CurveMnemonic As String  'Identifier of the shape of curve
        Public CurveFullName As String 'Plain name of the shape of curve
        Public CurveType As Integer 'Indicate if that curve should be a line or a curve

        ''' <summary>
        ''' Set from the text in column 4. Any text other than Points, RelativePercent,
        ''' MonthlyPercent or Peaks ends up as Graphic, and FillPeriods chooses its branch from this
        ''' value.
        ''' </summary>
        Public CurveMode As TypeOfRepartitionCurve

        ''' <summary>
        ''' Always 550 entries (index 0 to 549), one for each sheet column from 146 to 695. Each
        ''' entry is the cell value minus one, clamped to 0..141; an empty cell gives 0.
        ''' </summary>
        Public CurveData As Byte() 'Matrix with data defining repartion curve.

        ''' <summary>
        ''' Sized 51 by 2. A row holding -1 in both columns ends the list. An empty cell before that
        ''' reads as a coordinate of 0, not as the end of the list. Peaks rows use the same size but
        ''' fill only column 0 of rows 0 to 2.
        ''' </summary>
        Public CurveAsPoints As Double(,) 'In defined type of curve is points, this is array with coordinates of point

        Public CurveAsRelativePercent As Double(,)
        Public CurveAsMonthlyPercent As Double(,)

        ''' <summary>
        ''' Filled only for Peaks curves. It holds the occurrence count, a space, a line break and
        ''' the localized unit name, with s appended when the count is above 1. GetTinyImageForm
        ''' passes it to the preview.
        ''' </summary>
        Public CurveAddedText As String

    End Structure

    ''' <summary>
    ''' Filled by LoadCurves with system rows first and custom rows after them. It is Nothing until
    ''' the first load. Element 0 also carries the reload marker written by SetMustReload.
    ''' </summary>
    Public DataCurve As CurveDefinition() = Nothing

    ''' <summary>
    ''' Marks the cache as stale by overwriting the first curve's mnemonic with the marker that
    ''' EnsureRepartitionCurvesAreLoaded checks; the next query then rebuilds the whole array. It
    ''' indexes element 0, so it needs a cache that is loaded and not empty.
    ''' </summary>
    Public Sub SetMustReload()
        DataCurve(0).CurveMnemonic = "MUSTRELOAD"
    End Sub

    ''' <summary>
    ''' Rebuilds DataCurve from scratch. It first counts the used rows of both sheets to size the
    ''' array, then turns each system row and then each custom row into one CurveDefinition, in
    ''' sheet order. Rows are read from index 3 downward until the first row whose column 0 is
    ''' empty, so a blank mnemonic cell ends the list even if later rows hold data.
    ''' </summary>
    Public Sub LoadCurves(ByVal estimate As Estimate)

        ' Only codes of two or five characters are applied. The culture is set on the calling
        ' thread and stays set after this method returns. The My.Resources lookups below read it
        ' when no explicit resource culture is set.
        If Len(estimate.MyAPI.CommonSettings.UserInterfaceLanguageCode) = 2 Or Len(estimate.MyAPI.CommonSettings.UserInterfaceLanguageCode) = 5 Then
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(estimate.MyAPI.CommonSettings.UserInterfaceLanguageCode)
        End If

        ' The system curves are only read here, never written back.
        Dim xInternalSystemWorkbook As SpreadsheetGear.IWorkbook = Common.WorkbookForSystemCurves

        Dim xInternalCustomWorkbook As SpreadsheetGear.IWorkbook = Nothing

        ' The custom curves are stored in the estimate as a blob under this key. When the blob is
        ' present it goes through MyAPI.InflateByteArray and is opened in memory. When it is
        ' missing, the custom template from Common is used instead, so the system curves still
        ' load.
        Dim xByteBook As Byte() = estimate.GetBlobFromEnviron("#RepartitionCurves#", -1, False)

        If (xByteBook Is Nothing = False) Then
            Dim xDeflatedCustomWorkbook As Byte() = estimate.MyAPI.InflateByteArray(xByteBook)
            xInternalCustomWorkbook = SpreadsheetGear.Factory.GetWorkbookSet.Workbooks.OpenFromMemory(xDeflatedCustomWorkbook)
        Else
            'Load template for custom repartition curves
            xInternalCustomWorkbook = Common.WorkbookForCustomCurves
        End If

        ' IValues gives raw cell access. Its indexer returns Nothing for a cell with no value, and
        ' every IsNothing test below relies on that to find empty cells and the end of the data.
        Dim xWsSystem As SpreadsheetGear.Advanced.Cells.IValues = xInternalSystemWorkbook.Worksheets(0)

        Dim xNumberOfRowsUsedInSystemWorksheet As Integer = 0

        ' Row index 3 is the first data row in both sheets; the rows above it are never read.
        Dim xWhichRow As Integer = 3

        ' Scans down column 0 until the first empty cell, so xWhichRow ends one past the last used
        ' row.
        Do Until IsNothing(xWsSystem(xWhichRow, 0))
            '
            xWhichRow = xWhichRow + 1
            '
        Loop

        ' This is the system row count minus one. Example: with 28 system rows the scan stops at
        ' index 31, giving (31 - 3) - 1 = 27.
        xNumberOfRowsUsedInSystemWorksheet = (xWhichRow - 3) - 1

        Dim xWsCustom As SpreadsheetGear.Advanced.Cells.IValues = xInternalCustomWorkbook.Worksheets(0)

        xWhichRow = 3

        Do Until IsNothing(xWsCustom(xWhichRow, 0))
            '
            xWhichRow = xWhichRow + 1
            '
        Loop

        ' Adds the full custom row count, so the total is system rows plus custom rows minus one,
        ' which is the inclusive upper bound ReDim needs. Example: 27 plus 2 custom rows gives 29.
        xNumberOfRowsUsedInSystemWorksheet = xNumberOfRowsUsedInSystemWorksheet + (xWhichRow - 3)

        ' ReDim without Preserve makes a new array, so the reload marker and all earlier curves
        ' are gone. The bound of 29 from the example creates exactly 30 entries, one per row.
        ReDim DataCurve(xNumberOfRowsUsedInSystemWorksheet)

        Dim xWhichCurve As Integer = 0

        xWhichRow = 3

        ' First pass, over system rows. Their mnemonics get a leading backslash, which keeps them
        ' apart from custom names. FillPeriods adds the same backslash when a caller passes a name
        ' without one.
        Do Until IsNothing(xWsSystem(xWhichRow, 0))

            DataCurve(xWhichCurve).CurveMnemonic = "\" & xWsSystem(xWhichRow, 0).Text

            ' Known built-in mnemonics get a localized display name from resources. Any other
            ' system row keeps the plain name written in column 1.
            Select Case DataCurve(xWhichCurve).CurveMnemonic
                Case "\LINEAR"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINEAR
                Case "\LININCHALF"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LININCHALF
                Case "\LININCAFTTHIRD"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LININCAFTTHIRD
                Case "\LININCAFTTWOTHIRDS"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LININCAFTTWOTHIRDS
                Case "\LININCAFTAQUATER"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LININCAFTAQUATER
                Case "\LININCAFTTHREEQUATER"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LININCAFTTHREEQUATER

                Case "\ALLATSTART"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.ALLATSTART
                Case "\ALLATEND"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.ALLATEND
                Case "\LININCREASING"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LININCREASING
                Case "\LINDECREASING"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINDECREASING

                Case "\BATHTUB"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.BATHTUB

                Case "\LINAFTHALF"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINAFTHALF
                Case "\LINAFTTHIRD"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINAFTTHIRD
                Case "\LINAFTTWOTHIRDS"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINAFTTWOTHIRDS
                Case "\LINAFTAQUATER"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINAFTAQUATER
                Case "\LINAFTTHREEQUATER"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINAFTTHREEQUATER

                Case "\LINDECHALF"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINDECHALF
                Case "\LINDECAFTTHIRD"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINDECAFTTHIRD
                Case "\LINDECAFTTWOTHIRDS"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINDECAFTTWOTHIRDS
                Case "\LINDECAFTAQUATER"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINDECAFTAQUATER
                Case "\LINDECAFTTHREEQUATER"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINDECAFTTHREEQUATER

                Case "\LINBEFHALF"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINBEFHALF
                Case "\LINBEFTHIRD"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINBEFTHIRD
                Case "\LINBEFTWOTHIRDS"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINBEFTWOTHIRDS
                Case "\LINBEFAQUATER"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINBEFAQUATER
                Case "\LINBEFTHREEQUATER"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.LINBEFTHREEQUATER

                Case "\PARABOLIC"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.PARABOLIC
                Case "\QUADRATIC"
                    DataCurve(xWhichCurve).CurveFullName = My.Resources.Resources.QUADRATIC


                Case Else
                    DataCurve(xWhichCurve).CurveFullName = xWsSystem(xWhichRow, 1).Text

            End Select

            ' Column 2 holds the drawing style. Only the exact text CURVE selects a curve; any
            ' other text gives a line.
            If xWsSystem(xWhichRow, 2).Text = "CURVE" Then
                DataCurve(xWhichCurve).CurveType = TypeOfCurve.Curve
            Else
                DataCurve(xWhichCurve).CurveType = TypeOfCurve.Line
            End If

            ReDim DataCurve(xWhichCurve).CurveData(549)

            ' Column 4 names the mode as text, and the comparisons below check it against the
            ' ToString of the TypeOfRepartitionCurve members.
            Dim xTypeOfRepartitionCurve As String = "" '(this need to be read from cell 4)

            If IsNothing(xWsSystem(xWhichRow, 4)) = False Then
                xTypeOfRepartitionCurve = xWsSystem(xWhichRow, 4).Text
            End If

            ' For system rows, only a mode text of exactly Graphic keeps the style read from
            ' column 2. Any other text, including an empty cell that later falls into the Graphic
            ' mode, forces Line. Custom rows skip this step.
            Select Case xTypeOfRepartitionCurve
                Case TypeOfRepartitionCurve.Graphic.ToString

                Case Else
                    DataCurve(xWhichCurve).CurveType = TypeOfCurve.Line

            End Select

            Select Case xTypeOfRepartitionCurve
                Case TypeOfRepartitionCurve.Points.ToString
                    DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.Points

                Case TypeOfRepartitionCurve.RelativePercent.ToString
                    DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.RelativePercent

            End Select

            ' Points and RelativePercent rows share one layout: 55 (x, y) pairs in columns 36 to
            ' 144, with x in the even column and y in the next one, both read as percentages.
            If xTypeOfRepartitionCurve = TypeOfRepartitionCurve.Points.ToString Or xTypeOfRepartitionCurve = TypeOfRepartitionCurve.RelativePercent.ToString Then

                ' Bounds 50 and 1 give 51 rows by 2 columns, so at most 51 of the 55 scanned pairs
                ' are kept.
                ReDim DataCurve(xWhichCurve).CurveAsPoints(50, 1)

                Dim xCounterOfPoints As Integer = 0

                For xWhichColumn As Integer = 36 To 144 Step 2
                    '
                    Dim xXcoordinate As Double = 0

                    ' An empty x cell counts as 0, not as the end of the list; only a value of
                    ' exactly -1 ends it.
                    If IsNothing(xWsSystem(xWhichRow, xWhichColumn)) = False Then
                        xXcoordinate = xWsSystem(xWhichRow, xWhichColumn).Number
                    End If

                    ' -1 is the end marker. It is written into both columns of the current row,
                    ' and FillPeriods stops reading at that row.
                    If xXcoordinate = -1 Then
                        DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 0) = -1
                        DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 1) = -1
                        Exit For
                    End If

                    ' Coordinates are clamped to 0..100 percent, so -5 becomes 0 and 120 becomes
                    ' 100. Only an exact -1 gets past this check, because it is tested first.
                    If xXcoordinate < 0 Then
                        xXcoordinate = 0
                    End If

                    If xXcoordinate > 100 Then
                        xXcoordinate = 100
                    End If

                    DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 0) = xXcoordinate


                    Dim xYcoordinate As Double = 0

                    If IsNothing(xWsSystem(xWhichRow, xWhichColumn + 1)) = False Then
                        xYcoordinate = xWsSystem(xWhichRow, xWhichColumn + 1).Number
                    Else
                        xYcoordinate = 0
                    End If

                    ' A -1 in y also ends the list and overwrites the x already stored in this
                    ' row.
                    If xYcoordinate = -1 Then
                        DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 0) = -1
                        DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 1) = -1
                        Exit For
                    End If

                    If xYcoordinate < 0 Then
                        xYcoordinate = 0
                    End If

                    If xYcoordinate > 100 Then
                        xYcoordinate = 100
                    End If

                    DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 1) = xYcoordinate

                    xCounterOfPoints = xCounterOfPoints + 1

                    ' Stops after the 51st pair, when every row of CurveAsPoints is in use. No -1
                    ' marker is written in that case, and FillPeriods' loop over rows 0 to 50
                    ' stays inside the array.
                    If xCounterOfPoints > 50 Then
                        Exit For
                    End If
                Next

            ElseIf xTypeOfRepartitionCurve = TypeOfRepartitionCurve.MonthlyPercent.ToString Then
                DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.MonthlyPercent
            ElseIf xTypeOfRepartitionCurve = TypeOfRepartitionCurve.Peaks.ToString Then
                DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.Peaks

                ' Peaks rows use CurveAsPoints only to store three settings in column 0: row 0
                ' holds the occurrence count from column 36, row 1 the unit code from column 38,
                ' and row 2 the sync flag from column 40. FillPeriods reads them back from the
                ' same places.
                ReDim DataCurve(xWhichCurve).CurveAsPoints(50, 1)

                ' If the count cell is empty nothing is stored, so the occurrence stays 0.
                ' FillPeriods then treats the data as absent and gives the whole amount to the
                ' first period.
                If IsNothing(xWsSystem(xWhichRow, 36)) = False Then
                    ' The count is rounded to Integer. It is used both for the label text and for
                    ' the stored occurrence.
                    Dim xValueToShow As Integer = CInt(xWsSystem(xWhichRow, 36).Number)

                    DataCurve(xWhichCurve).CurveAddedText = xValueToShow.ToString & " "

                    If IsNothing(xWsSystem(xWhichRow, 38)) = False Then
                        ' Unit codes 0 to 7 mean day, week, month, quarter, quadrimester,
                        ' semester, year and decade, the same order FillPeriods uses. Any other
                        ' value adds no unit text.
                        Dim xUnitOfPeriod As Double = xWsSystem(xWhichRow, 38).Number
                        '
                        Select Case xUnitOfPeriod
                            Case 0
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Day
                            Case 1
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Week
                            Case 2
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Month
                            Case 3
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Quarter
                            Case 4
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Quadrimester
                            Case 5
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Semester
                            Case 6
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Year
                            Case 7
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Decade

                        End Select
                    End If

                    ' The plural s goes after the unit name. Example: count 3 with code 1 gives 3,
                    ' a space, a line break, the week text, then s.
                    If xValueToShow > 1 Then
                        DataCurve(xWhichCurve).CurveAddedText &= "s"
                    End If


                    DataCurve(xWhichCurve).CurveAsPoints(0, 0) = xValueToShow
                    DataCurve(xWhichCurve).CurveAsPoints(1, 0) = CInt(xWsSystem(xWhichRow, 38).Number)
                    DataCurve(xWhichCurve).CurveAsPoints(2, 0) = CInt(xWsSystem(xWhichRow, 40).Number)


                End If
            Else
                ' Rows marked Graphic, and rows with an empty or unrecognized mode, are split by
                ' FillPeriods using the byte profile filled below.
                DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.Graphic
            End If

            'Copy data to CurveData in byte format
            ReDim DataCurve(xWhichCurve).CurveData(549)

            ' Columns 146 to 695 hold the 550-sample profile. Every row fills it, whatever its
            ' mode, and GetTinyImageForm draws the preview from it.
            Const xFirstColumn As Integer = 146
            Const xLastColumn As Integer = 695

            For xWhichColumn As Integer = xFirstColumn To xLastColumn
                '
                If IsNothing(xWsSystem(xWhichRow, xWhichColumn)) = False Then
                    ' Stored as the value minus one, clamped to 0..141: a cell of 1 gives 0, a
                    ' cell of 50 gives 49, and a cell of 200 gives 141. The Double is narrowed to
                    ' Byte when it is assigned.
                    Dim xvalueToSet = xWsSystem(xWhichRow, xWhichColumn).Number - 1

                    If xvalueToSet < 0 Then
                        xvalueToSet = 0
                    End If

                    If xvalueToSet > 141 Then
                        xvalueToSet = 141
                    End If

                    DataCurve(xWhichCurve).CurveData(xWhichColumn - 146) = xvalueToSet
                Else
                    DataCurve(xWhichCurve).CurveData(xWhichColumn - 146) = 0
                End If

            Next

            ' xWhichCurve keeps counting across both passes, so the custom curves are written
            ' right after the last system curve.
            xWhichCurve = xWhichCurve + 1

            xWhichRow = xWhichRow + 1

        Loop

        xWhichRow = 3

        ' Second pass, over custom rows. They use the same column layout, but the mnemonic is
        ' stored as written, the name always comes from column 1, and the style from column 2 is
        ' not forced to Line for modes other than Graphic.
        Do Until IsNothing(xWsCustom(xWhichRow, 0))

            DataCurve(xWhichCurve).CurveMnemonic = xWsCustom(xWhichRow, 0).Text

            DataCurve(xWhichCurve).CurveFullName = xWsCustom(xWhichRow, 1).Text

            If xWsCustom(xWhichRow, 2).Text = "CURVE" Then
                DataCurve(xWhichCurve).CurveType = TypeOfCurve.Curve
            Else
                DataCurve(xWhichCurve).CurveType = TypeOfCurve.Line
            End If

            Dim xTypeOfRepartitionCurve As String = "" '(this need to be read from cell 4)

            If IsNothing(xWsCustom(xWhichRow, 4)) = False Then
                xTypeOfRepartitionCurve = xWsCustom(xWhichRow, 4).Text
            End If

            Select Case xTypeOfRepartitionCurve
                Case TypeOfRepartitionCurve.Points.ToString
                    DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.Points

                Case TypeOfRepartitionCurve.RelativePercent.ToString
                    DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.RelativePercent

            End Select

            ' The same 55-pair scan, -1 end marker and 0..100 clamping as for system rows.
            If xTypeOfRepartitionCurve = TypeOfRepartitionCurve.Points.ToString Or xTypeOfRepartitionCurve = TypeOfRepartitionCurve.RelativePercent.ToString Then

                ReDim DataCurve(xWhichCurve).CurveAsPoints(50, 1)

                Dim xCounterOfPoints As Integer = 0

                For xWhichColumn As Integer = 36 To 144 Step 2
                    '
                    Dim xXcoordinate As Double = 0

                    If IsNothing(xWsCustom(xWhichRow, xWhichColumn)) = False Then
                        xXcoordinate = xWsCustom(xWhichRow, xWhichColumn).Number
                    End If

                    If xXcoordinate = -1 Then
                        DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 0) = -1
                        DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 1) = -1
                        Exit For
                    End If

                    If xXcoordinate < 0 Then
                        xXcoordinate = 0
                    End If

                    If xXcoordinate > 100 Then
                        xXcoordinate = 100
                    End If

                    DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 0) = xXcoordinate


                    Dim xYcoordinate As Double = 0

                    If IsNothing(xWsCustom(xWhichRow, xWhichColumn + 1)) = False Then
                        xYcoordinate = xWsCustom(xWhichRow, xWhichColumn + 1).Number
                    Else
                        xYcoordinate = 0
                    End If

                    If xYcoordinate = -1 Then
                        DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 0) = -1
                        DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 1) = -1
                        Exit For
                    End If

                    If xYcoordinate < 0 Then
                        xYcoordinate = 0
                    End If

                    If xYcoordinate > 100 Then
                        xYcoordinate = 100
                    End If

                    DataCurve(xWhichCurve).CurveAsPoints(xCounterOfPoints, 1) = xYcoordinate

                    xCounterOfPoints = xCounterOfPoints + 1

                    If xCounterOfPoints > 50 Then
                        Exit For
                    End If
                Next

            ElseIf xTypeOfRepartitionCurve = TypeOfRepartitionCurve.MonthlyPercent.ToString Then
                DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.MonthlyPercent
            ElseIf xTypeOfRepartitionCurve = TypeOfRepartitionCurve.Peaks.ToString Then
                DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.Peaks

                ReDim DataCurve(xWhichCurve).CurveAsPoints(50, 1)

                ' If the count cell is empty nothing is stored, so FillPeriods reads an occurrence
                ' of 0 and puts the whole amount in the first period.
                If IsNothing(xWsCustom(xWhichRow, 36)) = False Then
                    Dim xValueToShow As Integer = CInt(xWsCustom(xWhichRow, 36).Number)

                    DataCurve(xWhichCurve).CurveAddedText = xValueToShow.ToString & " "

                    If IsNothing(xWsCustom(xWhichRow, 38)) = False Then
                        Dim xUnitOfPeriod As Double = xWsCustom(xWhichRow, 38).Number
                        '
                        Select Case xUnitOfPeriod
                            Case 0
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Day
                            Case 1
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Week
                            Case 2
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Month
                            Case 3
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Quarter
                            Case 4
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Quadrimester
                            Case 5
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Semester
                            Case 6
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Year
                            Case 7
                                DataCurve(xWhichCurve).CurveAddedText &= vbCrLf & My.Resources.Resources.Decade

                        End Select
                    End If

                    If xValueToShow > 1 Then
                        DataCurve(xWhichCurve).CurveAddedText &= "s"
                    End If


                    DataCurve(xWhichCurve).CurveAsPoints(0, 0) = xValueToShow
                    ' An empty unit or flag cell leaves 0 in that row, which FillPeriods reads as
                    ' unit Day and sync on.
                    If IsNothing(xWsCustom(xWhichRow, 38)) = False Then
                        DataCurve(xWhichCurve).CurveAsPoints(1, 0) = CInt(xWsCustom(xWhichRow, 38).Number)
                    End If
                    If IsNothing(xWsCustom(xWhichRow, 40)) = False Then
                        DataCurve(xWhichCurve).CurveAsPoints(2, 0) = CInt(xWsCustom(xWhichRow, 40).Number)
                    End If


                End If
            Else
                DataCurve(xWhichCurve).CurveMode = TypeOfRepartitionCurve.Graphic
            End If


            'Copy data to CurveData in byte format
            ReDim DataCurve(xWhichCurve).CurveData(549)

            Const xFirstColumn As Integer = 146
            Const xLastColumn As Integer = 695

            For xWhichColumn As Integer = xFirstColumn To xLastColumn
                '
                Dim xvalueToSet As Double = 0
                If IsNothing(xWsCustom(xWhichRow, xWhichColumn)) = False Then
                    xvalueToSet = xWsCustom(xWhichRow, xWhichColumn).Number - 1
                End If

                If xvalueToSet < 0 Then
                    xvalueToSet = 0
                End If

                If xvalueToSet > 141 Then
                    xvalueToSet = 141
                End If

                DataCurve(xWhichCurve).CurveData(xWhichColumn - 146) = xvalueToSet

            Next

            ' Each custom row takes the next free slot after the system curves.
            xWhichCurve = xWhichCurve + 1

            xWhichRow = xWhichRow + 1

        Loop


    End Sub

    ''' <summary>
    ''' Loads on first use, or when element 0 carries the marker from SetMustReload. Otherwise the
    ''' cached array is reused, so later changes to either workbook are only picked up after one of
    ''' these two conditions.
    ''' </summary>
    Public Sub EnsureRepartitionCurvesAreLoaded(ByVal estimate As Estimate)
        If IsNothing(DataCurve) = True Then
            LoadCurves(estimate)
        Else
            If DataCurve(0).CurveMnemonic = "MUSTRELOAD" Then
                LoadCurves(estimate)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the cached array itself, not a copy, so a change a caller makes to an element is
    ''' seen by every later query on this instance.
    ''' </summary>
    Public Function GetListOfRepartitionCurves(ByVal estimate As Estimate) As CurveDefinition()

        EnsureRepartitionCurvesAreLoaded(estimate)

        Return DataCurve

    End Function


    ''' <summary>
    ''' One base time step on the peaks timeline: the 1-based output period it falls in, and its
    ''' weight. The weight is only ever set to 1, so the sums below become peak counts.
    ''' </summary>
    Private Structure PeakInfo
        Dim periodOfTimeFrameItBelongs As Integer
        Dim partInPeriod As Double
    End Structure

    ''' <summary>
    ''' Tells whether a point on the points or relative-percent axis came from the curve definition
    ''' or was added at a period boundary. Only boundary points get computed values and close a
    ''' period.
    ''' </summary>
    Private Enum TypeOfPoint
        UserDefined = 0
        MonthSwitch = 1
    End Enum

    ''' <summary>
    ''' x is a position in percent of the curve's span, WhichRelativePeriod is the same position in
    ''' period units (from 0 to the span), and y is the curve height at that point.
    ''' </summary>
    Private Structure PointInfo
        Dim x As Double
        Dim y As Double
        Dim TypeOfPoint As TypeOfPoint
        '
        'Data needed to outline graphically repartition curve with months 
        Dim WhichRelativePeriod As Double
        ''' <summary>
        ''' The area under the points curve since the previous boundary; it is set only on
        ''' MonthSwitch points.
        ''' </summary>
        Dim IntegratedSurface As Double
        '
        'Related to Repartition curve with months "PERSO"
        Dim ContentOfPeriod As Dictionary(Of Integer, InternalPeriod)
    End Structure

    ''' <summary>
    ''' One piece of the relative-percent step curve lying inside one output period.
    ''' </summary>
    Public Structure InternalPeriod
        ''' <summary>
        ''' The height of the step this piece belongs to.
        ''' </summary>
        Dim ValueY As Double
        'Info for repartition curves with period
        Dim Duration As Double
        ''' <summary>
        ''' The 0-based index of the step, where a step runs from one user point to the next.
        ''' </summary>
        Dim PeriodNumber As Integer
        Dim RelativeDuration As Double
        Dim GlobalDuration As Double
    End Structure

    ''' <summary>
    ''' Modes read from column 4 by member name. Graphic is 0, so a CurveDefinition that was never
    ''' given a mode counts as Graphic.
    ''' </summary>
    Public Enum TypeOfRepartitionCurve
        Graphic
        Points
        RelativePercent
        MonthlyPercent
        Peaks
    End Enum
    '
    Public Function FillPeriods(ByVal estimate As Estimate, ByVal AmountToBeSpread As Double, ByVal CurveMnemonic As String, ByVal NumberOfPeriods As Integer, ByVal PartInFirstPeriod As Double, ByVal PartInEndPeriod As Double, Optional ByRef CurveDoesntExist As Boolean = False, Optional ByVal unitOfPeriod As PeakCurveUnit = PeakCurveUnit.Month) As Double()


        ' Spreads AmountToBeSpread over NumberOfPeriods periods along the named curve and returns
        ' one value per period. PartInFirstPeriod and PartInEndPeriod are the parts of the first
        ' and last period that are covered, each in 0..1. A name is matched exactly first and then
        ' with a leading backslash added; an unknown name falls back to the linear split and sets
        ' CurveDoesntExist. Only Peaks curves use unitOfPeriod.
        EnsureRepartitionCurvesAreLoaded(estimate)

        Dim xTypeOfCurve As TypeOfRepartitionCurve

        '***************************************'
        ' Proteggo per sicurezza da valori VB.net '    BUSINESS
        '***************************************'
        If NumberOfPeriods < 1 Then
            ' Fewer than one period is treated as one. A single period simply receives the whole
            ' amount, so every branch below works with at least two periods.
            NumberOfPeriods = 1
        End If
        If NumberOfPeriods = 1 Then
            Return {AmountToBeSpread}
        End If
        Dim defaultXIfMissing As Double = 0
        ' Parts outside 0..1 are reset: a first part becomes 0 and an end part becomes 1.
        If PartInFirstPeriod < defaultXIfMissing Or PartInFirstPeriod > 1 Then
            PartInFirstPeriod = defaultXIfMissing
        End If
        If PartInEndPeriod < defaultXIfMissing Or PartInEndPeriod > 1 Then
            PartInEndPeriod = 1 'default = 1
        End If

        If NumberOfPeriods = 1 AndAlso PartInFirstPeriod >= PartInEndPeriod Then
            PartInFirstPeriod = defaultXIfMissing
            PartInEndPeriod = 1 'default = 1
        End If
        '
        Dim currentCurveWhichIsEligible As Integer = 0
        Dim curveFound As Boolean = False

        ' The exact match is tried first. So a custom curve named LINEAR is found as written, even
        ' though a system curve is stored as \LINEAR.
        For i = 0 To DataCurve.Length - 1
            '
            If DataCurve(i).CurveMnemonic = CurveMnemonic Then
                currentCurveWhichIsEligible = i
                xTypeOfCurve = DataCurve(i).CurveMode
                curveFound = True
                Exit For
            End If

        Next

        If curveFound = False Then
            ' The appended space lets Left work on an empty or Nothing name. Names that already
            ' start with a backslash are not tried again.
            If Left(CurveMnemonic & " ", 1) <> "\" Then
                For i = 0 To DataCurve.Length - 1
                    '
                    If DataCurve(i).CurveMnemonic = ("\" & CurveMnemonic) Then
                        currentCurveWhichIsEligible = i
                        CurveMnemonic = "\" & CurveMnemonic
                        xTypeOfCurve = DataCurve(i).CurveMode
                        curveFound = True
                        Exit For
                    End If
                Next
            End If

        End If
        '
        Dim xOutputArray((NumberOfPeriods - 1)) As Double

        ' Linear split: the first and last periods weigh 100 times their covered part, each inner
        ' period weighs 100, and all weights are then scaled to the amount. Example: 4 periods,
        ' first part 0.5, end part 1 and amount 700 give weights 50, 100, 100, 100 (sum 350), so
        ' the results are 100, 200, 200, 200.
        If CurveMnemonic = "\LINEAR" Or curveFound = False Then 'Default curve in case you didn't find curve
            xOutputArray(0) = 100.0 * PartInFirstPeriod
            xOutputArray((NumberOfPeriods - 1)) = 100.0 * PartInEndPeriod
            For i = 1 To NumberOfPeriods - 2
                xOutputArray(i) = 100.0
            Next
            '
            Dim xSumOfParts As Double = 0
            For i = 0 To NumberOfPeriods - 1
                xSumOfParts = xSumOfParts + xOutputArray(i)
            Next
            '
            If xSumOfParts <> 0 Then
                Dim c_multiplier As Double = AmountToBeSpread / xSumOfParts
                '
                For i = 0 To NumberOfPeriods - 1
                    xOutputArray(i) = xOutputArray(i) * c_multiplier
                Next
                '
            Else '
                ' The weights sum to zero only when there are two periods and both parts are 0;
                ' the whole amount then goes to the first period.
                xOutputArray(0) = AmountToBeSpread
                For i = 1 To NumberOfPeriods - 1
                    xOutputArray(i) = 0
                Next
            End If
            If curveFound = False Then
                CurveDoesntExist = True
            End If
            '
        ElseIf xTypeOfCurve = TypeOfRepartitionCurve.Points Then
            ' Points curves: the user's (x, y) points are joined by straight lines, the line is
            ' integrated over each period, and the areas are scaled to the amount. xDivisor is the
            ' span in period units, meaning the inner periods plus both partial ends; for example,
            ' 4 periods with parts 0.5 and 1 give 3.5.
            Dim xPeriodsInCurve As Integer = NumberOfPeriods
            Dim xDivisor As Double = (NumberOfPeriods - 2) + PartInFirstPeriod + PartInEndPeriod

            ' xPeriodsInCurve is the number of inner boundaries to add. It drops by one for each
            ' end that has a covered part.
            If PartInFirstPeriod > 0 Then
                xPeriodsInCurve = xPeriodsInCurve - 1
            End If

            If PartInEndPeriod > 0 Then
                xPeriodsInCurve = xPeriodsInCurve - 1
            End If

            Dim xListOfPointsWithRelativePeriods As New List(Of PointInfo)
            Dim ExistsPointForZero As Boolean = False
            Dim ExistsPointFor100 As Boolean = False
            '
            For i = 0 To 50 '1 extremo
                If DataCurve(currentCurveWhichIsEligible).CurveAsPoints(i, 0) = -1 Then
                    Exit For
                End If

                Dim xPointInfo As New PointInfo

                xPointInfo.x = DataCurve(currentCurveWhichIsEligible).CurveAsPoints(i, 0)

                If xPointInfo.x = 0 Then
                    ExistsPointForZero = True
                ElseIf xPointInfo.x = 100 Then
                    ExistsPointFor100 = True
                End If

                xPointInfo.y = DataCurve(currentCurveWhichIsEligible).CurveAsPoints(i, 1)
                xPointInfo.TypeOfPoint = TypeOfPoint.UserDefined
                xPointInfo.WhichRelativePeriod = xPointInfo.x * (xDivisor / 100)

                xListOfPointsWithRelativePeriods.Add(xPointInfo)

            Next
            '
            If ExistsPointForZero = False Then
                Dim xPointInfo As New PointInfo

                xPointInfo.x = 0
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.UserDefined
                xPointInfo.WhichRelativePeriod = 0

                xListOfPointsWithRelativePeriods.Add(xPointInfo)

            End If

            If ExistsPointFor100 = False Then
                Dim xPointInfo As New PointInfo

                xPointInfo.x = 100
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.UserDefined
                xPointInfo.WhichRelativePeriod = xDivisor

                xListOfPointsWithRelativePeriods.Add(xPointInfo)

            End If

            ' Boundary points (MonthSwitch) mark the end of each period: one after the partial
            ' first period, one after each following period, and one at the end of the span.
            ' Example: 3 periods with both parts 1 give a span of 3 and boundaries at 1, 2 and 3,
            ' which are x 33.3, 66.7 and 100. There is one boundary for each output value.
            If PartInFirstPeriod > 0 Then
                '
                Dim xPointInfo As New PointInfo

                xPointInfo.x = (PartInFirstPeriod / xDivisor) * 100
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.MonthSwitch
                xPointInfo.WhichRelativePeriod = PartInFirstPeriod
                '
                xListOfPointsWithRelativePeriods.Add(xPointInfo)
                '
            End If

            For counterPeriod As Integer = 1 To xPeriodsInCurve '2 extremo
                '
                Dim xPointInfo As New PointInfo

                xPointInfo.x = (((PartInFirstPeriod + (counterPeriod)) / xDivisor) * 100)
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.MonthSwitch
                xPointInfo.WhichRelativePeriod = PartInFirstPeriod + (counterPeriod)
                '
                xListOfPointsWithRelativePeriods.Add(xPointInfo)
                '
            Next

            If PartInEndPeriod > 0 Then
                '
                Dim xPointInfo As New PointInfo

                xPointInfo.x = 100
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.MonthSwitch
                xPointInfo.WhichRelativePeriod = xDivisor
                '
                xListOfPointsWithRelativePeriods.Add(xPointInfo)
                '
            End If
            '
            Dim xOrphans As New List(Of String)
            '
            'Sort list with cartesian coordinates based on x-coordinates
            xListOfPointsWithRelativePeriods.Sort(Function(elementA, elementB) elementA.x.CompareTo(elementB.x))
            '
            Dim xListOfPointsWithRelativePeriodsArray As PointInfo() = xListOfPointsWithRelativePeriods.ToArray
            '
            For i As Integer = 0 To xListOfPointsWithRelativePeriodsArray.Length - 1
                '
                If xListOfPointsWithRelativePeriodsArray(i).TypeOfPoint = TypeOfPoint.MonthSwitch Then
                    ' Each boundary takes the height of the straight line between the nearest user
                    ' point before it and the nearest one after it. If a side has no user point,
                    ' the default is height 0, at position 0 before and at the span end after.
                    Dim xPreviousY As Double = 0
                    Dim xPreviousX As Double = 0 'In xottale scrivere il periodo

                    For j As Integer = i To 0 Step -1
                        If xListOfPointsWithRelativePeriodsArray(j).TypeOfPoint = TypeOfPoint.UserDefined Then
                            Dim xPoint As PointInfo = xListOfPointsWithRelativePeriodsArray(j)
                            xPreviousY = xListOfPointsWithRelativePeriodsArray(j).y
                            xPreviousX = xListOfPointsWithRelativePeriodsArray(j).WhichRelativePeriod
                            Exit For
                        End If
                    Next

                    Dim xNextY As Double = 0
                    Dim xNextX As Double = xDivisor 'In xottale scrivere il periodo

                    'Now we need to find next userdefined point
                    For j As Integer = i To xListOfPointsWithRelativePeriodsArray.Length - 1
                        If xListOfPointsWithRelativePeriodsArray(j).TypeOfPoint = TypeOfPoint.UserDefined Then
                            Dim xPoint As PointInfo = xListOfPointsWithRelativePeriodsArray(j)
                            xNextY = xListOfPointsWithRelativePeriodsArray(j).y
                            xNextX = xListOfPointsWithRelativePeriodsArray(j).WhichRelativePeriod
                            Exit For
                        End If
                    Next
                    '
                    '(x-xa)*(coeff.angolare)

                    Dim xMinor As Double = xPreviousY
                    Dim xAngularCoefficient As Double

                    ' Linear interpolation measured from the lower end: the lower height plus the
                    ' slope times the distance from the lower point. Example: previous point at 0
                    ' with height 0 and next point at 2 with height 100 give a boundary at 1 the
                    ' height 0 + 50 * 1 = 50. With the heights swapped, a boundary at 0.5 gets 0 +
                    ' 50 * 1.5 = 75.
                    If xNextY < xPreviousY Then
                        xMinor = xNextY
                    Else
                        xMinor = xPreviousY
                    End If

                    xAngularCoefficient = Math.Abs(xNextY - xPreviousY)

                    Dim xDistanceBetweenPeriods As Double = Math.Abs(xNextX - xPreviousX)

                    Dim xAngCoeffFinal As Double = 0

                    ' Two user points at the same position give no slope, and the boundary takes
                    ' the lower height.
                    If xDistanceBetweenPeriods <> 0 Then
                        Dim xDivisionFinal As Double = xAngularCoefficient / xDistanceBetweenPeriods

                        Dim xDistanceFromZeroXcoord As Double = 0

                        If xNextY < xPreviousY Then
                            xDistanceFromZeroXcoord = Math.Abs(xNextX - xListOfPointsWithRelativePeriodsArray(i).WhichRelativePeriod)
                        Else
                            xDistanceFromZeroXcoord = Math.Abs(xListOfPointsWithRelativePeriodsArray(i).WhichRelativePeriod - xPreviousX)
                        End If

                        xAngCoeffFinal = xDistanceFromZeroXcoord * xDivisionFinal
                    Else
                        xAngCoeffFinal = 0
                    End If
                    '
                    Dim yFinal As Double = xAngCoeffFinal + xMinor
                    '
                    xListOfPointsWithRelativePeriodsArray(i).y = yFinal
                    '
                End If
            Next
            '
            Dim xPreviousX_relativeperiods As Double = 0
            ' Trapezoid integration over the sorted points in period units: for each step, a
            ' rectangle under the lower height plus a triangle for the difference in height. The
            ' running area is stored on each boundary and then reset, so each boundary holds only
            ' its own period's area.
            Dim xPreviousYValue As Double = 0
            Dim xIntegratedSurface As Double = 0
            '
            Dim xSumOfIntegratedSurface As Double = 0
            For i = 0 To xListOfPointsWithRelativePeriodsArray.Length - 1
                Dim xDistanceFromPreviousX As Double = xListOfPointsWithRelativePeriodsArray(i).WhichRelativePeriod - xPreviousX_relativeperiods
                Dim xCurrentValueInsideRectangle As Double
                If xPreviousYValue < xListOfPointsWithRelativePeriodsArray(i).y Then
                    xCurrentValueInsideRectangle = xPreviousYValue
                Else
                    xCurrentValueInsideRectangle = xListOfPointsWithRelativePeriodsArray(i).y
                End If
                Dim xRectangleSurface = xDistanceFromPreviousX * xCurrentValueInsideRectangle

                Dim xDistanceToReverseTriangle As Double = Math.Abs(xPreviousYValue - xListOfPointsWithRelativePeriodsArray(i).y)
                Dim xSurfaceReverseTriangle = (xDistanceFromPreviousX * xDistanceToReverseTriangle) / 2

                ' Example: a straight rise from height 0 at 0 to height 100 at 2, over two full
                ' periods, gives the boundary at 1 a height of 50. The first period's area is 0.5
                ' * 1 * 50 = 25 and the second's is 1 * 50 + 0.5 * 1 * 50 = 75.
                xIntegratedSurface = xIntegratedSurface + xRectangleSurface + xSurfaceReverseTriangle

                xPreviousX_relativeperiods = xListOfPointsWithRelativePeriodsArray(i).WhichRelativePeriod
                xPreviousYValue = xListOfPointsWithRelativePeriodsArray(i).y
                If xListOfPointsWithRelativePeriodsArray(i).TypeOfPoint = TypeOfPoint.MonthSwitch Then
                    xListOfPointsWithRelativePeriodsArray(i).IntegratedSurface = xIntegratedSurface
                    xSumOfIntegratedSurface += xIntegratedSurface
                    xIntegratedSurface = 0
                End If
            Next
            '
            xListOfPointsWithRelativePeriods = xListOfPointsWithRelativePeriodsArray.ToList
            ' Scales the areas so their total equals the amount. In the example above, an amount
            ' of 1000 gives the periods 250 and 750.
            Dim xRatio = AmountToBeSpread / xSumOfIntegratedSurface

            Dim xPeriodIndex As Integer = 0

            ' Boundaries are visited in sorted order, so the nth boundary fills the nth period.
            For i As Integer = 0 To xListOfPointsWithRelativePeriodsArray.Length - 1
                If xListOfPointsWithRelativePeriodsArray(i).TypeOfPoint = TypeOfPoint.MonthSwitch Then
                    xOutputArray(xPeriodIndex) = xListOfPointsWithRelativePeriodsArray(i).IntegratedSurface * xRatio
                    xPeriodIndex = xPeriodIndex + 1
                End If
            Next

            '
        ElseIf xTypeOfCurve = TypeOfRepartitionCurve.RelativePercent Then
            '
            Dim xPeriodsInCurve As Integer = NumberOfPeriods
            ' Relative-percent curves: each user point starts a step whose height holds until the
            ' next user point. Each step's height is shared among the periods it overlaps, in
            ' proportion to how much of the step falls in each one. xDivisor is again the span in
            ' period units; for example, 4 periods with both parts 1 give 1 + 4 + 1 - 2 = 4.
            Dim xDivisor As Double = PartInFirstPeriod + NumberOfPeriods + PartInEndPeriod

            If PartInFirstPeriod > 0 Then
                xDivisor = xDivisor - 1
                xPeriodsInCurve = xPeriodsInCurve - 1
            End If

            If PartInEndPeriod > 0 Then
                xDivisor = xDivisor - 1
                xPeriodsInCurve = xPeriodsInCurve - 1
            End If

            Dim xListOfPointsWithRelativePeriods As New List(Of PointInfo)
            Dim ExistsPointForZero As Boolean = False
            '
            For i = 0 To 50 '1 extremo

                ' Reads the stored points the same way as the Points branch. No point is added at
                ' 100; the last step simply runs to the end of the span.
                If DataCurve(currentCurveWhichIsEligible).CurveAsPoints(i, 0) = -1 Then
                    Exit For
                End If

                Dim xPointInfo As New PointInfo

                xPointInfo.x = DataCurve(currentCurveWhichIsEligible).CurveAsPoints(i, 0)

                If xPointInfo.x = 0 Then
                    ExistsPointForZero = True
                End If

                xPointInfo.y = DataCurve(currentCurveWhichIsEligible).CurveAsPoints(i, 1)
                xPointInfo.TypeOfPoint = TypeOfPoint.UserDefined
                xPointInfo.WhichRelativePeriod = xPointInfo.x * (xDivisor / 100)

                xListOfPointsWithRelativePeriods.Add(xPointInfo)

            Next
            '
            If ExistsPointForZero = False Then
                Dim xPointInfo As New PointInfo

                xPointInfo.x = 0
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.MonthSwitch
                xPointInfo.WhichRelativePeriod = PartInFirstPeriod

                xListOfPointsWithRelativePeriods.Add(xPointInfo)

            End If

            If PartInFirstPeriod > 0 Then
                '
                Dim xPointInfo As New PointInfo

                xPointInfo.x = (PartInFirstPeriod / xDivisor) * 100
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.MonthSwitch
                xPointInfo.WhichRelativePeriod = PartInFirstPeriod
                '
                xListOfPointsWithRelativePeriods.Add(xPointInfo)
                '
            End If

            For counterPeriod As Integer = 1 To xPeriodsInCurve '2 extremo
                '
                Dim xPointInfo As New PointInfo

                xPointInfo.x = (((PartInFirstPeriod + (counterPeriod)) / xDivisor) * 100)
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.MonthSwitch
                xPointInfo.WhichRelativePeriod = PartInFirstPeriod + (counterPeriod)
                '
                xListOfPointsWithRelativePeriods.Add(xPointInfo)
                '
            Next

            If PartInEndPeriod > 0 Then
                '
                Dim xPointInfo As New PointInfo

                xPointInfo.x = 100
                xPointInfo.y = 0
                xPointInfo.TypeOfPoint = TypeOfPoint.MonthSwitch
                xPointInfo.WhichRelativePeriod = xDivisor
                '
                xListOfPointsWithRelativePeriods.Add(xPointInfo)
                '
            End If

            Dim xOrphans As New List(Of String)

            xListOfPointsWithRelativePeriods.Sort(Function(elementA, elementB) elementA.x.CompareTo(elementB.x))
            '
            Dim xListOfPointsWithRelativePeriodsArray As PointInfo() = xListOfPointsWithRelativePeriods.ToArray

            For i As Integer = 0 To xListOfPointsWithRelativePeriodsArray.Length - 1
                ' Each boundary takes the height of the last user point at or before it, which
                ' gives a step curve. A boundary before any user point gets height 0.
                If xListOfPointsWithRelativePeriodsArray(i).TypeOfPoint = TypeOfPoint.MonthSwitch Then
                    Dim xPreviousY As Double = 0
                    Dim xPreviousX As Double = 0 'In xottale scrivere il periodo
                    For j As Integer = i To 0 Step -1
                        If xListOfPointsWithRelativePeriodsArray(j).TypeOfPoint = TypeOfPoint.UserDefined Then
                            Dim xPoint As PointInfo = xListOfPointsWithRelativePeriodsArray(j)
                            xPreviousY = xListOfPointsWithRelativePeriodsArray(j).y
                            xPreviousX = xListOfPointsWithRelativePeriodsArray(j).WhichRelativePeriod
                            Exit For
                        End If
                    Next
                    Dim yFinal As Double = xPreviousY
                    xListOfPointsWithRelativePeriodsArray(i).y = yFinal

                End If
            Next
            Dim xPeriodsWithDurationsStored As Dictionary(Of Integer, InternalPeriod)
            ' xGlobalDurations lists the width in percent of each step, from one user point to the
            ' next, with the last step ending at 100. Example: user points at 0 and 40 give widths
            ' 40 and 60.
            Dim xGlobalDurations As New List(Of Double) 'xdivisor
            'fondamentale INIZIO
            Dim xPreviousX_relativeperiods As Double = 0
            Dim xInternalRectangle As InternalPeriod

            'fondamentale FINE
            For i = 0 To xListOfPointsWithRelativePeriodsArray.Length - 1
                'fondamentale INIZIO
                If xListOfPointsWithRelativePeriodsArray(i).x > 0 Then
                    If xListOfPointsWithRelativePeriodsArray(i).TypeOfPoint = TypeOfPoint.UserDefined Or (xListOfPointsWithRelativePeriodsArray(i).x = 100) Then
                        xGlobalDurations.Add(xListOfPointsWithRelativePeriodsArray(i).x - xPreviousX_relativeperiods)
                        xPreviousX_relativeperiods = xListOfPointsWithRelativePeriodsArray(i).x 'qui con i punti va integrato anche il 100 
                    End If
                End If
            Next
            'fondamentale FINE

            xPeriodsWithDurationsStored = New Dictionary(Of Integer, InternalPeriod)
            Dim xRectangleIndex As Integer = 0
            Dim xSegmentIndex As Integer = 0

            ' Cuts the axis at every point and stores each piece with the height of the point
            ' before it. A piece ending on a boundary closes that period's dictionary; a piece
            ' ending on a user point moves on to the next step.
            For i = 0 To xListOfPointsWithRelativePeriodsArray.Length - 1
                '
                If xListOfPointsWithRelativePeriodsArray(i).x > 0 Then
                    xInternalRectangle.Duration = xListOfPointsWithRelativePeriodsArray(i).x - xListOfPointsWithRelativePeriodsArray(i - 1).x
                    xInternalRectangle.ValueY = xListOfPointsWithRelativePeriodsArray(i - 1).y
                    xInternalRectangle.PeriodNumber = xSegmentIndex
                    xInternalRectangle.GlobalDuration = xGlobalDurations.Item(xSegmentIndex)
                    ' A step of zero width gives its pieces no share instead of dividing by zero.
                    If xInternalRectangle.GlobalDuration > 0 Then
                        xInternalRectangle.RelativeDuration = xInternalRectangle.Duration / xInternalRectangle.GlobalDuration
                    Else
                        xInternalRectangle.RelativeDuration = 0
                    End If
                    '
                    xPeriodsWithDurationsStored.Add(xRectangleIndex, xInternalRectangle)
                    xRectangleIndex = xRectangleIndex + 1

                    If xListOfPointsWithRelativePeriodsArray(i).TypeOfPoint = TypeOfPoint.MonthSwitch Then

                        ' The finished dictionary is handed to the boundary and a fresh one is
                        ' started, so no two periods share a dictionary.
                        xListOfPointsWithRelativePeriodsArray(i).ContentOfPeriod = xPeriodsWithDurationsStored
                        xPeriodsWithDurationsStored = New Dictionary(Of Integer, InternalPeriod)
                        xRectangleIndex = 0

                    ElseIf xListOfPointsWithRelativePeriodsArray(i).TypeOfPoint = TypeOfPoint.UserDefined Then
                        xSegmentIndex = xSegmentIndex + 1
                    End If
                    '
                End If

            Next
            '
            Dim whichPeriod As Integer = 0
            Dim sumOfIntegratedSurface As Double = 0
            ' A period's raw value is the sum, over its pieces, of the step height times the
            ' piece's share of its step. Example: 4 full periods with points (0, 40) and (40, 60)
            ' put boundaries at 25, 50, 75 and 100. Period 1 gets 40 * 25/40 = 25, period 2 gets
            ' 40 * 15/40 + 60 * 10/60 = 25, and periods 3 and 4 each get 60 * 25/60 = 25.
            For i = 0 To xListOfPointsWithRelativePeriodsArray.Length - 1
                '
                If xListOfPointsWithRelativePeriodsArray(i).x > 0 Then
                    If xListOfPointsWithRelativePeriodsArray(i).TypeOfPoint = TypeOfPoint.MonthSwitch Then
                        Dim sumOfPeriods As Double = 0

                        For x As Integer = 0 To (xListOfPointsWithRelativePeriodsArray(i).ContentOfPeriod.Count - 1)
                            sumOfPeriods += xListOfPointsWithRelativePeriodsArray(i).ContentOfPeriod(x).ValueY * xListOfPointsWithRelativePeriodsArray(i).ContentOfPeriod(x).RelativeDuration
                        Next

                        xOutputArray(whichPeriod) = sumOfPeriods
                        sumOfIntegratedSurface += sumOfPeriods
                        whichPeriod += 1
                    End If
                End If
                '
            Next
            '
            Dim constant As Double = AmountToBeSpread / sumOfIntegratedSurface
            '
            For i = 0 To xOutputArray.Length - 1
                ' Scaled so the periods add up to the amount; in the example each of the four
                ' periods gets a quarter.
                xOutputArray(i) = xOutputArray(i) * constant
            Next

            '
        ElseIf xTypeOfCurve = TypeOfRepartitionCurve.MonthlyPercent Then
            '
        ElseIf xTypeOfCurve = TypeOfRepartitionCurve.Peaks Then
            '
            'A) INPUT NEEDED FROM USER
            Dim xOccurrence As Integer = CInt(DataCurve(currentCurveWhichIsEligible).CurveAsPoints(0, 0))
            Dim xUnitOfPeriodOfOccurrence As PeakCurveUnit = PeakCurveUnit.Month
            '
            'Checkup of possible errors in input 
            Dim absentDataOccurrence As Boolean = False
            Dim noSync As Boolean = False
            '
            If CInt(xOccurrence) < 1 Or CInt(xOccurrence) > 100 Then
                absentDataOccurrence = True
            End If

            If absentDataOccurrence = False Then

                If DataCurve(currentCurveWhichIsEligible).CurveAsPoints(1, 0) < 0 OrElse DataCurve(currentCurveWhichIsEligible).CurveAsPoints(1, 0) > 7 Then
                    absentDataOccurrence = True
                End If

            End If

            '
            Dim xResetTimeFrame As Boolean = False

            If absentDataOccurrence = False Then

                Dim xPeakCurveUnit As Double = DataCurve(currentCurveWhichIsEligible).CurveAsPoints(1, 0)

                ' Codes 2 and above are month-based units, and xResetTimeFrame switches their
                ' timeline from days to months.
                Select Case xPeakCurveUnit
                    Case 0
                        xUnitOfPeriodOfOccurrence = PeakCurveUnit.Day
                    Case 1
                        xUnitOfPeriodOfOccurrence = PeakCurveUnit.Week
                    Case 2
                        xUnitOfPeriodOfOccurrence = PeakCurveUnit.Month
                        xResetTimeFrame = True
                    Case 3
                        xUnitOfPeriodOfOccurrence = PeakCurveUnit.Quarter
                        xResetTimeFrame = True
                    Case 4
                        xUnitOfPeriodOfOccurrence = PeakCurveUnit.Quadrimester
                        xResetTimeFrame = True
                    Case 5
                        xUnitOfPeriodOfOccurrence = PeakCurveUnit.Semester
                        xResetTimeFrame = True
                    Case 6
                        xUnitOfPeriodOfOccurrence = PeakCurveUnit.Year
                        xResetTimeFrame = True
                    Case 7
                        xUnitOfPeriodOfOccurrence = PeakCurveUnit.Decade
                        xResetTimeFrame = True
                End Select

                ' Any non-zero stored flag turns on noSync, which starts the first peak at step
                ' count times unit length instead of step 1.
                If (DataCurve(currentCurveWhichIsEligible).CurveAsPoints(2, 0)) Then
                    noSync = True
                End If

            End If
            '
            If absentDataOccurrence = False Then


                ' xSynch2Repete is the length of one occurrence unit in base time steps: days for
                ' Day (1) and Week (7), and months for the month-based units (Month 1, Quarter 3,
                ' Quadrimester 4, Semester 6, Year 12, Decade 120).
                Dim xShouldWeActivateRepetiteStep As Boolean = False
                Dim xSynch2Repete As Double = 0
                '
                Select Case xUnitOfPeriodOfOccurrence
                    Case PeakCurveUnit.Day
                        xSynch2Repete = 1
                    Case PeakCurveUnit.Week
                        xSynch2Repete = 7
                    Case PeakCurveUnit.Month
                        If xResetTimeFrame = False Then
                            xSynch2Repete = 30.4375
                        Else
                            xShouldWeActivateRepetiteStep = True
                            xSynch2Repete = 1
                        End If
                    Case PeakCurveUnit.Quarter
                        If xResetTimeFrame = False Then
                            xSynch2Repete = 365.25 / 4
                        Else
                            xShouldWeActivateRepetiteStep = True
                            xSynch2Repete = 3 'exceptIonally for 3 we're activating the repetitestep
                        End If
                    Case PeakCurveUnit.Quadrimester
                        If xResetTimeFrame = False Then
                            xSynch2Repete = 365.25 / 3
                        Else
                            xShouldWeActivateRepetiteStep = True
                            xSynch2Repete = 4 'exceptIonally for 4 we're activating the repetitestep
                        End If
                    Case PeakCurveUnit.Semester
                        If xResetTimeFrame = False Then
                            xSynch2Repete = 365.25 / 2
                        Else
                            xShouldWeActivateRepetiteStep = True
                            xSynch2Repete = 6 'exceptIonally for 6 we're activating the repetitestep
                        End If
                    Case PeakCurveUnit.Year
                        If xResetTimeFrame = False Then
                            xSynch2Repete = 365.25
                        Else
                            xShouldWeActivateRepetiteStep = True
                            xSynch2Repete = 12 'exceptIonally for 12 we're activating the repetitestep
                        End If
                    Case PeakCurveUnit.Decade
                        If xResetTimeFrame = False Then
                            xSynch2Repete = 365.25 * 10
                        Else
                            xShouldWeActivateRepetiteStep = True
                            xSynch2Repete = 120 'exceptIonally for 120 we're activating the repetitestep
                        End If
                End Select

                ' xRepetiteStep is how many occurrence units fit in one output period of the
                ' caller's unitOfPeriod, taking a month as 30.4375 days and a year as 365.25.
                ' Example: weekly peaks over monthly periods give 30.4375 / 7, about 4.35;
                ' quarterly peaks over yearly periods give 4.
                Dim xRepetiteStep As Double = 0

                Select Case xUnitOfPeriodOfOccurrence
                    Case PeakCurveUnit.Day
                        Select Case unitOfPeriod
                            Case PeakCurveUnit.Day
                                xRepetiteStep = 1
                            Case PeakCurveUnit.Week
                                xRepetiteStep = 7
                            Case PeakCurveUnit.Month
                                xRepetiteStep = 30.4375
                            Case PeakCurveUnit.Quarter
                                xRepetiteStep = 3 * 30.4375
                            Case PeakCurveUnit.Quadrimester
                                xRepetiteStep = 4 * 30.4375
                            Case PeakCurveUnit.Semester
                                xRepetiteStep = 6 * 30.4375
                            Case PeakCurveUnit.Year
                                xRepetiteStep = 12 * 30.4375
                            Case PeakCurveUnit.Decade
                                xRepetiteStep = 120 * 30.4375
                        End Select
                    Case PeakCurveUnit.Week
                        Select Case unitOfPeriod
                            Case PeakCurveUnit.Day
                                xRepetiteStep = 1 / 7
                            Case PeakCurveUnit.Week
                                xRepetiteStep = 1
                            Case PeakCurveUnit.Month
                                xRepetiteStep = 30.4375 / 7
                            Case PeakCurveUnit.Quarter
                                xRepetiteStep = 3 * (30.4375 / 7)
                            Case PeakCurveUnit.Quadrimester
                                xRepetiteStep = 4 * (30.4375 / 7)
                            Case PeakCurveUnit.Semester
                                xRepetiteStep = 6 * (30.4375 / 7)
                            Case PeakCurveUnit.Year
                                xRepetiteStep = 12 * (30.4375 / 7)
                            Case PeakCurveUnit.Decade
                                xRepetiteStep = 120 * (30.4375 / 7)
                        End Select
                    Case PeakCurveUnit.Month
                        Select Case unitOfPeriod
                            Case PeakCurveUnit.Day
                                xRepetiteStep = 1 / 30.4375
                            Case PeakCurveUnit.Week
                                xRepetiteStep = 7 / 30.4375
                            Case PeakCurveUnit.Month
                                xRepetiteStep = 1
                            Case PeakCurveUnit.Quarter
                                xRepetiteStep = 3
                            Case PeakCurveUnit.Quadrimester
                                xRepetiteStep = 4
                            Case PeakCurveUnit.Semester
                                xRepetiteStep = 6
                            Case PeakCurveUnit.Year
                                xRepetiteStep = 12
                            Case PeakCurveUnit.Decade
                                xRepetiteStep = 120
                        End Select
                    Case PeakCurveUnit.Quarter
                        Select Case unitOfPeriod
                            Case PeakCurveUnit.Day
                                xRepetiteStep = 1 / (365.25 / 4)
                            Case PeakCurveUnit.Week
                                xRepetiteStep = 7 / (365.25 / 4)
                            Case PeakCurveUnit.Month
                                xRepetiteStep = 1 / 3
                            Case PeakCurveUnit.Quarter
                                xRepetiteStep = 1
                            Case PeakCurveUnit.Quadrimester
                                xRepetiteStep = 4 / 3
                            Case PeakCurveUnit.Semester
                                xRepetiteStep = 2
                            Case PeakCurveUnit.Year
                                xRepetiteStep = 4
                            Case PeakCurveUnit.Decade
                                xRepetiteStep = 40
                        End Select
                    Case PeakCurveUnit.Quadrimester
                        Select Case unitOfPeriod
                            Case PeakCurveUnit.Day
                                xRepetiteStep = 1 / (365.25 / 3)
                            Case PeakCurveUnit.Week
                                xRepetiteStep = 7 / (365.25 / 3)
                            Case PeakCurveUnit.Month
                                xRepetiteStep = 1 / 4
                            Case PeakCurveUnit.Quarter
                                xRepetiteStep = 3 / 4
                            Case PeakCurveUnit.Quadrimester
                                xRepetiteStep = 1
                            Case PeakCurveUnit.Semester
                                xRepetiteStep = 1.5
                            Case PeakCurveUnit.Year
                                xRepetiteStep = 3
                            Case PeakCurveUnit.Decade
                                xRepetiteStep = 30
                        End Select
                    Case PeakCurveUnit.Semester
                        Select Case unitOfPeriod
                            Case PeakCurveUnit.Day
                                xRepetiteStep = 1 / (365.25 / 2)
                            Case PeakCurveUnit.Week
                                xRepetiteStep = 7 / (365.25 / 2)
                            Case PeakCurveUnit.Month
                                xRepetiteStep = 1 / 6
                            Case PeakCurveUnit.Quarter
                                xRepetiteStep = 1 / 2
                            Case PeakCurveUnit.Quadrimester
                                xRepetiteStep = 2 / 3
                            Case PeakCurveUnit.Semester
                                xRepetiteStep = 1
                            Case PeakCurveUnit.Year
                                xRepetiteStep = 2
                            Case PeakCurveUnit.Decade
                                xRepetiteStep = 20
                        End Select
                    Case PeakCurveUnit.Year
                        Select Case unitOfPeriod
                            Case PeakCurveUnit.Day
                                xRepetiteStep = 1 / 365.25
                            Case PeakCurveUnit.Week
                                xRepetiteStep = 7 / 365.25
                            Case PeakCurveUnit.Month
                                xRepetiteStep = 1 / 12
                            Case PeakCurveUnit.Quarter
                                xRepetiteStep = 1 / 4
                            Case PeakCurveUnit.Quadrimester
                                xRepetiteStep = 1 / 3
                            Case PeakCurveUnit.Semester
                                xRepetiteStep = 1 / 2
                            Case PeakCurveUnit.Year
                                xRepetiteStep = 1
                            Case PeakCurveUnit.Decade
                                xRepetiteStep = 10
                        End Select
                    Case PeakCurveUnit.Decade
                        Select Case unitOfPeriod
                            Case PeakCurveUnit.Day
                                xRepetiteStep = 1 / (365.25 * 10)
                            Case PeakCurveUnit.Week
                                xRepetiteStep = 7 / (365.25 * 10)
                            Case PeakCurveUnit.Month
                                xRepetiteStep = 1 / (12 * 10)
                            Case PeakCurveUnit.Quarter
                                xRepetiteStep = 1 / (4 * 10)
                            Case PeakCurveUnit.Quadrimester
                                xRepetiteStep = 1 / (3 * 10)
                            Case PeakCurveUnit.Semester
                                xRepetiteStep = 1 / (2 * 10)
                            Case PeakCurveUnit.Year
                                xRepetiteStep = 1 / 10
                            Case PeakCurveUnit.Decade
                                xRepetiteStep = 1
                        End Select
                End Select
                '
                Dim n As Integer = NumberOfPeriods
                '
                Dim xModifierForRepeatedTypesOfPeaks As Double = xRepetiteStep * xSynch2Repete
                ' The product xModifierForRepeatedTypesOfPeaks is the length of one output period
                ' in base steps, such as 30.4375 days for weekly peaks over months or 12 months
                ' for quarterly peaks over years. The timeline has two spare periods: 12 monthly
                ' periods with weekly peaks need ceil(14 * 30.4375) = 427 steps.
                Dim xNumberOfTimeSteps As Integer = CInt(Math.Ceiling((n + 2) * xModifierForRepeatedTypesOfPeaks))
                Dim xOccurrenceCount As Integer = xOccurrence
                '
                'Elaboration of the time steps, each one tagged with the period of time frame it belongs to
                Dim xListOfPeriodTimeFrameInfo As New Dictionary(Of Integer, PeakInfo)
                Dim xPeriodTimeFrameIterator As Double = 0
                Dim xStepsOfPeriodTimeFrame As Double = 0
                Dim yPeriodTimeFrameIterator As Integer = 1
                '
                For xTimeStep As Integer = 0 To xNumberOfTimeSteps + 1
                    xPeriodTimeFrameIterator += 1
                    xStepsOfPeriodTimeFrame += 1
                    Dim xPeakInfo As New PeakInfo
                    xPeakInfo.periodOfTimeFrameItBelongs = yPeriodTimeFrameIterator
                    xPeakInfo.partInPeriod = 1
                    xListOfPeriodTimeFrameInfo.Add(CInt(xPeriodTimeFrameIterator), xPeakInfo)

                    If xStepsOfPeriodTimeFrame >= xModifierForRepeatedTypesOfPeaks Then
                        yPeriodTimeFrameIterator += 1
                        xStepsOfPeriodTimeFrame = 0
                    End If

                Next
                '
                Dim startPeg As Double = 0
                Dim PartInEndPeriod2 As Double = 0
                Dim unitOfPeriodForCurveSuggested As Double = 0
                Dim endPeg As Double = 0

                ' The caller's period length in the timeline's base steps, used to place the
                ' partial first and last periods.
                Select Case unitOfPeriod
                    Case PeakCurveUnit.Day
                        unitOfPeriodForCurveSuggested = 1
                    Case PeakCurveUnit.Week
                        unitOfPeriodForCurveSuggested = 7
                    Case PeakCurveUnit.Month
                        If xShouldWeActivateRepetiteStep = False Then
                            unitOfPeriodForCurveSuggested = 30.4375
                        Else
                            unitOfPeriodForCurveSuggested = 1
                        End If
                    Case PeakCurveUnit.Quarter
                        If xShouldWeActivateRepetiteStep = False Then
                            unitOfPeriodForCurveSuggested = 365.25 / 4
                        Else
                            unitOfPeriodForCurveSuggested = 3
                        End If
                    Case PeakCurveUnit.Quadrimester
                        If xShouldWeActivateRepetiteStep = False Then
                            unitOfPeriodForCurveSuggested = 365.25 / 3
                        Else
                            unitOfPeriodForCurveSuggested = 4
                        End If
                    Case PeakCurveUnit.Semester
                        If xShouldWeActivateRepetiteStep = False Then
                            unitOfPeriodForCurveSuggested = 365.25 / 2
                        Else
                            unitOfPeriodForCurveSuggested = 6
                        End If
                    Case PeakCurveUnit.Year
                        If xShouldWeActivateRepetiteStep = False Then
                            unitOfPeriodForCurveSuggested = 365.25
                        Else
                            unitOfPeriodForCurveSuggested = 12
                        End If
                    Case PeakCurveUnit.Decade
                        If xShouldWeActivateRepetiteStep = False Then
                            unitOfPeriodForCurveSuggested = 365.25 * 10
                        Else
                            unitOfPeriodForCurveSuggested = 120
                        End If
                End Select

                ' startPeg is the covered part of the first period and endPeg the covered span,
                ' both in base steps. Example: monthly periods counted in days, 3 periods, parts
                ' 0.5 and 1 give startPeg 15.22 and endPeg 2 * 30.4375 + 15.22 = 76.09. With both
                ' parts 1, endPeg is floor(3 * 30.4375) = 91.
                If PartInFirstPeriod < 1 And PartInEndPeriod = 1 Then
                    startPeg = PartInFirstPeriod * unitOfPeriodForCurveSuggested
                    PartInEndPeriod2 = 0
                    endPeg = ((NumberOfPeriods - 1) * unitOfPeriodForCurveSuggested) + startPeg
                ElseIf PartInFirstPeriod = 1 And PartInEndPeriod < 1 Then
                    PartInEndPeriod2 = PartInEndPeriod * unitOfPeriodForCurveSuggested
                    startPeg = 0
                    endPeg = (((NumberOfPeriods - 1) * unitOfPeriodForCurveSuggested) + PartInEndPeriod2)
                ElseIf PartInFirstPeriod < 1 And PartInEndPeriod < 1 Then
                    startPeg = PartInFirstPeriod * unitOfPeriodForCurveSuggested
                    PartInEndPeriod2 = PartInEndPeriod * unitOfPeriodForCurveSuggested
                    endPeg = ((NumberOfPeriods - 2) * unitOfPeriodForCurveSuggested) + startPeg + PartInEndPeriod2
                Else
                    startPeg = 0
                    PartInEndPeriod2 = 0
                    endPeg = Math.Floor(NumberOfPeriods * unitOfPeriodForCurveSuggested)
                End If
                Dim xListOfFinalPeakinfos As New Dictionary(Of Integer, Double)
                Dim xSumOfPeaksInAPeriodTimeFrame As Double = 0
                Dim PeriodWhichIsISynchronedWithOccurence As Integer = 0
                '
                Dim xStartingPeriod As Integer = If(noSync = False, 1, xOccurrenceCount * xSynch2Repete) + If(startPeg > 0, unitOfPeriodForCurveSuggested - startPeg, 0)

                ' Walks the timeline one interval at a time, where the interval is count times
                ' unit length (14 days for every 2 weeks). The walk starts at step 1, or one
                ' interval in with noSync, moved on by the uncovered part of a partial first
                ' period, with the start rounded to Integer. The end bound adds 31 steps on day
                ' timelines and 1 on month timelines, and the walk stops at the first step past
                ' the timeline.
                For xPeriodIterator As Double = xStartingPeriod To xStartingPeriod + endPeg + If(xShouldWeActivateRepetiteStep = False, 31, 1) Step xOccurrenceCount * xSynch2Repete
                    If xListOfPeriodTimeFrameInfo.ContainsKey(xPeriodIterator) Then
                        Dim currentPeriod = xListOfPeriodTimeFrameInfo(xPeriodIterator)
                        ' When a hit lands in a new period, the total of the previous period is
                        ' stored and the count starts again.
                        If PeriodWhichIsISynchronedWithOccurence > 0 Then
                            If currentPeriod.periodOfTimeFrameItBelongs <> PeriodWhichIsISynchronedWithOccurence Then
                                xListOfFinalPeakinfos.Add(PeriodWhichIsISynchronedWithOccurence, xSumOfPeaksInAPeriodTimeFrame)
                                xSumOfPeaksInAPeriodTimeFrame = 0

                            End If

                        End If
                        xSumOfPeaksInAPeriodTimeFrame += currentPeriod.partInPeriod
                        PeriodWhichIsISynchronedWithOccurence = currentPeriod.periodOfTimeFrameItBelongs
                    Else
                        Exit For
                    End If
                Next
                ' Stores the last period reached, because the loop only closes a period when it
                ' moves on to the next one.
                If PeriodWhichIsISynchronedWithOccurence > 0 Then
                    If xListOfFinalPeakinfos.ContainsKey(PeriodWhichIsISynchronedWithOccurence) = False Then
                        xListOfFinalPeakinfos.Add(PeriodWhichIsISynchronedWithOccurence, xSumOfPeaksInAPeriodTimeFrame)
                    End If
                End If
                For i = 0 To xOutputArray.Length - 1
                    xOutputArray(i) = 0
                Next
                ' Periods past the requested count, which come from the spare timeline, are
                ' dropped. Example: peaks every 2 weeks over 3 full monthly periods hit steps 1,
                ' 15, 29, 43, 57, 71, 85, 99 and 113. That gives counts 3, 2, 2 and 2; the fourth
                ' period is dropped, and an amount of 700 becomes 300, 200 and 200.
                For Each xKeyValuePairForAbsurdCases In xListOfFinalPeakinfos
                    If (xKeyValuePairForAbsurdCases.Key - 1) <= xOutputArray.Length - 1 Then
                        xOutputArray(xKeyValuePairForAbsurdCases.Key - 1) = xKeyValuePairForAbsurdCases.Value
                    End If
                Next
                Dim finalSum As Double = 0
                For i = 0 To xOutputArray.Length - 1
                    finalSum += xOutputArray(i)
                Next
                ' When no peak falls inside the requested periods, the whole amount goes to the
                ' first period.
                If finalSum > 0 Then
                    Dim c_multiplier As Double = AmountToBeSpread / finalSum
                    '
                    For i = 0 To xOutputArray.Length - 1
                        xOutputArray(i) = xOutputArray(i) * c_multiplier
                    Next
                    '
                Else '
                    xOutputArray(0) = AmountToBeSpread
                End If
            Else
                ' Absent or out-of-range peak settings: the whole amount lands in the first period
                ' and the others stay 0.
                xOutputArray(0) = AmountToBeSpread
                For i = 1 To NumberOfPeriods - 1
                    xOutputArray(i) = 0
                Next
            End If

        Else

            ' Graphic curves, and any mode not handled above: the 550-byte profile is cut into
            ' back-to-back slices, one per period. Slices are sized like the linear weights and
            ' scaled to 550 bytes, and each period gets the sum of its slice, rescaled to the
            ' amount.
            Dim arrnumbflg2(NumberOfPeriods - 1) As Double

            arrnumbflg2(0) = PartInFirstPeriod * 100
            arrnumbflg2(NumberOfPeriods - 1) = PartInEndPeriod * 100

            For i = 1 To NumberOfPeriods - 2
                arrnumbflg2(i) = 100
            Next

            Dim sumarrnumbflg2 As Double = 0

            For i = 0 To NumberOfPeriods - 1
                sumarrnumbflg2 = sumarrnumbflg2 + arrnumbflg2(i)
            Next


            If sumarrnumbflg2 <> 0 Then


                ' Example: 3 full periods weigh 100 each, which scales to 183.33 bytes per period.
                Dim c_multiplier As Double = 550 / sumarrnumbflg2

                For i = 0 To NumberOfPeriods - 1
                    arrnumbflg2(i) = arrnumbflg2(i) * c_multiplier
                Next

            Else
                arrnumbflg2(0) = AmountToBeSpread
                For i = 1 To NumberOfPeriods - 1
                    arrnumbflg2(i) = 0
                Next

            End If

            Dim ContatoreByte As Integer = 0

            For i = 0 To NumberOfPeriods - 1
                xOutputArray(i) = 0

                Dim SommaByte As Double = 0


                ' Each period covers CInt(width) bytes starting where the previous one ended, and
                ' the last period takes everything up to byte 549 to absorb rounding. With 183.33
                ' bytes the slices are 0-182, 183-365 and 366-549.
                For j = ContatoreByte To If(i = NumberOfPeriods - 1, 549, ContatoreByte + CInt(arrnumbflg2(i)) - 1)

                    ' Keeps reads inside the 550 entries when rounded widths run past the end.
                    If j >= 0 And j <= 549 Then
                        SommaByte = SommaByte + DataCurve(currentCurveWhichIsEligible).CurveData(j)
                    End If
                Next

                ContatoreByte = ContatoreByte + CInt(arrnumbflg2(i))

                xOutputArray(i) = SommaByte

            Next

            Dim finalsumarray As Double = 0

            For i = 0 To NumberOfPeriods - 1
                finalsumarray = finalsumarray + xOutputArray(i)
            Next

            ' Scaled to the amount. If every slice sums to 0, everything goes to the first period.
            If finalsumarray <> 0 Then
                Dim c_multiplier As Double = AmountToBeSpread / finalsumarray
                '
                For i = 0 To NumberOfPeriods - 1
                    xOutputArray(i) = xOutputArray(i) * c_multiplier
                Next
                '
            Else '
                xOutputArray(0) = AmountToBeSpread
                For i = 1 To NumberOfPeriods - 1
                    xOutputArray(i) = 0
                Next
            End If

        End If

        Return xOutputArray

    End Function

    ''' <summary>
    ''' Builds a small preview form for the curve whose mnemonic matches exactly, so system curves
    ''' need their leading backslash here. Returns Nothing when no curve matches.
    ''' </summary>
    Public Function GetTinyImageForm(ByVal estimate As Estimate, ByVal Mnemonic As String) As TinyCurve

        EnsureRepartitionCurvesAreLoaded(estimate)

        Dim pippo As New TinyCurve

        Dim t As Integer = 0

        For i = 0 To DataCurve.Length - 1

            If DataCurve(i).CurveMnemonic = Mnemonic Then

                ' Samples every third byte, which gives 184 samples from 0 to 549, each one x
                ' position. A byte is divided by 3.25, rounded, raised by 1 and clamped to 0..47,
                ' then flipped as 47 - v because screen y grows downward. Example: byte 141 gives
                ' v 44 and y 3.
                For j As Integer = 0 To 549 Step 3

                    Dim v As Integer = CInt(DataCurve(i).CurveData(j) / 3.25)

                    v = v + 1
                    If v < 0 Then v = 0
                    If v > 47 Then v = 47
                    pippo.pts(t) = New Drawing.Point(t, 47 - v)
                    t = t + 1
                Next

                ' The style text is CURVE or LINE, following the CurveType set by LoadCurves.
                If DataCurve(i).CurveType = TypeOfCurve.Curve Then
                    pippo.typeofgraphic = "CURVE"
                Else
                    pippo.typeofgraphic = "LINE"
                End If

                pippo.KindOfCurve = DataCurve(i).CurveMode

                ' Only Peaks curves pass their count-and-unit text; every other kind passes an
                ' empty string.
                If DataCurve(i).CurveMode = TypeOfRepartitionCurve.Peaks Then
                    pippo.textForTinyPicCurve = DataCurve(i).CurveAddedText
                Else
                    pippo.textForTinyPicCurve = ""
                End If

                ' Forces the picture box to repaint now that the points, style, kind and text are
                ' set.
                pippo.PictureBox1.Refresh()
                pippo.Label1.Text = DataCurve(i).CurveFullName

                Return pippo

            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Lists the names of all loaded curves, system ones with their backslash, sorted by the list's
    ''' default string comparison.
    ''' </summary>
    Public Function GetMnemonicsOfCurves(ByVal estimate As Estimate) As List(Of String)

        Dim mnemos As New List(Of String)

        EnsureRepartitionCurvesAreLoaded(estimate)

        For Each xCurve In DataCurve
            'Skipping custom curve filled per default in list
            If xCurve.CurveMnemonic <> "" Then
                mnemos.Add(xCurve.CurveMnemonic)
            End If
        Next

        mnemos.Sort()

        Return mnemos

    End Function

End Class
End Namespace
