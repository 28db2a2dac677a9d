Imports System.Data.SQLite
Imports System.Text
Imports KS.Gantt

Namespace QDAPI

    ''' <summary>
    ''' The estimate's planner (loaded from its progress statement), the quantity totals of a task's
    ''' rows, and the names it writes into its workbook.
    ''' </summary>
    Partial Public Class Estimate

        ''' <summary>
        ''' MinColsFormatting.ViewedWhere of the sections of the WBS feature: its formatting is
        ''' copied from the general view into the WBS view.
        ''' </summary>
        Public Enum FormSection
            WBSFeature = View.General
            BidBulletin = View.WBS
        End Enum

        ''' <summary>
        ''' Builds Gantt1 from the #GANTT# blob of the current progress statement (the reverse of
        ''' SaveGantt) and collapses the groups recorded in #GanttCollapsedGroups#. Without a blob,
        ''' Gantt1 starts empty.
        ''' </summary>
        Public Sub LoadPlanner()
            Dim planner As New Gantt
            Dim blob As Byte() = GetGantt()
            If blob IsNot Nothing Then
                Dim xml As Byte() = MyAPI.InflateByteArray(blob)
                If xml IsNot Nothing Then
                    Call New XMLProjectAdapter(planner).LoadXML(Encoding.UTF8.GetString(xml))
                End If
            End If
            Gantt1 = planner

            CollapsedGanttGroups = New List(Of String)
            ' A planner never saved has no #GanttCollapsedGroups# yet (30059): nothing is collapsed.
            Dim collapsed As String = ""
            Try : collapsed = GetInformationText("#GanttCollapsedGroups#", False) : Catch ex As QDAPIException : End Try
            If collapsed <> "" Then CollapsedGanttGroups.AddRange(collapsed.Split(","c))
            For Each group As GroupItem In Gantt1.Groups
                If CollapsedGanttGroups.Contains(group.Key) Then group.Collapse()
            Next
        End Sub

        ''' <summary>
        ''' Linked tasks (same BOQLinkedToParent) share their detail, so each gets the sum of the
        ''' internal quantities of its link group, with and without options. An empty
        ''' parentTaskIndex does every group of the progress statement.
        ''' </summary>
        Public Sub RecalcInternalQuantitiesTotals(parentTaskIndex As String)
            Using cmd As New SQLiteCommand("UPDATE BoQ SET " &
                    "BOQInternalQuantityTotal = (SELECT SUM(b.BOQInternalQuantity) FROM BoQ b WHERE b.ProgressStatementItBelongs = BoQ.ProgressStatementItBelongs AND b.BOQLinkedToParent = BoQ.BOQLinkedToParent), " &
                    "BOQInternalQuantityWithOptionsTotal = (SELECT SUM(b.BOQInternalQuantityWithOptions) FROM BoQ b WHERE b.ProgressStatementItBelongs = BoQ.ProgressStatementItBelongs AND b.BOQLinkedToParent = BoQ.BOQLinkedToParent) " &
                    "WHERE ProgressStatementItBelongs = @ProgressStatement AND (@Parent = '' OR BOQLinkedToParent = @Parent)", EstimateConnection)
                cmd.Parameters.AddWithValue("@ProgressStatement", ProgressStatement)
                cmd.Parameters.AddWithValue("@Parent", If(parentTaskIndex, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' The workbook that holds the sheets of the estimate (the overhead workbook).
        ''' </summary>
        Private ReadOnly Property EstimateWorkbook As SpreadsheetGear.IWorkbook
            Get
                Return GetOverheadWorkbook()
            End Get
        End Property

        ''' <summary>
        ''' Defines the name in the workbook, replacing one that exists.
        ''' </summary>
        Private Shared Sub AddToName(name As String, refersTo As String, workbook As SpreadsheetGear.IWorkbook)
            Dim existing As SpreadsheetGear.IName = workbook.Names(name)
            If existing IsNot Nothing Then existing.Delete()
            workbook.Names.Add(name, refersTo)
        End Sub

        ''' <summary>
        ''' The number of joins a view is built with, as the other callers of CreateMinutesView pass.
        ''' </summary>
        Private Shared Function ProgressiveRenumber() As Integer
            Return 60
        End Function

    End Class

End Namespace
