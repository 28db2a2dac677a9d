' Builds project numbers from the numbering rules, which are read from the rules table when the
' object is constructed. BuildPMNumber calls AppendNumberEstim four times (prefix, first next,
' second next, suffix), and each call adds one hyphen-separated segment to a shared root string. A
' segment can be a group name, the user's login, fixed text, part of today's date, or a value from
' a linked table's control. The finished root then either keeps an existing number, gets a
' placeholder of '#', or gets the next sequence number from the database.
Imports ProMoPlus.Common
Imports LorsaTro.Data

Public Class PMNumber

    ''' <summary>
    ''' The four segment fields hold either a NumerationOption name or a related table name.
    ''' GLB_Number holds a NumberOption name, and each *Len field gives a segment's width.
    ''' </summary>
    Public GLB_Prefix As String
    Public GLB_Next1 As String
    Public GLB_Next2 As String
    Public GLB_Suffix As String
    Public GLB_Number As String
    Public GLB_PrefixLen As Integer
    Public GLB_Next1Len As Integer
    Public GLB_Next2Len As Integer
    Public GLB_SuffixLen As Integer
    Public GLB_NumberLen As Integer
    ''' <summary>
    ''' Semicolon-separated fixed texts, one per segment in the order prefix, next1, next2, suffix.
    ''' </summary>
    Public GLB_FixedText As String
    Private PMapp As PMApplication
    ''' <summary>
    ''' Set on each BuildPMNumber call and read by AppendNumberEstim for group-name segments.
    ''' </summary>
    Private groupName As String

    ''' <summary>
    ''' Rules are loaded right away, so MasterConMgr must be usable whenever a PMNumber is created.
    ''' </summary>
    Public Sub New(PMapp As PMApplication)
        Me.PMapp = PMapp
        LoadGLBSettings()
    End Sub

    Public Function BuildPMNumber(buildNumberPrefix As Boolean, originalNumber As String, groupName As String, buildMaxNumber As Boolean) As String
        Dim Prefix As String
        Dim Next1 As String
        Dim Next2 As String
        Dim Suffix As String
        Dim MNumber As String
        Dim RootNumber As String = String.Empty
        Dim FixedTexts() As String = GLB_FixedText.Split(";")
        '**********************************************************************************
        '*  CONSTRUIT ET REND LE PREFIXE DU NUMERO DU DOSSIER  *
        '**********************************************************************************
        Me.groupName = groupName
        ' first is True here, so the prefix never gets a leading hyphen. For example, fixed text
        ' "PR" followed by group "ABC" at width 5 gives "PR-ABC__".
        AppendNumberEstim(GLB_Prefix, GLB_PrefixLen, RootNumber, True, FixedTexts(0))
        Prefix = RootNumber
        '********************************************************************************************
        '*  CONSTRUIT ET REND LE PREFIXE ET LE 1er CHAMP VARIABLE EVENTUEL DU NUMERO DU DOSSIER  *
        '********************************************************************************************
        AppendNumberEstim(GLB_Next1, GLB_Next1Len, RootNumber, False, FixedTexts(1))
        ' Next1, Next2 and Suffix each hold the whole root built so far, not just their own
        ' segment, so Suffix is the complete root.
        Next1 = RootNumber
        AppendNumberEstim(GLB_Next2, GLB_Next2Len, RootNumber, False, FixedTexts(2))
        Next2 = RootNumber
        AppendNumberEstim(GLB_Suffix, GLB_SuffixLen, RootNumber, False, FixedTexts(3))
        Suffix = RootNumber
        ' A non-empty number without "-#" has already been allocated, so this branch handles
        ' changing an existing project.
        If Not String.IsNullOrEmpty(originalNumber) AndAlso Not originalNumber.Contains("-#") Then
            ' AndAlso binds tighter than OrElse. The original is kept if it already starts with
            ' the new root. Otherwise, when the modify option is noChange, the user is asked and
            ' the original is kept on No.
            If originalNumber.StartsWith(Suffix) OrElse PMapp.GLB_StatusModify = PMApplication.ModifyNumberOption.noChange AndAlso
                    MsgBox(My.Resources.LesDonneesComposant & vbCrLf & vbCrLf & String.Format(My.Resources.QVoulezVousChangerLeNumeroDeProjet, originalNumber, RootNumber & "-" & New String("#"c, GLB_NumberLen)), vbDefaultButton2 + vbQuestion + vbYesNo, My.Resources.QModifierLeNumeroDeProjet) = vbNo Then
                Return originalNumber
            Else
                ' For absolute numbering the trailing number is reused. For example, "OLD-0042"
                ' with width 4 becomes "PR-ABC__-0042". A non-numeric tail keeps the '#'
                ' placeholder.
                RootNumber = Suffix & "-" & New String("#"c, GLB_NumberLen)
                If GLB_Number = NumberOption.Number_Absolute.ToString Then
                    Dim origNumParts() = originalNumber.Split("-")
                    Dim maxNumEstim As Integer
                    If Integer.TryParse(origNumParts(origNumParts.Length - 1), maxNumEstim) Then
                        RootNumber = Suffix & "-" & maxNumEstim.ToString(New String("0"c, GLB_NumberLen))
                    End If
                End If
                Return RootNumber
            End If
        Else
            If Not buildMaxNumber Then
                RootNumber = Suffix & "-" & New String("#"c, GLB_NumberLen)
            Else
                ' Starts at 1, so a root with no earlier projects gets number 1.
                Dim maxNum As Integer = 1
                Dim searchNum As String = ""
                ' Counting restarts for each distinct value of the root up to the chosen segment.
                ' For absolute numbering searchNum stays empty and is not used.
                Select Case GLB_Number
                    Case NumberOption.Number_RelativeToPrefix.ToString : searchNum = Prefix
                    Case NumberOption.Number_RelativeToNext1.ToString : searchNum = Next1
                    Case NumberOption.Number_RelativeToNext2.ToString : searchNum = Next2
                    Case NumberOption.Number_RelativeToSuffix.ToString : searchNum = Suffix
                End Select
                Using conMgr As ConnectionManager = MasterConMgr
                    conMgr.OpenConnection()
                    If GLB_Number = NumberOption.Number_Absolute.ToString Then
                        ' The identity produced by inserting a row into PMNumberSeq becomes the
                        ' number, so absolute numbers are shared across all roots.
                        maxNum = CInt(conMgr.ExecuteScalar("insert into PMNumberSeq default values; select scope_identity()", Nothing))
                    Else
                        ' Takes the text after each number's last hyphen by reversing, cutting
                        ' before the first hyphen and reversing back: "PR-ABC__-0042" yields
                        ' "0042". MAX compares these as text. "_" is escaped because it is a LIKE
                        ' wildcard, and updlock keeps update locks on the rows it reads.
                        Dim result = conMgr.ExecuteScalar($"select MAX(REVERSE(SUBSTRING(REVERSE(number), 0, CHARINDEX('-', REVERSE(number))))) from projects with (updlock) where number like {SQLString(searchNum.Replace("_", "[_]") & "-%")}", Nothing)
                        If Not IsDBNull(result) Then
                            Dim lastNum As Integer
                            ' A non-numeric maximum leaves maxNum at 1.
                            If Integer.TryParse(result.ToString, lastNum) Then
                                maxNum = lastNum + 1
                            End If
                        End If
                    End If
                End Using
                ' Left takes as many zeros as GLB_NumberLen, so width 4 formats 42 as "0042".
                Dim FColNbrMask = "00000000000000"
                MNumber = Format(maxNum, Microsoft.VisualBasic.Left(FColNbrMask, GLB_NumberLen))
                ' The hyphen is added only when both parts are non-empty, so an empty root yields
                ' just the number.
                If Len(MNumber) > 0 Then
                    If Len(RootNumber) > 0 Then RootNumber = RootNumber & "-"
                End If
                RootNumber = RootNumber & MNumber
            End If
            Return RootNumber
        End If
    End Function

    ''' <summary>
    ''' Works out one segment, pads it with '?' to the configured width and cuts it there. It then
    ''' appends the segment to NumberEstim, which is passed by reference and shared across the four
    ''' calls.
    ''' </summary>
    Private Sub AppendNumberEstim(numOption As String, numOptionLength As Integer, ByRef NumberEstim As String, first As Boolean, fixedText As String)
        Dim totNum As String = String.Empty
        Dim NumMask As String = "??????????????????????"
        Dim numMnemo = numOption
        Dim numOpt As NumerationOption
        ' Names that do not parse as a NumerationOption are treated as related table names in the
        ' Else branch.
        If [Enum].TryParse(numMnemo, numOpt) Then
            Select Case numOpt
                Case NumerationOption.Aucun
                    totNum = ""
                Case NumerationOption.NomDuGroupe
                    ' Group "AB" at width 5 gives "AB???" and then "AB___". An empty name leaves
                    ' "?????" unchanged.
                    totNum = Microsoft.VisualBasic.Left(groupName & NumMask, numOptionLength)
                    If Not String.IsNullOrEmpty(groupName) Then totNum = totNum.Replace("?", "_")
                Case NumerationOption.LoginDeLUtilisateur
                    Dim noChangeUserName As String = PMapp.GetChangeUserName()
                    totNum = Microsoft.VisualBasic.Left(noChangeUserName & NumMask, numOptionLength)
                    If Not String.IsNullOrEmpty(noChangeUserName) Then totNum = totNum.Replace("?", "_")
                Case NumerationOption.FixedText
                    totNum = fixedText
                Case Else
                    ' Every remaining option is formatted as part of the current date.
                    totNum = GetDateNumberPart(numOpt, NumMask, numOptionLength)
            End Select
        Else
            ' Finds the main-table column that links to the table named by the option.
            Dim linkColumn As PMColumn = Module1.PMDesc.PMcolumns.Values _
                            .Where(Function(c) c.TableName = Module1.PMDesc.MainTableName AndAlso c.RelatedTable = numMnemo) _
                            .FirstOrDefault
            If Not String.IsNullOrEmpty(linkColumn.ColumnName) AndAlso linkColumn.ColumnType = PMColumnType.type_tablelink _
            Then
                Dim linkControl As PMControl = Module1.PMDesc.PMcontrols.Values _
                        .Where(Function(c) c.TableName = numMnemo AndAlso c.ColumnName = linkColumn.ColumnName) _
                        .FirstOrDefault
                If linkControl IsNot Nothing Then
                    ' The linked control's Number is padded and cut to the segment width in the
                    ' same way as the group name.
                    totNum = Microsoft.VisualBasic.Left(linkControl.Number & NumMask, numOptionLength)
                    If Not String.IsNullOrEmpty(linkControl.Number) Then totNum = totNum.Replace("?", "_")
                End If
            End If
        End If
        If Not first Then
            ' A separator is added only when this segment and the text so far are both non-empty,
            ' so empty segments leave no double hyphens.
            If Len(totNum) > 0 AndAlso Len(NumberEstim) > 0 Then NumberEstim = NumberEstim & "-"
        End If
        totNum = totNum.ToUpper.Replace(" ", "_"). _
            Replace("/", "_"). _
            Replace("\", "_"). _
            Replace("""", "_"). _
            Replace("!", "_"). _
            Replace("~", "_"). _
            Replace("@", "_"). _
            Replace("-", "_")
        NumberEstim = NumberEstim & totNum
    End Sub

    ''' <summary>
    ''' Maps option names to .NET date patterns: JJ_MM_AAAA becomes "dd.MM.yyyy" and YYYY_MM_DD
    ''' becomes "yyyy.MM.dd".
    ''' </summary>
    Private Function GetDateNumberPart(numOption As NumerationOption, numMask As String, numOptionLength As Integer) As String
        Dim dateFormat As String = numOption.ToString.
            Replace("JJ", "dd").
            Replace("AA", "yy").
            Replace("DD", "dd").
            Replace("YY", "yy").
            Replace("_", ".")
        ' Width 10 with an 8-character date leaves two '?'. Unlike the name segments, these are
        ' not turned into "_".
        Return (Format(Date.Now, dateFormat) & numMask).Substring(0, numOptionLength)
    End Function


    ''' <summary>
    ''' Reads the rules row through the current MasterConMgr transaction. If no row comes back,
    ''' every field keeps its default.
    ''' </summary>
    Private Sub LoadGLBSettings()
        Using cmd = MasterConMgr.CreateCommand(SQL.RULES, MasterConMgr.Transaction)
            Using reader = cmd.ExecuteReader
                If reader.Read Then
                    GLB_Prefix = reader(RulesCols.prefix)
                    GLB_Next1 = reader(RulesCols.firstnext)
                    GLB_Next2 = reader(RulesCols.secondnext)
                    GLB_Suffix = reader(RulesCols.suffix)
                    GLB_Number = reader(RulesCols.number)
                    GLB_PrefixLen = reader(RulesCols.longprefix)
                    GLB_Next1Len = reader(RulesCols.longfirstnext)
                    GLB_Next2Len = reader(RulesCols.longsecondnext)
                    GLB_SuffixLen = reader(RulesCols.longsuffix)
                    GLB_NumberLen = reader(RulesCols.longnumber)
                    GLB_FixedText = reader(RulesCols.fixedtext)
                    ' Appending ";;;" guarantees at least four entries, so BuildPMNumber can index
                    ' FixedTexts(0) to (3): an empty value becomes ";;;".
                    If GLB_FixedText.Split(";").Length < 4 Then GLB_FixedText &= ";;;"
                End If
            End Using
        End Using
    End Sub

End Class
