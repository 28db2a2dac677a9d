' Lets a list form add, delete and run stored reports and project documents. Non-admin users keep
' report files as plain copies in the application's reports directory. Admin users store them in
' the xlreports table, split into 512 KB chunks. Documents go to the embededdocuments table for
' the current project (TheDocIdentifier), either as a path-only link row or as a zipped copy. The
' selected grid row, CalledFromForm, _isAdmin, OpenFileDialog1.FileName and LastDisplayedNode.Tag
' are shared by these routines and choose what each one reads or writes.
Imports System.Windows.Forms
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports ColumnDragDataGrid
Imports System.IO
Imports System.Net.Mail
Imports LorsaTro.Data
Imports System.Data.Common
Imports CubicOrange.Windows.Forms.ActiveDirectory
Imports LorsaTro.Common
Imports LorsaTro.ManagementBridge
Imports ProMoPlus.Apps
Imports System.Data.SqlClient
Imports Stimulsoft.Report.Dictionary
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Forms
Imports Stimulsoft.Report

Partial Friend Class ListTable
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only the file name part of fullFileName is used, as the stored report name. The bytes copied
    ''' or stored always come from OpenFileDialog1.FileName, so the dialog must hold the chosen file
    ''' when this is called.
    ''' </summary>
    Private Sub AddReport(ByVal fullFileName As String)
        Dim msg As String
        Dim resp As MsgBoxResult

        Dim AllFileName, rptName As String

        rptName = Path.GetFileName(fullFileName)

        ' Non-admin users get a file copy in the reports directory; admins get database rows.
        If Not _isAdmin Then
            '  la racine ne peut être sélectionnée comme répertoire cible
            AllFileName = Path.Combine(PMapp.GetPMappReportsDirectory(), rptName)

            ' The replace prompt uses vbDefaultButton2, so pressing Enter cancels. Any answer but
            ' OK leaves the existing file untouched.
            If File.Exists(AllFileName) Then
                msg = String.Format(My.Resources.QUESTION57, Trim(GetFile(AllFileName)), vbCrLf)
                resp = MsgBox(msg, vbOKCancel + vbQuestion + vbDefaultButton2, My.Resources.QRemplacerLeFichier)
                If resp = MsgBoxResult.Ok Then
                    Try
                        ' Resetting the attributes to Archive clears a read-only flag so the
                        ' delete can succeed. A failure here is ignored because the delete below
                        ' reports its own error.
                        SetAttr(AllFileName, vbArchive)
                    Catch ex As Exception
                    End Try

                    Try
                        ' If the old file cannot be removed, the copy is not attempted.
                        File.Delete(AllFileName)
                    Catch ex As Exception
                        MsgBox(String.Format(My.Resources.INFO280, Trim(GetFile(AllFileName))) & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.RemplacementImpossible)
                        GoTo LeaveAddReport
                    End Try
                Else
                    GoTo LeaveAddReport
                End If
            End If

            Try
                FileCopy(OpenFileDialog1.FileName, AllFileName)
            Catch ex As Exception
                MsgBox(String.Format(My.Resources.INFO281, OpenFileDialog1.FileName, GetPath(AllFileName)) & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.RemplacementImpossible)
                GoTo LeaveAddReport
            End Try

            Return
        Else
            AllFileName = Trim(OpenFileDialog1.FileName)

            ' Every path leaving this block, whether a Return or an exception, disposes the
            ' connection manager and the open transaction.
            Using ConMgr = MasterConMgr
                ConMgr.OpenConnection()

                Using ptrans = ConMgr.BeginTransaction()

                    ' The lookup uses the dialog's SafeFileName, which is the file name without
                    ' its directory.
                    Using cmd = ConMgr.CreateCommand(String.Format("SELECT * FROM xlreports WHERE reportname = {0}", SQLString(OpenFileDialog1.SafeFileName)), ptrans)
                        Using dad = ConMgr.CreateDataAdapter()
                            Dim xlreport As New DataTable

                            dad.SelectCommand = cmd
                            xlreport.Rows.Clear()
                            dad.Fill(xlreport)
                            ' With no existing rows, the replace prompt and delete are skipped and
                            ' the code jumps straight to the insert.
                            If xlreport.Rows.Count = 0 Then
                                '  Le xlreport n'existe pas dans la BDD.  On n'as donc pas le choix de l'ajouter.
                                GoTo LeReportEstNouveau
                            End If

                            msg = String.Format(My.Resources.QUESTION59, rptName, vbCrLf)
                            resp = MsgBox(msg, vbQuestion + vbYesNo + vbDefaultButton2, My.Resources.QRemplacerLeFichier)
                            ' Declining returns before Commit, so nothing written in this
                            ' transaction is kept.
                            If resp <> MsgBoxResult.Yes Then
                                Return
                            End If

                            ' Deleting by report name removes every chunk of the old version, so
                            ' old and new chunks are never mixed under one name.
                            cmd.CommandText = String.Format("DELETE FROM xlreports WHERE reportname = {0}", SQLString(rptName))
                            Try
                                cmd.ExecuteNonQuery()
                            Catch ex As DbException
                                MsgBox(My.Resources.ImpossibleDeSupprimerLeFichierDeLaBase & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, My.Resources.SuppressionImpossible)
                                Return
                            End Try
LeReportEstNouveau:
                            ' The button and grid stay disabled while the chunks are written. Both
                            ' exits below re-enable the grid and call SetButtons.
                            btnCreateRepOrDoc.Enabled = False '  enlever le button de la liste d'accès pendant la phase d'inscription du fichier (sauvegarde)
                            dgList.Enabled = False '  idem datagrid

                            '  retrieve table structure
                            cmd.CommandText = "SELECT * FROM xlreports"      '  At this point there is no reason to have where clause
                            ' Attaching a command builder lets dad.Update generate the INSERT for
                            ' rows added to the DataSet below.
                            dad.SelectCommand = cmd
                            MasterConMgr.CreateCommandBuilder().DataAdapter = dad
                            xlreport.Rows.Clear()
                            dad.Fill(xlreport)

                            '  insert report into database
                            dad.MissingSchemaAction = MissingSchemaAction.AddWithKey

                            Try
                                Dim TotalChunk As Integer
                                Dim CurrentChunk As Integer
                                Dim TotalSize As Integer
                                Dim counterI As Integer
                                Dim ChunkCounter As Integer

                                ' Each stored row holds at most 524,288 bytes of the file.
                                Dim MaxChunkLength As Integer = 512 * 1024   ' 512K -1 record

                                Using frep = New FileStream(AllFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                    ' The whole file is read into memory first, then sliced into
                                    ' chunks.
                                    Dim rpt(frep.Length) As Byte
                                    frep.Read(rpt, 0, frep.Length)

                                    Dim chunkdata As DataSet
                                    Dim streamline As DataRow

                                    CurrentChunk = 1
                                    TotalSize = frep.Length

                                    chunkdata = New DataSet

                                    Dim x = MaxChunkLength

                                    ' TotalChunk only counts iterations; CurrentChunk, starting at
                                    ' 1, drives the byte offsets. For a 1,200,000-byte file the
                                    ' loop runs for 0, 524288 and 1048576, giving three chunks of
                                    ' 524,288, 524,288 and 151,424 bytes. A zero-length file still
                                    ' runs once and stores one empty chunk.
                                    For TotalChunk = 0 To TotalSize Step x

                                        ' Full-size chunks are used while more bytes remain past
                                        ' this chunk's end. Otherwise the chunk holds the
                                        ' remainder, the file length minus the bytes already
                                        ' taken.
                                        If frep.Length > CurrentChunk * MaxChunkLength Then
                                            '  length en octet car ByteArray
                                            ChunkCounter = MaxChunkLength
                                        Else
                                            ChunkCounter = frep.Length - ((CurrentChunk - 1) * MaxChunkLength)
                                        End If
                                        '  ReDim bytearray
                                        Dim br(ChunkCounter - 1) As Byte
                                        counterI = 0

                                        ' This copies bytes (CurrentChunk-1)*512K through that
                                        ' offset plus ChunkCounter-1 into br, starting at index 0.
                                        For i = (CurrentChunk - 1) * MaxChunkLength To ((CurrentChunk - 1) * MaxChunkLength) + (ChunkCounter - 1)  '  -1 because begin at 0
                                            br(counterI) = rpt(i)
                                            counterI = counterI + 1
                                        Next

                                        dad.Fill(chunkdata, "xlreports")
                                        streamline = chunkdata.Tables("xlreports").NewRow

                                        ' Every chunk repeats the report name, owner and dates.
                                        ' Only reportchunk, numbered 1, 2, 3…, and the data
                                        ' differ, so readers must order by reportchunk to rebuild
                                        ' the file.
                                        streamline.Item("reportname") = rptName
                                        streamline.Item("datareport") = br
                                        streamline.Item("reportchunk") = CurrentChunk

                                        ' The owner is the tag of the last displayed tree node,
                                        ' trimmed.
                                        streamline.Item("whoown") = Trim(LastDisplayedNode.Tag)
                                        streamline.Item("document_type") = DocumentType.ReportDoc
                                        streamline.Item("number") = ""
                                        streamline.Item(ListCols.creationdate) = Date.Now
                                        streamline.Item(ListCols.lastchguser) = PMapp.GetChangeUserName()
                                        ' The last-change date is copied from the creation date,
                                        ' so both hold the same instant.
                                        streamline.Item(ListCols.lastchgdate) = streamline.Item(ListCols.creationdate)

                                        chunkdata.Tables("xlreports").Rows.Add(streamline)

                                        ' Each chunk is sent with its own Update before the next
                                        ' slice is built.
                                        dad.Update(chunkdata, "xlreports")

                                        CurrentChunk = CurrentChunk + 1
                                    Next

                                End Using
                            Catch ex As Exception
                                ' On any failure the method returns without Commit, so the earlier
                                ' deletion and the chunks written so far are not committed.
                                MsgBox(My.Resources.ImpossibleDInscrireLeFichierDansLaBase & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, My.Resources.InscriptionImpossible)
                                dgList.Enabled = True
                                Call SetButtons()
                                Return
                            End Try

                            dgList.Enabled = True
                            Call SetButtons()
                            ' The commit happens only after every chunk has been updated.
                            ptrans.Commit()
                            Return
                        End Using
                    End Using
                End Using
            End Using
        End If

LeaveAddReport:
    End Sub

    ''' <summary>
    ''' Returns True only when the link or zipped document has been committed. Returns False for
    ''' cancel, a refused extension, an oversize zip, a declined replace, a missing project or any
    ''' error, each with a message.
    ''' </summary>
    Private Function AddDocument(ByVal fullFileName As String) As Boolean
        Dim msg As String
        Dim resp As MsgBoxResult
        Dim ff As Long
        Dim ttime As Date
        Dim docName As String
        Dim IsLink As Boolean
        Dim ZipFilePath As String = ""

        Try

            docName = Path.GetFileName(fullFileName)

            ' The parameter supplies only the stored name; the file actually linked or zipped is
            ' the dialog's selection.
            fullFileName = Trim(OpenFileDialog1.FileName)

            ' GLB_LinksOrDocuments set to 1 forces a link and set to 2 forces an embedded copy.
            ' Any other value asks the user, where Yes means link, No means embed and Cancel
            ' stops.
            If Not (PMapp.GLB_LinksOrDocuments > 0 And PMapp.GLB_LinksOrDocuments <= 2) Then
                resp = MsgBox(String.Format(My.Resources.INFO273, vbCrLf), vbQuestion + MsgBoxStyle.YesNoCancel, My.Resources.INFO274)
            Else
                If PMapp.GLB_LinksOrDocuments = 1 Then
                    resp = MsgBoxResult.Yes
                Else
                    resp = MsgBoxResult.No
                End If
            End If

            If resp = MsgBoxResult.Yes Then
                IsLink = True
            ElseIf resp = MsgBoxResult.No Then
                IsLink = False

                'Check extension against allowed ones
                If Not IsAllowedDocExtension(fullFileName) Then
                    MessageBox.Show(My.Resources.MsgBoxDisallowedExtension, My.Resources.MsgBoxDisallowedExtensionTitle, MessageBoxButtons.OK)
                    Return False
                End If


                'Create the zip file
                ZipFilePath = Path.GetTempFileName()
                ' The single file is zipped into a fresh temp file. The Finally block removes it
                ' on every exit.
                ZipUtility.NewZip(ZipFilePath, New String() {fullFileName}, "", Nothing, 4)

                'Check size for Zip File
                ff = CLng(New FileInfo(ZipFilePath).Length / 1024)
                'File Size in K. Now check for max size
                If ff / 1024 > PMapp.GLB_DOC_MAX_ZIP_FILESIZE Then
                    MessageBox.Show(My.Resources.MsgBoxAboveMaxFileSize, My.Resources.MsgBoxAboveMaxFileSizeTitle, MessageBoxButtons.OK)
                    Return False
                End If
            ElseIf resp = MsgBoxResult.Cancel Then
                Return False
            End If

            Using ConMgr = MasterConMgr
                ConMgr.OpenConnection()

                Using ptrans = ConMgr.BeginTransaction()
                    ' The LEFT JOIN returns the project row even without a document. No row means
                    ' the project id does not exist. A non-null estimatenumber means chunk 1 of a
                    ' same-named document is already stored.
                    Using cmd = MasterConMgr.CreateCommand(String.Format("SELECT p.id, d.estimatenumber FROM projects p LEFT JOIN embededdocuments d ON p.id = d.estimatenumber AND d.filename = {1} and d.reportchunk = 1 WHERE p.id = {0}", TheDocIdentifier, SQLString(Trim(docName))), ptrans)
                        Using dad = MasterConMgr.CreateDataAdapter()
                            Dim embededdocuments As New DataTable
                            dad.SelectCommand = cmd

                            '  insert the file
                            dad.Fill(embededdocuments)
                            If embededdocuments.Rows.Count > 0 Then
                                If Not IsDBNull(embededdocuments.Rows(0).Item("estimatenumber")) Then
                                    ' ligne existe dans la BDD
                                    msg = String.Format(My.Resources.QUESTION55, docName, vbCrLf)
                                    resp = MsgBox(msg, vbQuestion + vbYesNo + vbDefaultButton2, My.Resources.QUESTION56)
                                    If resp = MsgBoxResult.Yes Then   'Replace
                                        ' The replace removes every row with this name for the
                                        ' project before the new row is added.
                                        cmd.CommandText = String.Format("DELETE FROM embededdocuments WHERE estimatenumber = {0} AND filename = {1}", TheDocIdentifier, SQLString(Trim(docName)))
                                        Try
                                            cmd.ExecuteNonQuery()
                                        Catch ex As DbException
                                            MsgBox(My.Resources.INFO275 & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, My.Resources.SuppressionImpossible)
                                            Return False
                                        End Try
                                    Else
                                        Return False
                                    End If
                                End If
                            Else
                                ' This exception is caught below and shown with its own
                                ' project-missing message.
                                Throw New ProjectNotExistsException
                            End If

                            ' WHERE 1=2 returns no rows, so the fill only gives the adapter the
                            ' table's column layout.
                            cmd.CommandText = "SELECT * FROM embededdocuments WHERE 1=2"
                            dad.SelectCommand = cmd

                            Dim embededdocument As DataSet

                            MasterConMgr.CreateCommandBuilder().DataAdapter = dad
                            embededdocuments.Rows.Clear()

                            dad.Fill(embededdocuments)

                            dad.MissingSchemaAction = MissingSchemaAction.AddWithKey

                            ttime = Now

                            If IsLink Then
                                ' An apostrophe in the name or path stops the link before any
                                ' insert. Returning here leaves any replace-deletion uncommitted.
                                If InStr(docName, "'") > 0 Or InStr(fullFileName, "'") > 0 Then
                                    MsgBox(My.Resources.INFO276, MsgBoxStyle.Exclamation, My.Resources.INFO277)
                                    Return False
                                Else
                                    ' A link row stores only the full path, as chunk 1 with
                                    ' iszipped "no" and size 0; no file content is saved.
                                    cmd.CommandText = "INSERT INTO embededdocuments (estimatenumber, filename, filepath, reportchunk, iszipped, size, username, date, whoown, document_type, lastchguser) VALUES (?estimatenumber,?filename,?filepath,?reportchunk,?iszipped,?size,?username,?docdate, ?whoown, ?document_type, ?lastchguser)"
                                    CommandAddParameter(cmd, "?estimatenumber", TheDocIdentifier)
                                    CommandAddParameter(cmd, "?filename", docName)
                                    CommandAddParameter(cmd, "?filepath", fullFileName)
                                    CommandAddParameter(cmd, "?reportchunk", 1)
                                    CommandAddParameter(cmd, "?iszipped", "no")
                                    CommandAddParameter(cmd, "?size", 0)
                                    CommandAddParameter(cmd, "?username", PMapp.GetChangeUserName())
                                    CommandAddParameter(cmd, "?docdate", ttime)
                                    CommandAddParameter(cmd, "?whoown", Trim(LastDisplayedNode.Tag))
                                    CommandAddParameter(cmd, "?document_type", DocumentType.Document)
                                    CommandAddParameter(cmd, ListCols.lastchguser, PMapp.GetChangeUserName())
                                    cmd.ExecuteNonQuery()
                                End If
                            Else

                                ' The embedded copy is the entire zip in a single row, chunk 1,
                                ' with iszipped "yes", size in KB from ff and an empty filepath.
                                embededdocument = New DataSet

                                dad.Fill(embededdocument, _listTableName)
                                Dim streamline = embededdocument.Tables(_listTableName).NewRow()
                                ' Convert.ToUInt32 throws when TheDocIdentifier is not a
                                ' non-negative number. That exception lands in the general Catch
                                ' and returns False.
                                streamline.Item("estimatenumber") = Convert.ToUInt32(TheDocIdentifier)
                                streamline.Item("filename") = docName
                                streamline.Item("filepath") = ""
                                streamline.Item("datareport") = File.ReadAllBytes(ZipFilePath)
                                streamline.Item("reportchunk") = 1
                                streamline.Item("iszipped") = "yes"
                                streamline.Item("size") = ff
                                streamline.Item("username") = PMapp.GetChangeUserName()
                                streamline.Item("date") = ttime
                                streamline.Item("whoown") = Trim(LastDisplayedNode.Tag)
                                streamline.Item("document_type") = DocumentType.ZipFile
                                streamline.Item("number") = ""
                                streamline.Item(ListCols.creationdate) = ttime
                                streamline.Item(ListCols.lastchguser) = PMapp.GetChangeUserName()
                                streamline.Item(ListCols.lastchgdate) = ttime

                                embededdocument.Tables(_listTableName).Rows.Add(streamline)

                                dad.Update(embededdocument, _listTableName)
                            End If

                            ' The commit comes only after the link insert or the zipped-row update
                            ' has succeeded.
                            ptrans.Commit()
                        End Using
                    End Using
                End Using
            End Using

            Return True
        Catch ex As ProjectNotExistsException
            MessageBox.Show(My.Resources.MsgBox_ProjectNotExists)
            Return False
        Catch ex As Exception
            MsgBox(My.Resources.INFO278 & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, My.Resources.InscriptionImpossible)
            Return False
        Finally
            ' This runs after every Return above as well, so the temp zip never outlives the call.
            Utility.SafeDeleteFile(ZipFilePath)
        End Try

    End Function

    ''' <summary>
    ''' The wait cursor is restored in Finally even when the action throws. Report lists run the
    ''' selected report. Document lists open a directory row by its id and open any other row as a
    ''' document.
    ''' </summary>
    Private Sub btnCreateReport_Activate(sender As Object, e As EventArgs) Handles btnCreateRepOrDoc.Click
        Try

            Me.Cursor = Cursors.WaitCursor

            If CalledFromForm = ListTableEnum.Report Then
                CreateReport()
            ElseIf CalledFromForm = ListTableEnum.Document Then
                If CInt(GetCurrentGridColValue("document_type")) = DocumentType.Directory Then
                    OpenDirectory(Utility.getSelectedItemID(dgList))
                Else
                    OpenDoc()
                End If
            End If

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Three cases are handled. Documents are deleted from embededdocuments for the current
    ''' project. Admins delete report rows from xlreports. Other users delete the report file from
    ''' the reports directory. xput starts as No, so the grid reloads only after a Yes answer.
    ''' </summary>
    Private Sub DeleteReportOrDoc()
        Dim xput As DialogResult = System.Windows.Forms.DialogResult.No, myReportName As String

        If CalledFromForm = ListTableEnum.Document Then
            ' get the name of the selected document
            myReportName = GetCurrentGridColValue("ItemName")

            ' An empty selected name only beeps and leaves xput as No.
            If Len(myReportName) > 0 Then
                xput = MessageBox.Show(String.Format(My.Resources.MsgBoxRemoveEmbDoc, myReportName), My.Resources.QUESTION62, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If xput = System.Windows.Forms.DialogResult.Yes Then
                    Using cn As ConnectionManager = MasterConMgr
                        cn.OpenConnection()
                        '  Le Id est le TheDocIdentifier de la table Project.ID
                        Using cmd = cn.CreateCommand(String.Format("DELETE FROM embededdocuments WHERE estimatenumber = {0} AND filename = {1}", TheDocIdentifier, SQLString(myReportName)))
                            Try
                                cmd.ExecuteNonQuery()
                            Catch ex As DbException
                                MsgBox(My.Resources.INFO284 & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, My.Resources.SuppressionImpossible)
                            End Try
                        End Using
                    End Using
                End If
            Else
                ' Not a valid file
                Beep()
            End If
        ElseIf _isAdmin Then

            ' get the name of the selected report
            myReportName = GetCurrentGridColValue("ItemName")

            If Len(myReportName) > 0 Then
                xput = MessageBox.Show(String.Format(My.Resources.QUESTION63, myReportName), My.Resources.SupprimerReport, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If xput = System.Windows.Forms.DialogResult.Yes Then
                    Using cn As ConnectionManager = MasterConMgr
                        cn.OpenConnection()
                        Using cmd = cn.CreateCommand(String.Format("DELETE FROM xlreports WHERE reportname = {0}", SQLString(myReportName)))
                            Try
                                cmd.ExecuteNonQuery()
                            Catch ex As Exception
                                MsgBox(My.Resources.ImpossibleDeSupprimerLeFichierDeLaBase & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, My.Resources.SuppressionImpossible)
                            End Try
                        End Using
                    End Using
                End If
            Else
                ' Not a valid file
                Beep()
            End If
        Else
            ' In the file branch the name is read straight from the grid cell, without the
            ' empty-name check used by the other branches.
            xput = MessageBox.Show(String.Format(My.Resources.QUESTION66, dgList.Item(dgList.CurrentRowIndex, dgList.IndexByName("ItemName"))), My.Resources.SupprimerReport, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If xput = System.Windows.Forms.DialogResult.Yes Then
                Try
                    ' Clearing read-only is attempted first; its error is reported non-fatally and
                    ' the delete is still tried.
                    SetAttr(Path.Combine(PMapp.GetPMappReportsDirectory(), Trim(dgList.Item(dgList.CurrentRowIndex, dgList.IndexByName("ItemName")))), vbArchive)
                Catch ex As Exception
                    Utility.HandleGeneralError(ex, False, "")
                End Try

                Try
                    File.Delete(Path.Combine(PMapp.GetPMappReportsDirectory(), dgList.Item(dgList.CurrentRowIndex, dgList.IndexByName("ItemName"))))
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "")
                End Try

            End If

        End If

        ' reload later the reports table
        If xput = System.Windows.Forms.DialogResult.Yes Then

            ' The reload follows the confirmation, not the delete's success, so the list is
            ' refreshed even when the delete failed. It uses the currently selected tree node.
            LoadData(CStr(TreeView1.SelectedNode.Tag), False, String.Empty, False)
        End If
    End Sub


    Private Sub DataGrid1_DoubleClick(sender As Object, e As EventArgs) Handles dgList.DoubleClick
        'Create Report
        Try
            ' A double-click runs the same dispatch as the button, with Nothing as sender and
            ' arguments.
            btnCreateReport_Activate(Nothing, Nothing)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub


    ''' <summary>
    ''' Returns silently when the create-report permission is refused. Two reserved names go to
    ''' built-in routines: PMREPORT_STANDARD exports project data and PMREPORT_ProjectDetail builds
    ''' the detail report. Every other name is run as an MRT report or a native report, depending on
    ''' IsMRTReport.
    ''' </summary>
    Private Sub CreateReport()

        If Not PermissionGranted(PMDesc.MainTableName, PMListPermission.CreateReport, True) Then Return

        Dim ReportName = getReportFileName()

        If ReportName = "PMREPORT_STANDARD" Then
            '  Standard report
            Outl.ExportProjectData(False)
            Return
        ElseIf ReportName = "PMREPORT_ProjectDetail" Then
            '  Project detail report
            CreateReportProjectDetail()
            Return
        End If

        If IsMRTReport(ReportName) Then
            CreateMRTReport(ReportName)
        Else
            CreateNatifReport(ReportName)
        End If

    End Sub


End Class
