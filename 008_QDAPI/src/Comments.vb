' Stores a formula and a free-text note for each column ID of one row, packed into a single string
' for the Minutes table's NewFreeTextField column. Instance methods edit the dictionary and set
' IsChanged, and Serialize and DeSerialize convert it to and from that string. The shared
' overloads load matching Minutes rows through a SQLiteDataAdapter, deserialize each field, apply
' the instance edit, re-serialize it and write the rows back. DisplayComment shows an entry as
' spreadsheet cell comment text, and EvaluateComment splits that text back into its formula and
' note.
Imports System.Data.SQLite
Imports LorsaTro.Data
Imports SpreadsheetGear
Namespace QDAPI
Public Class Comments
    ''' <summary>
    ''' Keyed by column ID. An entry is removed once both its formula and its note are empty.
    ''' </summary>
    Public MyComments As New Dictionary(Of String, Comment)
    Private _IsChanged As Boolean = False

    ''' <summary>
    ''' Separates key, formula and note within one entry. No key, formula or note may contain either
    ''' separator, or DeSerialize would split it into the wrong pieces.
    ''' </summary>
    Private Shared InRowsSeparator As String = "|\~|"
    Private Shared InArraySeparator As String = "|^/|"
    Public ReadOnly Property IsChanged As Boolean
        Get
            Return _IsChanged
        End Get
    End Property
    ''' <summary>
    ''' A key "A" with formula "=1" and note "x" gives "[A]|\~|=1|\~|x", and entries are joined with
    ''' InArraySeparator. A note that is Nothing concatenates as an empty string, so an entry
    ''' holding only a formula ends with an empty third piece.
    ''' </summary>
    Public Function Serialize() As String
        ' An empty dictionary gives a zero-length array, so the Nothing guard below makes sure the
        ' result is "".
        Dim commentcontainer(MyComments.Count - 1) As String
        Dim i As Integer = 0
        For Each commentkey As String In MyComments.Keys
            Dim current As Comment = MyComments(commentkey)
            commentcontainer(i) = "[" & commentkey & "]" & InRowsSeparator & current.Formula & InRowsSeparator & current.et
            i += 1
        Next
        Serialize = Join(commentcontainer, InArraySeparator)
        If Serialize Is Nothing Then Serialize = ""
    End Function
    ''' <summary>
    ''' Returns a new object whose IsChanged is False, because only the instance edit methods set
    ''' it. A repeated key in the string makes Dictionary.Add throw.
    ''' </summary>
    Public Shared Function DeSerialize(ByVal SerializedString As String) As Comments
        If SerializedString = "" Then Return New Comments
        Dim Actualindex As Integer = 0
        Dim TradeArray() As String = Split(SerializedString, InArraySeparator)
        Dim UpperBound As Integer = UBound(TradeArray)
        Dim dict As New Dictionary(Of String, Comment)
        For Actualindex = 0 To UpperBound
            Dim Splitted As String() = Split(TradeArray(Actualindex), InRowsSeparator)
            Dim co As New Comment
            co.Formula = Splitted(1)
            co.et = Splitted(2)
            ' TrimStart and TrimEnd strip the brackets that Serialize put around the key.
            dict.Add(Splitted(0).TrimStart("["c).TrimEnd("]"c), co)
        Next
        Return New Comments With {.MyComments = dict}

    End Function

    ''' <summary>
    ''' A new entry always marks a change. An existing entry marks one only when the formula
    ''' actually differs.
    ''' </summary>
    Public Sub AddFormula(ByVal ColumnID As String, ByVal Formula As String)
        If MyComments.ContainsKey(ColumnID) Then
            If Not MyComments(ColumnID).Formula = Formula Then
                MyComments(ColumnID).Formula = Formula
                _IsChanged = True
            End If
        Else
            Dim newcomment As New Comment
            newcomment.Formula = Formula
            MyComments.Add(ColumnID, newcomment)
            _IsChanged = True
        End If
    End Sub
    Public Shared Sub AddFormula(ByVal Tasklist As Estimate.TaskReference(), ByVal estimate As Estimate, ByVal ColumnID As String, ByVal Formula As String)
        ' Runs first because the query below picks its RowIDs from the Taskreferences table.
        estimate.CreateTaskRefTable(Tasklist)

        Using sql As New SQLiteCommand("SELECT RowID, NewFreeTextField from Minutes Where RowID IN (SELECT RowID FROM Taskreferences)", estimate.EstimateConnection)
        Using da As New SQLiteDataAdapter(sql)
        Dim dt As New DataTable
        da.Fill(dt)
        ' The builder creates the UPDATE command that da.Update uses. It relies on RowID being
        ' selected so each row can be found again.
        Using dummy As New SQLiteCommandBuilder(da)
        For Each row As DataRow In dt.Rows
            Dim NewComment As Comments = Comments.DeSerialize(CStr(row("NewFreeTextField")))
            NewComment.AddFormula(ColumnID, Formula)
            row("NewFreeTextField") = NewComment.Serialize
        Next
        ' Writes back every loaded row, even rows whose serialized text did not change.
        da.Update(dt)
        End Using
        End Using
        End Using
    End Sub
    Public Sub AddComment(ByVal ColumnID As String, ByVal Comment As String)
        If MyComments.ContainsKey(ColumnID) Then
            If Not MyComments(ColumnID).et = Comment Then
                MyComments(ColumnID).et = Comment
                _IsChanged = True
            End If
        Else
            Dim newcomment As New Comment
            newcomment.et = Comment
            MyComments.Add(ColumnID, newcomment)
            _IsChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Follows the same load, edit and write-back cycle as the shared AddFormula, but sets the note
    ''' instead.
    ''' </summary>
    Public Shared Sub AddComment(ByVal Tasklist As Estimate.TaskReference(), ByVal estimate As Estimate, ByVal ColumnID As String, ByVal Comment As String)
        estimate.CreateTaskRefTable(Tasklist)

        Using sql As New SQLiteCommand("SELECT RowID, NewFreeTextField from Minutes Where RowID IN (SELECT RowID FROM Taskreferences)", estimate.EstimateConnection)
        Using da As New SQLiteDataAdapter(sql)
        Dim dt As New DataTable
        da.Fill(dt)
        Using dummy As New SQLiteCommandBuilder(da)
        For Each row As DataRow In dt.Rows
            Dim NewComment As Comments = Comments.DeSerialize(CStr(row("NewFreeTextField")))
            NewComment.AddComment(ColumnID, Comment)
            row("NewFreeTextField") = NewComment.Serialize
        Next
        da.Update(dt)
        End Using
        End Using
        End Using
    End Sub
    ''' <summary>
    ''' Clears the formula and drops the entry when the note is empty too. In VB a note that is
    ''' Nothing compares equal to "", so an entry that only ever held a formula is removed.
    ''' IsChanged is set even when the formula was already empty.
    ''' </summary>
    Public Sub RemoveFormula(ByVal ColumnID As String)
        If MyComments.ContainsKey(ColumnID) Then
            MyComments(ColumnID).Formula = ""
            If MyComments(ColumnID).et = "" Then MyComments.Remove(ColumnID)
            _IsChanged = True
        End If
    End Sub

    Public Shared Sub RemoveFormula(ByVal Tasklist As Estimate.TaskReference(), ByVal estimate As Estimate, ByVal ColumnID As String)
        estimate.CreateTaskRefTable(Tasklist)

        Using sql As New SQLiteCommand("SELECT RowID, NewFreeTextField from Minutes Where RowID IN (SELECT RowID FROM Taskreferences) AND NewFreeTextField Like @pattern", estimate.EstimateConnection)
        ' SQLite LIKE treats brackets as literal characters, so this keeps only rows whose text
        ' contains "[ColumnID]". Any % or _ inside ColumnID still act as wildcards. A row matched
        ' by accident has no such key, so RemoveFormula leaves its content unchanged.
        sql.Parameters.AddWithValue("@pattern", "%[" & ColumnID & "]%")
        Using da As New SQLiteDataAdapter(sql)
        Dim dt As New DataTable
        da.Fill(dt)
        If dt.Rows.Count > 0 Then
            Using dummy As New SQLiteCommandBuilder(da)
            For Each row As DataRow In dt.Rows
                Dim NewComment As Comments = Comments.DeSerialize(CStr(row("NewFreeTextField")))
                NewComment.RemoveFormula(ColumnID)
                row("NewFreeTextField") = NewComment.Serialize
            Next
            da.Update(dt)
            End Using

        End If
        End Using
        End Using
    End Sub

    Public Shared Sub RemoveFormula(ByVal TaskIndex As String, ByVal LineNumber As Integer, ByVal estimate As Estimate, ByVal ColumnID As String)
        ' Targets the rows of one task line in the estimate's current progress statement instead
        ' of a task list. ProgressStatement and LineNumber are concatenated into the SQL, while
        ' the task index and pattern are passed as parameters.
        Using sql As New SQLiteCommand("SELECT RowID, NewFreeTextField from Minutes Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND Taskindex = @taskindex AND Linenumber = " & LineNumber & " AND NewFreeTextField Like @pattern", estimate.EstimateConnection)
        sql.Parameters.AddWithValue("@taskindex", TaskIndex)
        sql.Parameters.AddWithValue("@pattern", "%[" & ColumnID & "]%")
        Using da As New SQLiteDataAdapter(sql)
        Dim dt As New DataTable
        da.Fill(dt)
        If dt.Rows.Count > 0 Then
            Using dummy As New SQLiteCommandBuilder(da)
            For Each row As DataRow In dt.Rows
                Dim NewComment As Comments = Comments.DeSerialize(CStr(row("NewFreeTextField")))
                NewComment.RemoveFormula(ColumnID)
                row("NewFreeTextField") = NewComment.Serialize
            Next
            da.Update(dt)
            End Using

        End If
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors RemoveFormula: it clears the note and drops the entry once the formula is empty as
    ''' well.
    ''' </summary>
    Public Sub RemoveComment(ByVal columnid As String)
        If MyComments.ContainsKey(columnid) Then
            MyComments(columnid).et = ""
            If MyComments(columnid).Formula = "" Then MyComments.Remove(columnid)
            _IsChanged = True
        End If
    End Sub
    Public Shared Sub RemoveComment(ByVal Tasklist As Estimate.TaskReference(), ByVal estimate As Estimate, ByVal ColumnID As String)
        estimate.CreateTaskRefTable(Tasklist)

        Using sql As New SQLiteCommand("SELECT RowID, NewFreeTextField from Minutes Where RowID IN (SELECT RowID FROM Taskreferences) AND NewFreeTextField Like @pattern", estimate.EstimateConnection)
        sql.Parameters.AddWithValue("@pattern", "%[" & ColumnID & "]%")
        Using da As New SQLiteDataAdapter(sql)
        Dim dt As New DataTable
        da.Fill(dt)
        If dt.Rows.Count > 0 Then
            Using dummy As New SQLiteCommandBuilder(da)
            For Each row As DataRow In dt.Rows
                Dim NewComment As Comments = Comments.DeSerialize(CStr(row("NewFreeTextField")))
                NewComment.RemoveComment(ColumnID)
                row("NewFreeTextField") = NewComment.Serialize
            Next
            da.Update(dt)
            End Using

        End If
        End Using
        End Using
    End Sub
    ''' <summary>
    ''' When the entry has a formula, the text carries "[Formula]:" and "[Comment]:" headers. With
    ''' only a note, the bare note is shown. EvaluateComment relies on exactly this layout.
    ''' </summary>
    Public Sub DisplayComment(ByVal columnid As String, ByVal cell As SpreadsheetGear.IRange)
        If MyComments.ContainsKey(columnid) Then
            Dim comment As Comment = MyComments(columnid)
            Dim displayText As String = ""
            If Not comment.Formula = "" Then
                displayText = "[Formula]:" & vbCrLf & comment.Formula & vbCrLf & vbCrLf
                If Not comment.et = "" Then displayText &= "[Comment]:" & vbCrLf & comment.et
            Else
                displayText = comment.et
            End If

            cell.AddComment(displayText)
            cell.Comment.Shape.LockAspectRatio = True
            ' The width grows with the square root of the text length. For example, 100 characters
            ' give 40 + 10 × 10 = 140.
            cell.Comment.Shape.Width = 40 + Math.Sqrt(displayText.Length) * 10
        End If
    End Sub
    ''' <summary>
    ''' Inverts DisplayComment. "[Formula]:\r\n=A1\r\n\r\n[Comment]:\r\nok" gives formula "=A1" and
    ''' comment "ok".
    ''' </summary>
    Public Shared Sub EvaluateComment(ByVal displayedComment As String, ByRef formula As String, ByRef comment As String)
        Dim splitted As String() = Split(displayedComment, "[Comment]:")
        If splitted.Length = 2 Then
            formula = splitted(0).Replace("[Formula]:", "")
            formula = formula.Trim()
            comment = splitted(1).Replace("[Comment]:", "")
            comment = comment.Trim
        Else
            ' One piece means there was no "[Comment]:" header. If the formula header is present,
            ' the text is a formula alone; otherwise the whole text, untrimmed, is the note.
            If splitted.Length = 1 Then
                If splitted(0).Contains("[Formula]:") Then
                    formula = splitted(0).Replace("[Formula]:", "")
                    formula = formula.Trim
                    comment = ""
                Else
                    formula = ""
                    comment = displayedComment
                End If
            Else
                ' More than two pieces means "[Comment]:" occurs several times, and both outputs
                ' are then cleared.
                formula = ""
                comment = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both fields start as Nothing. et holds the note text.
    ''' </summary>
    Public Class Comment
        Public et As String
        Public Formula As String
    End Class
End Class
End Namespace
