Imports LorsaTro.Data
Imports System.Data.Common

Public Class CodeRequest
    ''' <summary>
    ''' Prefix shared by every settings row this form reads or writes; SaveData also uses it on its
    ''' own as the name of the row holding the encrypted code.
    ''' </summary>
    Public Const C_PMCODE As String = "PMCODE"

    Public Sub New(dbName As String)


        InitializeComponent()
        ' The database name comes from the caller and is not loaded from settings; it is only sent
        ' with the request.
        Me.txtDBName.Text = dbName
    End Sub

    Private Sub CodeRequest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Stored values are loaded before the ID check, so a saved database ID wins over a new
        ' GUID.
        Me.LoadData()

        If Me.txtDBID.Text.Length = 0 Then
            ' A fresh GUID is kept in memory only; it reaches the settings table when SaveData
            ' runs.
            Me.txtDBID.Text = Guid.NewGuid.ToString
        End If

        Me.CheckValidation()
    End Sub

    ''' <summary>
    ''' Reverses ToNum by reading three-digit groups as byte values, e.g. "065066" gives a two-byte
    ''' array and then "AB". The input length must be a multiple of three.
    ''' </summary>
    Private Function FromNum(strText As String) As String
        Dim bytSource() As Byte
        ReDim bytSource(CInt(Len(strText) / 3 - 1))

        Dim intX As Integer = 1
        For i = 0 To bytSource.Length - 1
            bytSource(i) = CByte(Mid(strText, intX, 3))
            intX = intX + 3
        Next
        FromNum = System.Text.ASCIIEncoding.UTF8.GetString(bytSource)
    End Function

    ''' <summary>
    ''' Writes each UTF-8 byte as three decimal digits, e.g. "AB" becomes "065066", so the URL
    ''' carries only digits.
    ''' </summary>
    Private Function ToNum(strText As String) As String
        Dim strTempo As String = ""

        'conversion des long ("0")
        Dim bytSource() As Byte = System.Text.ASCIIEncoding.UTF8.GetBytes(strText)
        For i = 0 To bytSource.Length - 1
            strTempo = strTempo & Format(bytSource(i), "000")
        Next
        ToNum = strTempo
    End Function

    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles txtCompany.TextChanged, txtRequestorName.TextChanged, txtRequestorTel.TextChanged, txtRequestorEmail.TextChanged
        Me.CheckValidation()
    End Sub

    ''' <summary>
    ''' Strips non-digit characters from the user count. When it finds one, it removes every copy of
    ''' that character. Setting Text raises this handler again, so the next bad character is handled
    ''' in that call. For example, "1a2b" becomes "12b" and then "12".
    ''' </summary>
    Private Sub TextBox5_TextChanged(sender As Object, e As EventArgs) Handles txtMaxNoOfUsers.TextChanged
        Dim lngCounter As Integer = 0
        Dim strTemp As String = Me.txtMaxNoOfUsers.Text

        For lngCounter = 1 To Len(strTemp)
            Select Case Mid(strTemp, lngCounter, 1)
                Case Is < "0"
                    Me.txtMaxNoOfUsers.Text = strTemp.Replace(Mid(strTemp, lngCounter, 1), "")
                    ' The value is past any real length, so the caret goes to the end of the text.
                    Me.txtMaxNoOfUsers.SelectionStart = 1000
                    Exit For

                Case Is > "9"
                    Me.txtMaxNoOfUsers.Text = strTemp.Replace(Mid(strTemp, lngCounter, 1), "")
                    Me.txtMaxNoOfUsers.SelectionStart = 1000
                    Exit For
            End Select
        Next

        Me.CheckValidation()
    End Sub

    ''' <summary>
    ''' Enables the request controls only when all five fields hold non-blank text and the user
    ''' count converts with CInt. A conversion failure lands in the Catch and disables the controls.
    ''' </summary>
    Private Sub CheckValidation()
        If Len(Trim(Me.txtCompany.Text)) > 0 And Len(Trim(Me.txtRequestorName.Text)) > 0 And Len(Trim(Me.txtRequestorTel.Text)) > 0 And Len(Trim(Me.txtRequestorEmail.Text)) > 0 And Len(Trim(Me.txtMaxNoOfUsers.Text)) > 0 Then
            Try
                Dim intTempo As Integer = CInt(Trim(Me.txtMaxNoOfUsers.Text))
                Me.btnSendRequest.Enabled = True
                Me.txtCode.Enabled = True
                Me.Label10.Enabled = True

                ' Writing a code is allowed only when it has exactly 24 characters, checked after
                ' the digit filter.
                If Len(Me.txtCode.Text) = 24 Then
                    Me.btnWriteCode.Enabled = True
                Else
                    Me.btnWriteCode.Enabled = False
                End If
            Catch ex As Exception
                Me.btnSendRequest.Enabled = False
                Me.btnWriteCode.Enabled = False
                Me.txtCode.Enabled = False
                Me.Label10.Enabled = False
            End Try
        Else
            Me.btnSendRequest.Enabled = False
            Me.btnWriteCode.Enabled = False
            Me.txtCode.Enabled = False
            Me.Label10.Enabled = False
        End If
    End Sub

    Private Sub btnSendRequest_Click(sender As Object, e As EventArgs) Handles btnSendRequest.Click
        Try
            ' Every value is digit-encoded by ToNum. The sim flag uses CInt(True) = -1, so a
            ' checked box sends ToNum("-1") = "045049", and an unchecked one sends "048".
            Process.Start("http://www.licensing.example/scripts/pmlicensing/pmlicensing.aspx?dbn=" & ToNum(Trim(Me.txtDBName.Text)) _
                          & "&dbid=" & ToNum(Trim(Me.txtDBID.Text)) _
                          & "&company=" & ToNum(Trim(Me.txtCompany.Text)) _
                          & "&name=" & ToNum(Trim(Me.txtRequestorName.Text)) _
                          & "&telephone=" & ToNum(Trim(Me.txtRequestorTel.Text)) _
                          & "&email=" & ToNum(Trim(Me.txtRequestorEmail.Text)) _
                          & "&nbusers=" & ToNum(Trim(Me.txtMaxNoOfUsers.Text)) _
                          & "&gc=0" _
                          & "&sim=" & ToNum((CInt(Me.rbSimultaneous.Checked)).ToString))
        Catch ex As Exception
            MsgBox(String.Format(My.Resources.MsgBoxCodeRequestError, vbCrLf, ex.Message), MsgBoxStyle.Critical, My.Resources.Erreur)
        End Try

        ' Runs after the Try, so the entered details are stored even when opening the URL failed.
        Me.SaveData(userData:=True)
    End Sub

    ''' <summary>
    ''' Rewrites the stored request fields in one transaction, so they are all committed together or
    ''' the transaction is not committed. With userData True, the LIKE pattern "PMCODE_%" needs at
    ''' least one character after the prefix, which keeps the bare PMCODE row. With userData False,
    ''' "PMCODE%" deletes that row too, and it is then rewritten below.
    ''' </summary>
    Private Sub SaveData(ByVal userData As Boolean)
        Try
            Using conMgr As ConnectionManager = MainModule.LicensingConMgr()
                conMgr.OpenConnection()

                Using tn As DbTransaction = conMgr.BeginTransaction
                    ' The same command object is reused after the delete: its text is swapped and
                    ' its parameters are filled for each insert.
                    Using cmd As DbCommand = conMgr.CreateCommand(String.Format("DELETE FROM settings WHERE variablename LIKE {0}", SQLString(C_PMCODE & If(userData = True, "_%", "%"))), tn)
                        cmd.ExecuteNonQuery()
                        cmd.CommandText = "INSERT INTO settings (variablename, variablevalue, variabletext) VALUES (?variablename,?variablevalue,?variabletext)"

                        ' The parameters are created once here; insertSetting only assigns their
                        ' values.
                        CommandAddParameter(cmd, "variablename", "")
                        CommandAddParameter(cmd, "variablevalue", 0)
                        CommandAddParameter(cmd, "variabletext", "")
                        Me.insertSetting(cmd, "PMCODE_COMPANY", 0, Me.txtCompany.Text)
                        Me.insertSetting(cmd, "PMCODE_REQUESTORNAME", 0, Me.txtRequestorName.Text)
                        Me.insertSetting(cmd, "PMCODE_REQUESTORTEL", 0, Me.txtRequestorTel.Text)
                        Me.insertSetting(cmd, "PMCODE_REQUESTOREMAIL", 0, Me.txtRequestorEmail.Text)
                        ' CDbl succeeds here because CheckValidation only enables the buttons once
                        ' CInt accepted this text.
                        Me.insertSetting(cmd, "PMCODE_MAXNOOFUSERS", CDbl(Me.txtMaxNoOfUsers.Text), "")
                        Me.insertSetting(cmd, "PMCODE_SIMULTANEOUS", CInt(Me.rbSimultaneous.Checked), "")

                        'cripter le numero DB_ID
                        Me.insertSetting(cmd, "PMCODE_DBID", 0, Crypto2.encryptString(Me.txtDBID.Text))

                        If userData = False Then
                            ' The code row holds company, user count and CStr of the checkbox
                            ' ("True" or "False") joined by "|", then encrypted.
                            Dim strCode As String = Crypto2.encryptString(Trim(Me.txtCompany.Text) & "|" & Trim(Me.txtMaxNoOfUsers.Text) & "|" & CStr(Me.rbSimultaneous.Checked))
                            Me.insertSetting(cmd, CodeRequest.C_PMCODE, 0, strCode)
                        End If
                    End Using

                    ' Any exception before this line skips the commit, and disposing the
                    ' transaction leaves the deletes and inserts uncommitted.
                    tn.Commit()
                End Using
            End Using

            'faut reloader les settings
            If userData = False Then
                ' Only a confirmed code changes the in-memory licence mode; a plain request leaves
                ' it alone.
                MainModule.settings.LicenseUsersSim = Me.rbSimultaneous.Checked
            End If

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the three parameters prepared in SaveData and runs one insert per call.
    ''' </summary>
    Private Sub insertSetting(ByVal cmd As DbCommand, variableName As String, variableValue As Double, variableText As String)
        cmd.Parameters.Item("@variablename").Value = variableName
        cmd.Parameters.Item("@variablevalue").Value = variableValue
        cmd.Parameters.Item("@variabletext").Value = variableText

        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Fills the form from every settings row whose name starts with the prefix. Names are
    ''' upper-cased before matching, and rows not listed below, including the bare PMCODE row, are
    ''' ignored.
    ''' </summary>
    Private Sub LoadData()
        Try
            Using conMgr As ConnectionManager = MainModule.LicensingConMgr()
                conMgr.OpenConnection()

                Using r As DbDataReader = conMgr.GetDataReader(String.Format("SELECT * FROM settings WHERE variablename LIKE {0}", SQLString("PMCODE%")))

                    r.GetOrdinal("variablename")
                    Dim iVariableText As Integer = r.GetOrdinal("variabletext")
                    Dim iVariableValue As Integer = r.GetOrdinal("variablevalue")

                    While r.Read
                        Dim strVariableName As String = r.Item("variablename").ToString.ToUpper

                        Select Case strVariableName
                            Case "PMCODE_DBID"
                                Me.txtDBID.Text = Crypto2.decryptString(r.GetString(iVariableText))

                            Case "PMCODE_COMPANY"
                                Me.txtCompany.Text = r.GetString(iVariableText)

                            Case "PMCODE_REQUESTORNAME"
                                Me.txtRequestorName.Text = r.GetString(iVariableText)

                            Case "PMCODE_REQUESTORTEL"
                                Me.txtRequestorTel.Text = r.GetString(iVariableText)

                            Case "PMCODE_REQUESTOREMAIL"
                                Me.txtRequestorEmail.Text = r.GetString(iVariableText)

                            Case "PMCODE_MAXNOOFUSERS"
                                Me.txtMaxNoOfUsers.Text = CStr(r.GetDouble(iVariableValue))

                            Case "PMCODE_SIMULTANEOUS"
                                ' Any nonzero stored value means simultaneous; the other option
                                ' button is set explicitly to match.
                                Me.rbSimultaneous.Checked = If(r.GetDouble(iVariableValue) = 0, False, True)
                                Me.rbDeclared.Checked = Not Me.rbSimultaneous.Checked
                        End Select
                    End While
                End Using
            End Using
        Catch ex As DatabaseNotAccessibleException
            Utility.HandleGeneralError(ex, True, My.Resources.INFO155 & vbCrLf & vbCrLf & ex.Message)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Same digit-only filter as the user count, followed by a revalidation that can enable the
    ''' write button.
    ''' </summary>
    Private Sub txtCode_TextChanged(sender As Object, e As EventArgs) Handles txtCode.TextChanged
        Try
            Dim lngCounter As Integer = 0
            Dim strTemp As String = Me.txtCode.Text

            For lngCounter = 1 To Len(strTemp)
                Select Case Mid(strTemp, lngCounter, 1)
                    Case Is < "0"
                        Me.txtCode.Text = strTemp.Replace(Mid(strTemp, lngCounter, 1), "")
                        Me.txtCode.SelectionStart = 1000
                        Exit For

                    Case Is > "9"
                        Me.txtCode.Text = strTemp.Replace(Mid(strTemp, lngCounter, 1), "")
                        Me.txtCode.SelectionStart = 1000
                        Exit For
                End Select
            Next

            Me.CheckValidation()
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the UTF-8 byte values of the text, e.g. "AB" gives 65 + 66 = 131, and an empty string
    ''' gives 0.
    ''' </summary>
    Private Function GetSum(strText As String) As Integer
        Dim dblSource() As Byte
        Dim lngTotal As Integer = 0

        dblSource = System.Text.ASCIIEncoding.UTF8.GetBytes(strText)
        For lngCounter = 0 To dblSource.Length - 1
            lngTotal = lngTotal + dblSource(lngCounter)
        Next

        GetSum = lngTotal
    End Function

    ''' <summary>
    ''' Checks the entered code against the current field values.
    ''' </summary>
    Private Sub btnWriteCode_Click(sender As Object, e As EventArgs) Handles btnWriteCode.Click
        Try
            Dim strCode As String = Me.txtCode.Text
            Dim strTemp As String = "0"

            ' Scans from the end for the last "6" and keeps everything before it. If there is no
            ' "6", strTemp stays "0".
            For lngCounter = Len(strCode) To 1 Step -1
                If Mid(strCode, lngCounter, 1) = "6" Then
                    strTemp = Strings.Left(strCode, lngCounter - 1)
                    Exit For
                End If
            Next

            ' Builds the divisor factor from the last two characters followed by the first. For
            ' "1234" this gives "34" & "1" = 341.
            Dim lngAlgoCounter As Long = CLng(Strings.Right(strTemp, 2) & Strings.Left(strTemp, 1))

            ' The middle characters, from the second up to the third from last ("2" in "1234"),
            ' are divided by that factor times the constant, and CLng rounds the result. Codes too
            ' short for this shape raise an exception that the Catch reports.
            Dim lngResult As Long = CLng(CDbl(Mid(strTemp, 2, Len(strTemp) - 3)) / (lngAlgoCounter * 793225886))
            Dim lngTotal As Long = 0
            Dim strCodeModule As String = ""

            ' The expected value is the byte sums of the database ID, company and user count, plus
            ' 15 for simultaneous or 21 for declared.
            lngTotal = GetSum(Trim(Me.txtDBID.Text)) + GetSum(Trim(Me.txtCompany.Text)) + GetSum(Trim(Me.txtMaxNoOfUsers.Text))
            If Me.rbSimultaneous.Checked = True Then
                lngTotal = lngTotal + 15
                strCodeModule = Me.rbSimultaneous.Text
            Else
                lngTotal = lngTotal + 21
                strCodeModule = Me.rbDeclared.Text
            End If

            If lngTotal = lngResult Then
                'enregistrement du caractère
                Me.SaveData(False)
                MsgBox(String.Format(My.Resources.MsgBoxWriteCodeInfo, Trim(Me.txtMaxNoOfUsers.Text)) & " (" & strCodeModule & ")", MsgBoxStyle.Information, My.Resources.MsgBoxWriteCodeInfoTitle)
                ' The form is disposed only after a matching code has been saved.
                Me.Dispose()
            Else
                'affichage d'un message
                MsgBox(My.Resources.MsgBoxWriteCodeError, MsgBoxStyle.Critical, My.Resources.MsgBoxWriteCodeErrorTitle)
                ' The counter is global, so failures add up across openings of this form; the
                ' fifth failure ends the application.
                GBL_PMCODE_ErrorCount = GBL_PMCODE_ErrorCount + 1

                If GBL_PMCODE_ErrorCount >= 5 Then
                    MsgBox(My.Resources.MsgBoxWriteCodeErrorCount, MsgBoxStyle.Critical)
                    End
                End If

                Me.txtCode.Focus()
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
End Class
