' Manages columns whose values are stored in DataBoQFreeCols, generates the next label for a new
' task under configurable numbering rules, seeds the default Minutes rows of a task, and switches
' on the WBS feature in the estimate's SQLite database. The column operations filter
' DataBoQFreeCols through the BoQ rows of the current progress statement, and a rename also
' rewrites the matching user profile entry. Label generation starts in GetNewLabel. With a task
' index and numbering rules, it passes the level's variable part, found by GetLabelIsPossible, to
' GetNewLabel2, which steps it as a Roman, decimal or letter value. Otherwise it steps the
' trailing letter or digit run itself, using GetNextLabelRun for runs of several characters.
' Writes set mustrecord or MustBeSaved.
Imports System.Data.SQLite
Imports QDAPI.Qdv.Common

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "WBS Feature"

    ''' <summary>
    ''' Returns False for the fixed built-in WBS columns and HAS_REFERENCE_IN_BOQ, for a minute
    ''' column whose AllowEntryDef carries the DoNotAllowLabeling bit, and for _Document and
    ''' _Workbook; any other ID, including one unknown to VarColsMinutes, gives True.
    ''' </summary>
    Public Function IsFreeWbsColumn(ColumnID As String) As Boolean
        Select Case ColumnID
            Case "WBS_Description", "WBS_Guid", "WBS_HexIndex", "WBS_Incidence", "WBS_InternalQuantity",
                 "WBS_InternalQuantityOptions", "WBS_InternalQuantityOptionsTotal", "WBS_InternalQuantityTotal",
                 "WBS_IsAMinute", "WBS_ByTotal", "WBS_IsOption", "WBS_Item", "WBS_Level", "WBS_MergingDate",
                 "WBS_Owner", "WBS_Quantity", "WBS_SellingPriceBeforeCoeffPerUnit", "HAS_REFERENCE_IN_BOQ"
                Return False
            Case Else
                If VarColsMinutes.ContainsKey(ColumnID) Then
                    If (VarColsMinutes(ColumnID).AllowEntryDef And ColAllowEntry.DoNotAllowLabeling) <> 0 Then
                        Return False
                    End If
                End If
                If ColumnID = "_Document" OrElse ColumnID = "_Workbook" Then
                    Return False
                End If
        End Select
        Return True
    End Function

    Public Sub RemoveFreeWbsColumnValues(ColumnID As String)
        ' Only the column's values on BoQ rows of the current progress statement are deleted;
        ' values held for other progress statements stay. The column ID is bound as a parameter,
        ' while the progress statement number is concatenated into the text.
        Dim TheCommand As New SQLiteCommand("Delete From DataBoQFreeCols Where ColumnID = @ColumnID AND IDInBoQ IN " &
                                      "(Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & ")", EstimateConnection)
        TheCommand.Parameters.AddWithValue("@ColumnID", ColumnID)
        TheCommand.ExecuteNonQuery()
        mustrecord = True
    End Sub

    Public Function CheckIfExistsFreeWbsColumnValues(ColumnID As String) As Boolean
        Dim TheCommand As New SQLiteCommand("Select Count(*) From DataBoQFreeCols Where ColumnID = @ColumnID AND IDInBoQ IN " &
                                      "(Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & ")", EstimateConnection)
        TheCommand.Parameters.AddWithValue("@ColumnID", ColumnID)
        Dim res = TheCommand.ExecuteScalar
        ' Count(*) always returns a row, but the result is still checked for Nothing and DBNull
        ' before it is converted.
        If res IsNot Nothing AndAlso Not IsDBNull(res) AndAlso CInt(res) > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Sub ChangeFreeWbsColumnID(OldColumnID As String, NewColumnID As String)
        ' Renames the column only on the current progress statement's BoQ rows, using the same
        ' subquery as the delete and the count above.
        Dim TheCommand As New SQLiteCommand("Update DataBoQFreeCols Set ColumnID = @NewColumnID Where ColumnID = @OldColumnID AND IDInBoQ IN " &
                                      "(Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & ")", EstimateConnection)
        TheCommand.Parameters.AddWithValue("@NewColumnID", NewColumnID)
        TheCommand.Parameters.AddWithValue("@OldColumnID", OldColumnID)
        TheCommand.ExecuteNonQuery()

        ' The user column profile for tab B still names the old ID, so it is renamed too, with
        ' ColumnID2 fixed to "User".
        UpdateWbsColumnProfileWithNewMnemonic(OldColumnID, NewColumnID, "User")

        mustrecord = True
    End Sub

    Friend Sub UpdateWbsColumnProfileWithNewMnemonic(oldMnemonic As String, newMnemonic As String,
                                                            columnId2 As String)
        Dim theCommand As New SQLiteCommand("", EstimateConnection)
        ' Only entries on tab 'B' whose ColumnID2 equals columnId2 are rewritten; matching rows on
        ' other tabs keep the old mnemonic.
        theCommand.CommandText = "Update UserProfileCols set ColumnID1 = @NewMnemonic Where ColumnID1 = @OldMnemonic AND TabID = 'B' AND ColumnID2 = @ColumnId2"
        theCommand.Parameters.AddWithValue("@NewMnemonic", newMnemonic)
        theCommand.Parameters.AddWithValue("@OldMnemonic", oldMnemonic)
        theCommand.Parameters.AddWithValue("@ColumnId2", columnId2)
        theCommand.ExecuteNonQuery
        ' Unlike the other writers here, this one sets MustBeSaved rather than mustrecord.
        MustBeSaved = True
    End Sub

    ''' <summary>
    ''' Computes a new task's label from the given label. On the rule-based path, level is
    ''' GetLevel(NewTaskIndex) - 1, and level - 1 is the index passed into NumberingArray. If the
    ''' label's tail does not fit the rule, control falls back to plain stepping of its last
    ''' alphanumeric run.
    ''' </summary>
    Private Function GetNewLabel(Label As String, CreatingSubTask As Boolean,
                                 Optional NewTaskIndex As String = "", Optional NumberingRulesArray As NumberingRules = Nothing) As String

        Dim TheLabel As String
        ' Both a task index and numbering rules are needed for the rule-based path; an empty index
        ' or Nothing goes straight to the generic stepping.
        If NewTaskIndex <> "" And Not IsNothing(NumberingRulesArray) Then
            Dim LabelPrefix As String = ""
            Dim levelOfTheTaskToCreate As Integer = GetLevel(NewTaskIndex) - 1
            If CreatingSubTask Then
                ' A sub-task starts with an empty variable part, and GetNewLabel2 appends the
                ' level's separator and first value to Label.
                Return GetNewLabel2(Label, LabelPrefix, levelOfTheTaskToCreate - 1, NumberingRulesArray, CreatingSubTask)
            Else
                If Label <> "" Then
                    LabelPrefix = GetLabelIsPossible(Label, levelOfTheTaskToCreate - 1, NumberingRulesArray)
                End If
                ' An empty prefix from a non-empty label means its tail does not match the level's
                ' rule, so control falls through to the generic stepping below.
                If LabelPrefix <> "" Or Label = "" Then
                    Return GetNewLabel2(Label, LabelPrefix, levelOfTheTaskToCreate - 1, NumberingRulesArray, CreatingSubTask)
                End If
            End If

        End If
        ' An empty label gives the first value: "1", or "A" or "a" when the level's rule is
        ' alphanumeric in upper or lower case.
        If Trim(Label) = "" Then
            If NumberingRulesArray Is Nothing Then
                TheLabel = "1"
            Else
                Dim L As Integer = GetLevel(NewTaskIndex) - 1
                If NumberingRulesArray.NumberingArray(L).Alphanumeric = False Then
                    TheLabel = "1"
                ElseIf NumberingRulesArray.NumberingArray(L).LowerCasing = False Then
                    TheLabel = "A"
                Else TheLabel = "a"
                End If
            End If
            Return TheLabel
        ElseIf CreatingSubTask Then
            ' Without rules, a sub-task label is the parent label plus ".1", so "2.3" gives
            ' "2.3.1"; with rules, only the level separator and first value are returned.
            If NumberingRulesArray Is Nothing Then
                TheLabel = Trim(Label) & ".1"
            Else
                Dim L As Integer = GetLevel(NewTaskIndex) - 1
                If NumberingRulesArray.NumberingArray(L).Alphanumeric = False Then
                    TheLabel = NumberingRulesArray.NumberingArray(L).Separator & "1"
                ElseIf NumberingRulesArray.NumberingArray(L).LowerCasing = False Then
                    TheLabel = NumberingRulesArray.NumberingArray(L).Separator & "A"
                Else TheLabel = NumberingRulesArray.NumberingArray(L).Separator & "a"
                End If
            End If
            Return TheLabel
        End If
        ' Walks left from the end while characters are ASCII digits or letters. c ends on the last
        ' other character, or on 0 when the whole label is alphanumeric; for "1.2.9", c stops at
        ' 4, the second dot.
        Dim c As Integer = 0
        c = Len(Label)
        While c >= 1
            Dim PosAscii As Integer = Asc(Mid(Label, c, 1))
            If PosAscii < 48 OrElse PosAscii > 57 Then
                If PosAscii < 65 OrElse PosAscii > 90 Then
                    If PosAscii < 97 OrElse PosAscii > 122 Then
                        Exit While
                    End If
                End If
            End If
            c -= 1
        End While
        Dim theLast As String = ""
        Dim Prefix As String = ""
        If c > 0 Then
            ' The run after c becomes theLast, and everything up to and including the separator
            ' stays as Prefix, so "1.2.9" splits into "1.2." and "9".
            theLast = Trim(Mid(Label & Space(MaxViews), c + 1, MaxViews))
            Prefix = Left(Label, c)
        Else
            theLast = Trim(Label)
            Prefix = ""
        End If
        ' A label that ends in a separator has no run; treating it as "0" makes the result end in
        ' "1", so "A." gives "A.1".
        If theLast = "" Then
            theLast = "0"
        End If
        Dim TheInt As Integer
        Try
            ' The implicit conversion throws for a run that is not a number, which sends letter
            ' runs to the Catch. A numeric run is incremented and written without leading zeros,
            ' so "1.2.09" gives "1.2.10".
            TheInt = theLast
            Dim TheNumber As String = Format(theLast + 1, "0")
            Return Prefix & TheNumber
        Catch ex As Exception
            ' A run of several characters that holds a letter is stepped as a whole: "AB" gives
            ' "AC", "AZ" gives "BA", and "A9" gives "A10". A single letter gives the next one, and
            ' "Z" gives "AA".
            If Len(theLast) > 1 AndAlso theLast Like "*[A-Za-z]*" Then Return Prefix & GetNextLabelRun(theLast)
            ' Runs not handled above land here. A letter moves to the next one in its case, and
            ' "Z" and "z" wrap to a doubled first letter; any other character restarts at "1"
            ' after the prefix.
            Dim theNextLetter As String = Right(theLast, 1)
            Dim TheInt1 As Integer = 0
            Dim ThenewVal As String = ""
            Select Case theNextLetter
                Case "A" To "Z"
                    TheInt1 = Asc(theNextLetter) + 1
                    If TheInt1 > Asc("Z") Then
                        ThenewVal = "AA"
                    Else
                        ThenewVal = CStr(Chr(TheInt1))
                    End If
                    Return Prefix & ThenewVal
                Case "a" To "z"
                    TheInt1 = Asc(theNextLetter) + 1
                    If TheInt1 > Asc("z") Then
                        ThenewVal = "aa"
                    Else
                        ThenewVal = CStr(Chr(TheInt1))
                    End If
                    Return Prefix & ThenewVal
                Case Else
                    Return Prefix & "1"
            End Select
        End Try
    End Function

    ''' <summary>
    ''' Steps a run of ASCII letters and digits from its right end. Trailing digits are stepped as a
    ''' number and letters carry within their case.
    ''' </summary>
    Private Function GetNextLabelRun(Run As String) As String
        ' Counts back over trailing digits; d ends as the length of the part before them.
        Dim d As Integer = Run.Length
        While d >= 1 AndAlso Char.IsDigit(Run(d - 1))
            d -= 1
        End While
        ' Trailing digits are stepped as a decimal number and padded to their old width, so "A09"
        ' gives "A10" and "B99" gives "B100".
        If d < Run.Length Then
            Dim Digits As String = Run.Substring(d)
            Return Run.Substring(0, d) & (Decimal.Parse(Digits) + 1).ToString("0").PadLeft(Digits.Length, "0"c)
        End If
        ' With no trailing digits, d is the full length, which is at least 1 because the only
        ' caller passes two or more characters.
        Dim Head As String = Run.Substring(0, d - 1)
        Dim LastChar As Char = Run(d - 1)
        ' A final Z or z wraps to A or a and carries into the head by recursion: "AZ" gives "BA",
        ' "ZZ" gives "AAA", and a head ending in a digit is stepped as a number, so "9Z" gives
        ' "10A".
        If LastChar = "Z"c OrElse LastChar = "z"c Then
            Dim First As String = If(LastChar = "Z"c, "A", "a")
            Return If(Head = "", First & First, GetNextLabelRun(Head) & First)
        End If
        ' Any other character moves to the next code point, so "Ab" gives "Ac".
        Return Head & ChrW(AscW(LastChar) + 1)
    End Function

    ''' <summary>
    ''' Returns the variable part at the end of TextComplet for the rule at TheLevel, or an empty
    ''' string when it fails the rule's type check. It finds the last NB_start separator and checks
    ''' the text after it from the right. With separator ".", variable "1" and a numeric rule,
    ''' "2.14" gives "14".
    ''' </summary>
    Private Function GetLabelIsPossible(TextComplet As String, TheLevel As Integer, Rules As NumberingRules) As String
        Dim TypeOfNB As String
        Dim Debut, Pos1 As Integer
        Dim TheChar As String
        Dim NB_Roman As String = "IVXLCDM"
        Dim NB_Numeric As String = "0123456789"

        Dim current As Integer = TheLevel
        TypeOfNB = Rules.NumberingArray(current).NB_Variable
        Dim Start As String = Rules.NumberingArray(current).NB_start
        ' Cutting NB_Variable's length off the end means a separator is only found where at least
        ' that many characters follow it.
        Dim temp As String = Left(TextComplet, Math.Max(0, Len(TextComplet) - Len(TypeOfNB)))
        ' Scanning j downward stops at the first hit from the right, so Pos1 is the last
        ' occurrence of the separator; for "2.14" it is 2.
        For j As Integer = Len(TextComplet) To 1 Step -1
            Pos1 = InStr(j, temp, Start)
            If Pos1 > 0 Then Exit For
        Next
        If Pos1 < 2 And Start.Length > 0 Then
            Debut = -1
        Else
            ' temp becomes the text after the separator's first character; for "2.14" that is
            ' "14".
            temp = Mid(TextComplet, Pos1 + 1)
        End If
        ' With no separator configured, the whole label is checked.
        If Start.Length = 0 Then temp = TextComplet
        ' For Roman and numeric rules the scan stops at the first character that does not match,
        ' so every character of temp is checked.
        For Toto As Integer = Len(temp) To 1 Step -1
            TheChar = Mid(temp, Toto, 1)
            Dim i As Integer = Asc(TheChar)
            If Rules.NumberingArray(current).NB_Type = NumberingRules.Type_NB.NB_Roman Then
                Debut = TheChar.ToString().IndexOfAny(NB_Roman.ToCharArray())
            ElseIf Rules.NumberingArray(current).NB_Type = NumberingRules.Type_NB.NB_Numeric Then
                Debut = TheChar.ToString().IndexOfAny(NB_Numeric.ToCharArray())
            ElseIf Rules.NumberingArray(current).NB_Type = NumberingRules.Type_NB.NB_Text Then
                ' A text rule keeps scanning over ASCII letters. At the first other character it
                ' returns at once the last Len(TextComplet) - Toto characters of the full label,
                ' which skips the check after the loop.
                If i >= 65 And i < 91 Then
                    Debut = 0
                ElseIf i >= 97 And i < 123 Then
                    Debut = 0
                Else
                    Debut = -1
                    Return Right(TextComplet, Len(TextComplet) - Toto)
                End If
            End If
            If Debut = -1 Then Exit For
        Next

        ' A Roman or numeric scan that met a non-matching character leaves Debut at -1, and the
        ' empty result makes GetNewLabel fall back to generic stepping.
        If Debut = -1 Then
            Return ""
        End If
        Return temp
    End Function

    ''' <summary>
    ''' Builds the next label from the full label and its variable part for the rule at Thelevel. It
    ''' cuts the separator plus the old variable off the end, steps the variable by NB_Pas in the
    ''' rule's type, and appends NB_start and the new value. With separator ".", step 1 and a
    ''' numeric rule, "2.14" and "14" give "2.15".
    ''' </summary>
    Private Function GetNewLabel2(TextComplet As String, CurrentText As String, Thelevel As Integer, Rules As NumberingRules, CreatingSubTask As Boolean) As String
        Dim DecVal As Integer
        Dim FormatLen As Integer

        Dim cur As Integer = Thelevel
        Dim NB_Var As String = Rules.NumberingArray(cur).NB_Variable
        Dim Pas As Integer
        Dim NewValue As String
        Dim result As String
        Dim NewValue2 As String
        Dim UpperCase As Boolean = Rules.NumberingArray(cur).NB_Ucase
        Dim VariableLen As Integer
        Dim Chaine_Len As Integer = Rules.NumberingArray(cur).NB_start.Length

        result = TextComplet
        Pas = Rules.NumberingArray(cur).NB_Pas

        'La cellule étant vide, on va créer le niveau immédiatement inférieur.
        If CreatingSubTask Or TextComplet = "" Then
            CurrentText = Rules.NumberingArray(cur).NB_Variable
            TextComplet = result & Rules.NumberingArray(cur).NB_start & CurrentText
            Pas = 0
        End If
        Select Case Rules.NumberingArray(cur).NB_Type
            Case NumberingRules.Type_NB.NB_Roman
                VariableLen = CurrentText.Trim.Length
                ' A character outside IVXLCDM makes RomanToDecimal return 0, so only the step is
                ' converted; a step of 1 gives "I".
                DecVal = RomanToDecimal(CurrentText)
                DecVal += Pas
                NewValue = DecimalToRoman(DecVal)
                ' When the label is shorter than separator plus variable, result keeps its earlier
                ' value as the base.
                If TextComplet <> "" And Len(TextComplet) - Chaine_Len - VariableLen >= 0 Then result = Left(TextComplet, Len(TextComplet) - Chaine_Len - VariableLen)
                result = result & Rules.NumberingArray(cur).NB_start & NewValue
            Case NumberingRules.Type_NB.NB_Numeric
                VariableLen = CurrentText.Trim.Length
                DecVal = Val(CurrentText)
                DecVal += Pas
                ' A template starting with "0" fixes the width: with "001", 9 stepped by 1 gives
                ' "010", and VariableLen is raised to that width when the current part is shorter.
                If Rules.NumberingArray(cur).NB_Variable.StartsWith("0") Then
                    FormatLen = Rules.NumberingArray(cur).NB_Variable.Length
                    NewValue = DecVal.ToString("D" & Trim(Str(FormatLen)))
                    If FormatLen > VariableLen Then VariableLen = FormatLen
                Else
                    NewValue = Trim(Str(DecVal))
                    ' Without zero padding, a result of 0 is left out, so only the separator is
                    ' appended.
                    If NewValue = "0" Then NewValue = ""
                End If
                If TextComplet <> "" And Len(TextComplet) - Chaine_Len - VariableLen >= 0 Then result = Left(TextComplet, Len(TextComplet) - Chaine_Len - VariableLen)
                result = result & Rules.NumberingArray(cur).NB_start & NewValue
            Case NumberingRules.Type_NB.NB_Text
                'Accepter que 6 caractères.
                CurrentText = Right(CurrentText.Trim(), 6)
                ' VariableLen is taken after the six-character cut, so only that tail is removed
                ' from the label before the new letters are appended.
                VariableLen = CurrentText.Trim.Length
                ' The letters are upper-cased, turned into a number by GetColumnAsNumber, stepped,
                ' and turned back by GetColumnAsLetters; the result is lower-cased unless NB_Ucase
                ' is set.
                DecVal = GetColumnAsNumber(UCase(CurrentText))
                DecVal += Pas
                NewValue2 = GetColumnAsLetters(DecVal)
                If Not UpperCase Then
                    NewValue2 = NewValue2.ToLower
                End If
                If TextComplet <> "" And Len(TextComplet) - Chaine_Len - VariableLen >= 0 Then result = Left(TextComplet, Len(TextComplet) - Chaine_Len - VariableLen)
                result = result & Rules.NumberingArray(cur).NB_start & NewValue2
        End Select

        ' Only the last 25 characters are kept, so the start of a longer label is dropped.
        Return If(result.Length > 25, result.Substring(result.Length - 25, 25), result)
    End Function

    ' Method to convert a Decimal number to Roman numerals.
    ' Keep in mind that due to the numerals structure, there is no zero in roman numerals.
    ' Thus, the 0 parameter will return an empty string as well.
    Private Function DecimalToRoman(ByVal Value As Integer) As String
        ' Greedy conversion: each pass of the While appends the largest numeral whose value still
        ' fits and subtracts it, so 1994 becomes M, CM, XC, IV, giving "MCMXCIV". A negative value
        ' never enters the loop and also gives an empty string.
        Dim GandaNumeral() As String = New String() {"M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I"}
        Dim GandaDec() As Integer = New Integer() {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
        Dim thouPart As Integer
        Dim i As Integer
        Dim Gj As Integer
        Dim result As String
        result = ""

        'On traite le cas ou value=0
        If Value = 0 Then
            Return ""
        End If
        i = Value

        While i > 0
            For Gj = 0 To 12
                thouPart = GandaDec((Gj))
                If i \ thouPart >= 1 Then
                    result = result & GandaNumeral((Gj))
                    i = i - thouPart
                    Exit For
                End If
            Next
        End While
        ' Return our string, of course.
        Return result
    End Function

    ''' <summary>
    ''' Reads right to left, adding each numeral's value. V or X preceded by I, L or C preceded by
    ''' X, and D or M preceded by C subtract the smaller numeral and skip it: "XIV" gives 5 - 1 = 4,
    ''' then X makes 14. Any other character, including lower case, gives 0, and a null or empty
    ''' string returns the Integer default 0.
    ''' </summary>
    Private Function RomanToDecimal(ByVal valeur As String) As Integer

        If Not String.IsNullOrEmpty(valeur) Then
            Dim Dernier As Integer
            Dim Actuel As Integer
            Dim Resultat As Integer
            Dim ValLoop As Integer
            Dim testnegatif As Integer

            For ValLoop = valeur.Length - 1 To 0 Step -1
                testnegatif = 0
                Select Case valeur.Substring(ValLoop, 1)
                    Case "I"
                        Actuel = 1
                    Case "V"
                        Actuel = 5
                        If ValLoop > 0 AndAlso valeur.Substring(ValLoop - 1, 1) = "I" Then
                            testnegatif = 1
                        End If
                    Case "X"
                        Actuel = 10
                        If ValLoop > 0 AndAlso valeur.Substring(ValLoop - 1, 1) = "I" Then
                            testnegatif = 1
                        End If
                    Case "L"
                        Actuel = 50
                        If ValLoop > 0 AndAlso valeur.Substring(ValLoop - 1, 1) = "X" Then
                            testnegatif = 10
                        End If
                    Case "C"
                        Actuel = 100
                        If ValLoop > 0 AndAlso valeur.Substring(ValLoop - 1, 1) = "X" Then
                            testnegatif = 10
                        End If
                    Case "D"
                        Actuel = 500
                        If ValLoop > 0 AndAlso valeur.Substring(ValLoop - 1, 1) = "C" Then
                            testnegatif = 100
                        End If
                    Case "M"
                        Actuel = 1000
                        If ValLoop > 0 AndAlso valeur.Substring(ValLoop - 1, 1) = "C" Then
                            testnegatif = 100
                        End If
                    Case Else
                        Return 0
                End Select
                Resultat += Actuel
                If testnegatif <> 0 Then
                    Resultat -= testnegatif
                    ' Changing the loop variable inside the For skips the numeral just subtracted.
                    ValLoop -= 1
                End If
            Next
            Return Resultat
        End If
    End Function

#End Region

    ''' <summary>
    ''' Makes sure a task in the current progress statement has its header row (LineNumber 0,
    ''' described as TASK HEADER) and its first line (LineNumber 1) in Minutes. The first line is
    ''' flagged DataIsWrong and gets quantity 1 or 0 from the DefaultQtyIs1 setting.
    ''' </summary>
    Public Sub CheckAndCreateDefaultRows(TaskIndex As String)
        Dim IsAnEmptyQuantity As Integer = If(MyAPI.CommonSettings.DefaultQtyIs1, 1, 0)
        Dim QMinutes As SQLiteCommand = GetNewCommand()
        Dim Mycount As Integer
        ' Single quotes are doubled because the task index is spliced into the SQL text.
        Dim SafeTaskIndex As String = Replace(TaskIndex, "'", "''")

        Mycount = GetCount("FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") &
                                    " AND TaskIndex = '" & SafeTaskIndex & "' AND LineNumber < 2")
        If Mycount = 2 Then
            'Ne rien faire
        ElseIf Mycount <= 0 Then
            ' HEX(RANDOMBLOB(16)) gives each new row a 32-character hexadecimal Guid.
            SQLiteExecNonQuery("INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, SellingDataIsWrong, Description, ProgressStatementItBelongs) VALUES " &
                      "(HEX(RANDOMBLOB(16)),'" & SafeTaskIndex & "', 0, 0, 0, 'TASK HEADER', " & TheCurrentProgressStatement & ")", QMinutes)
            SQLiteExecNonQuery("INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, SellingDataIsWrong, ProgressStatementItBelongs, Quantity) VALUES " &
                      "(HEX(RANDOMBLOB(16)),'" & SafeTaskIndex & "', 1, 1, 0, " & TheCurrentProgressStatement & ", " & IsAnEmptyQuantity & ")", QMinutes)
        Else
            Mycount = GetCount("FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") &
                                               " AND TaskIndex = '" & SafeTaskIndex & "' AND LineNumber = 0")
            If Mycount <= 0 Then
                SQLiteExecNonQuery("INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, SellingDataIsWrong, Description, ProgressStatementItBelongs) VALUES " &
                      "(HEX(RANDOMBLOB(16)),'" & SafeTaskIndex & "', 0, 0, 0, 'TASK HEADER', " & TheCurrentProgressStatement & ")", QMinutes)
            Else
                SQLiteExecNonQuery("INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, SellingDataIsWrong, ProgressStatementItBelongs, Quantity) VALUES " &
                      "(HEX(RANDOMBLOB(16)),'" & SafeTaskIndex & "', 1, 1, 0, " & TheCurrentProgressStatement & ", " & IsAnEmptyQuantity & ")", QMinutes)
            End If
        End If
        QMinutes.Dispose()
    End Sub

    ''' <summary>
    ''' Maps each BoQHexIndex starting with "001" to its BoQGuid for the given progress statement, 0
    ''' by default. It returns Nothing rather than an empty dictionary when no row matches, and
    ''' Dictionary.Add throws if two rows share a hex index.
    ''' </summary>
    Public Function GetWBSGUIDsAndHexIndexes(Optional version As Integer = 0) As Dictionary(Of String, String)
        Dim Reader As SQLiteDataReader
        Dim TheCommand As New SQLiteCommand("", EstimateConnection)
        Dim WBSItemsReturned As New Dictionary(Of String, String)

        Reader = GetReader("Select BoQGuid, BOQHexIndex From BoQ Where ProgressStatementItBelongs = " & version & " AND BoQHexIndex LIKE '001%'")
        If Not Reader.HasRows Then
            Reader.Close()
            Return Nothing
        End If
        While (Reader.Read())
            Dim interfaceCode As String = Reader.GetString(Reader.GetOrdinal("BOQGuid"))
            Dim itemIndex As String = Reader.GetString(Reader.GetOrdinal("BOQHexIndex"))
            WBSItemsReturned.Add(itemIndex, interfaceCode)
        End While
        Reader.Close()
        Return WBSItemsReturned
    End Function

    ''' <summary>
    ''' Turns the WBS feature on: it stores the flag, copies the default WBS formatting into the bid
    ''' bulletin section, and recreates an empty WBS table.
    ''' </summary>
    Public Sub CreateWBSFeature()
        WBSFeature1 = True
        ' AllowWritingPrivateVariables is raised only around the SetInformation call. CInt(True)
        ' is -1 in Visual Basic, so the stored value is -1.
        AllowWritingPrivateVariables = True
        SetInformation("#WBSFeature#", CInt(WBSFeature1), "", False, True)
        AllowWritingPrivateVariables = False

        ' The same column list serves both sides of the INSERT ... SELECT below.
        Dim Cols As String = GetAllColumnsFromTable("MinColsFormatting", True)

        Dim TheMinColsFormattingCommand As New SQLiteCommand("", EstimateConnection)
        SQLiteExecNonQuery("Drop Table if exists Formatting", TheMinColsFormattingCommand)
        ' The temp table holds copies of the WBS section's formatting rows with an empty User.
        ' Only the copies are retagged as bid bulletin, so the original WBS rows stay.
        SQLiteExecNonQuery("Create Temp Table Formatting as Select * from MinColsFormatting Where User = '' AND ViewedWhere = " & CType(Estimate.FormSection.WBSFeature, Integer), TheMinColsFormattingCommand)
        SQLiteExecNonQuery("Update Formatting Set ViewedWhere = " & CType(Estimate.FormSection.BidBulletin, Integer), TheMinColsFormattingCommand)
        ' Existing bid bulletin rows of every user are deleted before the copies are inserted, so
        ' the section ends up holding only the copied rows.
        SQLiteExecNonQuery("Delete From MinColsFormatting Where ViewedWhere = " & CType(Estimate.FormSection.BidBulletin, Integer), TheMinColsFormattingCommand)
        SQLiteExecNonQuery("Insert Into MinColsFormatting (" & Cols & ") Select " & Cols & " From Formatting", TheMinColsFormattingCommand)

        'Create WBS Table
        TheMinColsFormattingCommand.CommandText = "DROP TABLE IF EXISTS WBS"
        ' The WBS table is dropped first, so any WBS rows already stored are lost.
        TheMinColsFormattingCommand.ExecuteNonQuery()

        TheMinColsFormattingCommand.CommandText = "CREATE TABLE WBS (RowID INTEGER PRIMARY KEY, ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL , KeyInWBS Nvarchar(100) DEFAULT '' NOT NULL, " &
                            "TextInWBS Nvarchar(1000) DEFAULT '' NOT NULL, Representation Float DEFAULT 0 NOT NULL, Origin Integer DEFAULT 0 NOT NULL)"
        TheMinColsFormattingCommand.ExecuteNonQuery()

        ' The two unique indexes cover the same three columns in two orders. A key and text pair
        ' can appear once per progress statement, and lookups that filter on progress statement
        ' and text can also use an index.
        TheMinColsFormattingCommand.CommandText = "CREATE UNIQUE INDEX WBSidx ON WBS (ProgressStatementItBelongs, KeyInWBS, TextInWBS)"
        TheMinColsFormattingCommand.ExecuteNonQuery()

        TheMinColsFormattingCommand.CommandText = "CREATE UNIQUE INDEX WBSidx1 ON WBS (ProgressStatementItBelongs, TextInWBS, KeyInWBS)"
        TheMinColsFormattingCommand.ExecuteNonQuery()

        mustrecord = True
        ' Listeners are told that the minute fields schema changed once the tables are rebuilt.
        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub

End Class
End Namespace
