' Recomputes and stores group data for the rows of the Minutes table in the estimate's SQLite
' database, working one progress statement at a time. CalcGroupSellingPrices first calls
' MakeIsGroupHeaderConsistent so that the IsGroupHeader flags are correct, and only then sums
' prices over them. In these flags, 2 marks a row inside a group and 1 marks the row just above a
' run of 2s, which closes the group when rows are read from the bottom up. PrepareDbaseRefs builds
' line ranges per InternalArticleName for the rows with the fixed TaskIndex value, and
' FillExceptionData copies a row's position into an exception.
Namespace QDAPI

Partial Public Class Estimate
    Implements IDisposable

  ''' <summary>
  ''' Rebuilds the IsGroupHeader flags for one task, or for every task when Taskindex is empty. A
  ''' first pass demotes stray 2-rows to 1, and a second pass marks as 2 the rows nested under each
  ''' header.
  ''' </summary>
  Public Sub MakeIsGroupHeaderConsistent(Taskindex As String)
    Dim myWheres As String
    myWheres = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0")
    If Taskindex <> "" Then
      myWheres &= " AND TaskIndex = '" & Taskindex.Replace("'", "''") & "'"
    End If
    myWheres &= " AND IsGroupHeader > 0"

    ' LineNumber DESC makes each task read from its last line upward, so the row above a run of 2s
    ' is met after that run.
    Dim Mycmd As New System.Data.SQLite.SQLiteCommand("Select RowID, IsGroupHeader, TaskIndex, LineNumber FROM Minutes WHERE " & myWheres & " ORDER BY TaskIndex, Linenumber DESC", EstimateConnection)
    Dim myDA As New System.Data.SQLite.SQLiteDataAdapter(Mycmd)
    Dim myTable As New DataTable
    myDA.Fill(myTable)

    Dim TheStartTaskIndex As String = ""
    Dim TheStartLineNumber As Integer = -1
    Dim TheStartRowID As Long = -1
    Dim TheTaskIndex As String = ""
    Dim TheLineNumber As Integer = -1
    Dim TheRowID As Long = -1
    Dim TheDepth As Integer = 0
    Dim TheLastLineNr As Integer

    'Rows are read from the bottom to the top
    For Each row As DataRow In myTable.Rows
      TheTaskIndex = CStr(row("TaskIndex"))
      TheLineNumber = CInt(row("LineNumber"))
      TheRowID = CLng(row("RowID"))
      ' Only the topmost 2 of an unbroken run is still pending when the loop reaches the row above
      ' it.
      If row("IsGroupHeader") = 2 Then
        If TheStartTaskIndex <> "" Then
          If TheTaskIndex <> TheStartTaskIndex OrElse TheLineNumber < TheStartLineNumber - 1 Then
            SQLiteExecNonQuery("Update Minutes Set IsGroupHeader = 1 Where RowID = " & TheStartRowID, Mycmd)
          End If
        End If
        TheStartTaskIndex = TheTaskIndex
        TheStartLineNumber = TheLineNumber
        TheStartRowID = TheRowID
      ElseIf row("IsGroupHeader") = 1 Then
        If TheStartTaskIndex <> "" Then
          If TheTaskIndex <> TheStartTaskIndex OrElse TheLineNumber < TheStartLineNumber - 1 Then
            SQLiteExecNonQuery("Update Minutes Set IsGroupHeader = 1 Where RowID = " & TheStartRowID, Mycmd)
          End If
        End If
        ' A 1 directly above the run closes the group, so the pending 2 keeps its flag.
        TheStartTaskIndex = ""
      End If
    Next
    ' A 2 still pending after the last row has nothing above it, so it becomes 1.
    If TheStartTaskIndex <> "" Then
      SQLiteExecNonQuery("Update Minutes Set IsGroupHeader = 1 Where RowID = " & TheStartRowID, Mycmd)
    End If
    ' The reset of rows with the fixed TaskIndex value only runs when all tasks are processed.
    If Taskindex = "" Then
      SQLiteExecNonQuery("Update Minutes Set IsGroupHeader = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex ='YYYYYYYYYYYYYYYYYYYYYYYY' AND IsGroupHeader <> 0", Mycmd)
    End If

    'Now mark the members of the groups
    myWheres &= " AND SetDepth > 0"
    ' The second pass reads header rows with SetDepth above 0 top-down, so that nesting can be
    ' followed downward.
    Mycmd.CommandText = "Select RowID, IsGroupHeader, SetDepth, TaskIndex, LineNumber FROM Minutes WHERE " & myWheres & " ORDER BY TaskIndex, Linenumber"
    myTable = New DataTable
    myDA.Fill(myTable)
    ' TheLastLineNr holds the end of the last range that was marked. Headers inside that range are
    ' skipped, so nested ranges are not marked again.
    TheLastLineNr = 0
    TheTaskIndex = ""
    For Each row As DataRow In myTable.Rows
      If TheTaskIndex <> row("TaskIndex") Then
        TheTaskIndex = CStr(row("TaskIndex"))
        TheLastLineNr = 0
      End If
      TheLineNumber = CInt(row("LineNumber"))
      TheRowID = CLng(row("RowID"))
      TheDepth = CInt(row("SetDepth"))
      If TheLineNumber > TheLastLineNr Then
        ' The group ends just before the next line of this task whose depth is not deeper than the
        ' header's.
        Mycmd.CommandText = "Select Min(LineNumber) From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TheTaskIndex.Replace("'", "''") & "' AND SetDepth <= " & TheDepth & " AND LineNumber > " & TheLineNumber
        Dim TheResult As Object = Mycmd.ExecuteScalar
        If TheResult Is Nothing OrElse IsDBNull(TheResult) Then
          Mycmd.CommandText = "Select Max(LineNumber) From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TheTaskIndex.Replace("'", "''") & "'"
          TheResult = Mycmd.ExecuteScalar
          ' No such line exists, so the group runs to the task's last line.
          TheLastLineNr = CInt(TheResult)
        Else
          TheLastLineNr = CInt(TheResult) - 1
        End If
        If TheLastLineNr > TheLineNumber Then
          For LineNr As Integer = TheLineNumber + 1 To TheLastLineNr
            Mycmd.CommandText = "Select SetDepth from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TheTaskIndex.Replace("'", "''") & "' AND LineNumber = " & LineNr
            Dim TheNextDepth As Integer = CInt(Mycmd.ExecuteScalar)
            If TheNextDepth > TheDepth + 1 Then
              TheLastLineNr = LineNr - 1
              Exit For
            End If
            TheDepth = TheNextDepth
          Next
          If TheLastLineNr > TheLineNumber Then
            ' Every line between the header and the computed end becomes 2.
            Mycmd.CommandText = "Update Minutes Set IsGroupHeader = 2 Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TheTaskIndex.Replace("'", "''") & "' AND LineNumber > " & TheLineNumber & " AND LineNumber <= " & TheLastLineNr
            Mycmd.ExecuteNonQuery()
          End If
        End If
      End If
    Next
    Mycmd.Dispose()
    myDA.Dispose()
  End Sub

  ''' <summary>
  ''' Sums the quantities and selling prices of each flagged group from the bottom up, and writes
  ''' GroupSellingPricePerUnit and GroupSellingTotalPrice onto the row that closes the group.
  ''' </summary>
  Private Sub CalcGroupSellingPrices(TaskIndex As String)
    'makes sure the data of col IsGroupHeader is right ,
    'If not it changes the data
    MakeIsGroupHeaderConsistent(TaskIndex)
    Dim Mycmd As System.Data.SQLite.SQLiteCommand
    Dim myDA As System.Data.SQLite.SQLiteDataAdapter
    'Assign values to the hidden columns that contain the needed data
    Dim myWheres As String
    myWheres = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0")
    If TaskIndex <> "" Then
      myWheres &= " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "'"
    End If
    myWheres &= " AND IsGroupHeader > 0"

    ' Same bottom-up order as in MakeIsGroupHeaderConsistent, so each group's rows arrive last
    ' line first and the closing 1-row comes last.
    Mycmd = New System.Data.SQLite.SQLiteCommand("Select RowID, Quantity, SetDepth, IsGroupHeader, TaskIndex, LineNumber, " &
                                                   "QuantityPerUnit, LineSellingTotalPrice, LineSellingPricePerUnit " &
                                                   "FROM Minutes WHERE " & myWheres & " ORDER BY TaskIndex, Linenumber DESC", EstimateConnection)

    myDA = New System.Data.SQLite.SQLiteDataAdapter(Mycmd)
    Dim myDS As New System.Data.DataSet
    myDA.Fill(myDS, "Minutes")

    'Make the loop
    Dim TheState As String = "Init"
    Dim TheOriginalDepth As Integer = 0
    Dim TheGroupsQuantity As Double = 0
    Dim TheCurrentTaskIndex As String = ""
    Dim TheRowBelongsToTaskLineNr As Integer = 0
    Dim TheGroupsSellingPrice As Double = 0
    Dim TheTotalQuantitiesSellingPrice As Double = 0
    Dim TheRowID As Integer = -1

    ' TheState is Init between groups, Adding while it walks an unbroken run of 2s, and SingleRow
    ' for a 1 that has no members.
    For n As Integer = 0 To myDS.Tables("Minutes").Rows.Count - 1
      TheRowID = myDS.Tables("Minutes").Rows(n).Item("RowID")

      ' A 1 met in Init state is a group on its own, with its totals reset. It falls through to
      ' the SingleRow branch below.
      If myDS.Tables("Minutes").Rows(n).Item("IsGroupHeader") = 1 And TheState = "Init" Then
        TheState = "SingleRow"
        TheGroupsQuantity = 0.0#
        TheGroupsSellingPrice = 0.0#
        TheTotalQuantitiesSellingPrice = 0.0#
      End If

      If TheState = "Init" Then
        ' The bottom row of a group seeds the totals. It gets no price update here, because only
        ' the closing row is updated.
        If myDS.Tables("Minutes").Rows(n).Item("IsGroupHeader") = 2 Then 'Found a Start of group row
          TheState = "Adding"
          TheOriginalDepth = myDS.Tables("Minutes").Rows(n).Item("SetDepth")
          TheGroupsQuantity = Math.Abs(myDS.Tables("Minutes").Rows(n).Item("Quantity"))
          TheCurrentTaskIndex = myDS.Tables("Minutes").Rows(n).Item("TaskIndex")
          TheRowBelongsToTaskLineNr = myDS.Tables("Minutes").Rows(n).Item("LineNumber")
          TheGroupsSellingPrice = myDS.Tables("Minutes").Rows(n).Item("LineSellingTotalPrice")
          If Roundings.NoRoundInMinutes Then
            TheTotalQuantitiesSellingPrice = myDS.Tables("Minutes").Rows(n).Item("LineSellingPricePerUnit") * myDS.Tables("Minutes").Rows(n).Item("QuantityPerUnit")
          Else
            TheTotalQuantitiesSellingPrice = RoundNumber(myDS.Tables("Minutes").Rows(n).Item("LineSellingPricePerUnit") * myDS.Tables("Minutes").Rows(n).Item("QuantityPerUnit"), Roundings.RoundingDecimalsInDetail)
          End If
          Continue For
        Else
          TheState = "Init"
          Continue For
        End If
      ElseIf TheState = "Adding" Then
        ' Each following row must sit exactly one line above the previous one in the same task.
        TheRowBelongsToTaskLineNr = TheRowBelongsToTaskLineNr - 1
        If TheCurrentTaskIndex <> myDS.Tables("Minutes").Rows(n).Item("TaskIndex") Or
           TheRowBelongsToTaskLineNr <> myDS.Tables("Minutes").Rows(n).Item("LineNumber") Then
          ' A break in the run drops the group unpriced, and the row that broke it is skipped
          ' rather than starting a new group.
          TheState = "Init"
          Continue For
        End If
      ElseIf TheState = "SingleRow" Then

      Else
        Continue For
      End If
      'TheState can now only be Adding or SingleRow
      TheGroupsQuantity = TheGroupsQuantity + Math.Abs(myDS.Tables("Minutes").Rows(n).Item("Quantity"))
      ' Quantities are added as absolute values, but prices keep their sign.
      TheGroupsSellingPrice = TheGroupsSellingPrice + myDS.Tables("Minutes").Rows(n).Item("LineSellingTotalPrice")
      If Roundings.NoRoundInMinutes Then
        TheTotalQuantitiesSellingPrice = TheTotalQuantitiesSellingPrice +
                                         myDS.Tables("Minutes").Rows(n).Item("LineSellingPricePerUnit") *
                                         myDS.Tables("Minutes").Rows(n).Item("QuantityPerUnit")
      Else
        TheTotalQuantitiesSellingPrice = TheTotalQuantitiesSellingPrice + RoundNumber(myDS.Tables("Minutes").Rows(n).Item("LineSellingPricePerUnit") * myDS.Tables("Minutes").Rows(n).Item("QuantityPerUnit"), Roundings.RoundingDecimalsInDetail)
      End If

      ' A member at a different depth from the bottom row sets TheOriginalDepth to -1, which rules
      ' out the sub-group branch further down.
      If myDS.Tables("Minutes").Rows(n).Item("IsGroupHeader") = 2 Then     'found the start of the group
        If TheOriginalDepth <> myDS.Tables("Minutes").Rows(n).Item("SetDepth") Then
          TheOriginalDepth = -1
        End If
      End If

      Dim TheIsLastmemberOfTheGroup As Boolean = False
      'first the conditions when it is a headerrow or a rowcontaining one or more items of work or material
      If myDS.Tables("Minutes").Rows(n).Item("IsGroupHeader") = 1 Then 'First  the headerrows
        TheIsLastmemberOfTheGroup = True
      Else    'When IsGroupheader is 0 first the standard situtation
        ' A 2-row whose next row does not continue the run ends the group. Its flag is changed to
        ' 1 only in the database, not in the loaded DataSet.
        If n = myDS.Tables("Minutes").Rows.Count - 1 OrElse
            TheCurrentTaskIndex <> myDS.Tables("Minutes").Rows(n + 1).Item("TaskIndex") OrElse TheRowBelongsToTaskLineNr - 1 <> myDS.Tables("Minutes").Rows(n + 1).Item("LineNumber") Then
          TheIsLastmemberOfTheGroup = True
          Using UpdateCmd As New System.Data.SQLite.SQLiteCommand("Update Minutes Set IsGroupHeader = 1 Where RowID = " & TheRowID, EstimateConnection)
            UpdateCmd.ExecuteNonQuery()
          End Using
        End If
      End If


      If TheIsLastmemberOfTheGroup Then
        ' The closing row must sit exactly one level above the bottom row. Otherwise the sub-group
        ' branch is ruled out.
        If TheOriginalDepth - 1 <> myDS.Tables("Minutes").Rows(n).Item("SetDepth") Then
          TheOriginalDepth = -1
        End If
        Dim GroupSellingPricePerQuantity As Double = 0.0#
        Dim TotalGroupSellingprice As Double = 0.0#

        If TheGroupsQuantity <> 0.0# Then
          'Adding by Industrial members in a group
          Dim myQuantity As Double = myDS.Tables("Minutes").Rows(n).Item("Quantity")
          ' A zero quantity on the closing row is treated as 1, which avoids dividing by zero.
          If myQuantity = 0.0# Then myQuantity = 1.0#
          If Roundings.NoRoundInMinutes Then
            GroupSellingPricePerQuantity = TheGroupsSellingPrice / myQuantity
            TotalGroupSellingprice = GroupSellingPricePerQuantity * myQuantity
          Else
            GroupSellingPricePerQuantity = RoundNumber(TheGroupsSellingPrice / myQuantity, Roundings.RoundingDecimalsInDetail)
            TotalGroupSellingprice = RoundNumber(GroupSellingPricePerQuantity * myQuantity, Roundings.RoundingDecimalsInDetail)
          End If
        ElseIf TheOriginalDepth > 1 Then 'At sub-group level
          ' With every quantity at zero, a nested group stores its summed unit price ×
          ' QuantityPerUnit as the per-unit value and leaves the total at 0.
          GroupSellingPricePerQuantity = TheTotalQuantitiesSellingPrice
        End If
        ' Mycmd is the adapter's select command, reused here for the parameterised update after
        ' the Fill.
        Mycmd.CommandText =
                  "UPDATE Minutes SET " &
                  "GroupSellingPricePerUnit = @GroupSellingPricePerUnit, " &
                  "GroupSellingTotalPrice = @GroupSellingTotalPrice " &
                  "Where RowID = @RowID"
        AddParameter2Cmd(Mycmd, "@GroupSellingPricePerUnit", DbType.Double, 8, GroupSellingPricePerQuantity)
        AddParameter2Cmd(Mycmd, "@GroupSellingTotalPrice", DbType.Double, 8, TotalGroupSellingprice)
        AddParameter2Cmd(Mycmd, "@RowID", DbType.Int64, 8, TheRowID)
        Mycmd.ExecuteNonQuery()
        ' Resets the state so that the next flagged row can start a new group.
        TheState = "Init"
      End If
    Next
    Mycmd.Dispose()
    myDA.Dispose()
  End Sub
  ''' <summary>
  ''' Maps each InternalArticleName found among the fixed-TaskIndex rows to its span of lines and
  ''' the depth of nesting below it. The work is redone only while DbaseRefsAreInvalid is set and
  ''' DatabaseOfEstimate holds.
  ''' </summary>
  Private Sub PrepareDbaseRefs()

    If DbaseRefsAreInvalid And DatabaseOfEstimate Then
      DbaseRows = New Dictionary(Of String, DbaseInfo)
      Dim BusyArticles As New Dictionary(Of String, BusyArticle)
      ' Rows are read in line order so that depth changes can be followed as the lines go down.
      Dim myReaderCmd As New System.Data.SQLite.SQLiteCommand(
        "Select LineNumber, SetDepth, InternalArticleName FROM Minutes WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement &
         " AND Taskindex = 'YYYYYYYYYYYYYYYYYYYYYYYY' ORDER BY LineNumber", EstimateConnection)
      Dim myReader = myReaderCmd.ExecuteReader

      Dim TheNewLineNumber As Integer
      Try
      If myReader.HasRows Then
        Dim TheInternalArticleName As String
        Dim TheNewDepth As Integer
        While myReader.Read
          TheInternalArticleName = myReader.Item("InternalArticleName")
          TheNewDepth = myReader.Item("SetDepth")
          TheNewLineNumber = myReader.Item("LineNumber")
          'extra check to find out if anything has been removed
          Dim TheKeys(BusyArticles.Count - 1) As String
          BusyArticles.Keys.CopyTo(TheKeys, 0)
          For Each Key As String In TheKeys
            Dim RefBusyArticle As BusyArticle = BusyArticles(Key)
            If TheNewDepth > RefBusyArticle.CurrentDepth + 1 Or TheNewDepth <= RefBusyArticle.StartingDepth Then
              'We have gone out of scope 
              Dim TheDbaseInfo As New DbaseInfo
              TheDbaseInfo.MinLineNr = RefBusyArticle.StartLineNr
              ' The range ends on the line before the one that closed it.
              TheDbaseInfo.MaxLineNr = TheNewLineNumber - 1
              TheDbaseInfo.MaxDepth = RefBusyArticle.MaxDepth - RefBusyArticle.StartingDepth
              DbaseRows.Add(Key, TheDbaseInfo)
              BusyArticles.Remove(Key)
            Else
              'Continue
              RefBusyArticle.CurrentDepth = TheNewDepth
              RefBusyArticle.MaxDepth = Math.Max(RefBusyArticle.MaxDepth, TheNewDepth)
            End If
          Next
          ' Only the first occurrence of a name counts, and later rows with the same name are
          ' ignored.
          If TheInternalArticleName <> "" AndAlso
            Not (DbaseRows.ContainsKey(TheInternalArticleName) Or
                 BusyArticles.ContainsKey(TheInternalArticleName)) Then
            ' A name at depth 0 covers only its own line.
            If TheNewDepth = 0 Then
              Dim NewDbaseInfo As New DbaseInfo
              NewDbaseInfo.MinLineNr = TheNewLineNumber
              NewDbaseInfo.MaxLineNr = TheNewLineNumber
              NewDbaseInfo.MaxDepth = 0
              DbaseRows.Add(TheInternalArticleName, NewDbaseInfo)
            Else
              Dim NewBusyArticle As New BusyArticle(TheNewLineNumber, TheNewDepth)
              BusyArticles.Add(TheInternalArticleName, NewBusyArticle)
            End If
          End If
        End While

      End If
      Finally
        myReader.Close()
        myReaderCmd.Dispose()
      End Try
      ' Articles still open at the end of the reader run to the last line that was read.
      For Each Key As String In BusyArticles.Keys
        Dim RefBusyArticle As BusyArticle = BusyArticles(Key)
        Dim NewDbaseInfo As New DbaseInfo
        NewDbaseInfo.MinLineNr = RefBusyArticle.StartLineNr
        NewDbaseInfo.MaxLineNr = TheNewLineNumber
        NewDbaseInfo.MaxDepth = RefBusyArticle.MaxDepth - RefBusyArticle.StartingDepth
        DbaseRows.Add(Key, NewDbaseInfo)
      Next
      ' The flag is cleared only when the whole scan succeeds. If the reader throws, the flag
      ' stays set.
      DbaseRefsAreInvalid = False
    End If
  End Sub


  ''' <summary>
  ''' Looks up the task and line number of the row behind an exception by its RowID.
  ''' </summary>
  Private Sub FillExceptionData(ex As QDAPIException, hostingrow As DataRow)
    Dim myCmd As New System.Data.SQLite.SQLiteCommand("Select Taskindex, LineNumber from Minutes where RowID = " & hostingrow("RowID"), EstimateConnection)
    Dim mydA As New System.Data.SQLite.SQLiteDataAdapter(myCmd)
    Dim ds As New DataTable
    mydA.Fill(ds)
    mydA.Dispose()
    myCmd.Dispose()
    ' The exception is filled only when exactly one row matches. Otherwise it is left unchanged.
    If ds.Rows.Count = 1 Then
      ex.TaskIndex = ds.Rows(0).Item(0)
      ex.LineNumber = ds.Rows(0).Item(1)
      ex.RowID = hostingrow("RowID")
    End If
  End Sub

End Class

End Namespace
