''' <summary>
''' Holds column-name strings for two kinds of tables, and builds SQL scripts that create the
''' database and update it from the loaded PMDesc description. CreateSQLScript reads three
''' per-provider template files from the installation folder and walks the tables and columns in
''' PMDesc. It builds each column definition through SQLDataType, SQLDefaultValue and
''' TranslateExpression. The main table also gets history columns and trigger fragments and is
''' formatted with its own template, while the other included tables are joined into one block.
''' Workbook defined names switch UTC times and several template flags, and both finished scripts
''' are written to the application's directory.
''' </summary>
Friend Class ListCols
  Friend Const id As String = "id"
  Friend Const FieldsDisplayed As String = "FieldsDisplayed"
  Friend Const Nnumber As String = "Lnumber"
  Friend Const whoown As String = "whoown"
  Friend Const number = "number"
  ''' <summary>
  ''' Unlike the Const entries, these are Shared fields, so code can reassign their values at run
  ''' time.
  ''' </summary>
  Friend Shared lastchgdate As String = "lastchgdate"
  Friend Shared creationdate As String = "creationdate"
End Class

Friend Class IntCols
  Friend Const id As String = "id"
  Friend Const FieldsDisplayed As String = "FieldsDisplayed"
  Friend Const whoown As String = "whoown"
  Friend Const number = "number"
  Friend Shared lastchgdate As String = "lastchgdate"
  Friend Shared lastchguser As String = "lastchguser"
  Friend Shared creationdate As String = "creationdate"
  Friend Shared projectid As String = "projectid"
End Class

Friend Class CreatePMDatabase
  ''' <summary>
  ''' The dbName, pmUser and psw arguments arrive encrypted and are decrypted first. Each template
  ''' file name ends in the provider name, so a provider with no matching files fails when its
  ''' template is read.
  ''' </summary>
  Public Shared Sub CreateSQLScript(ByVal PMapp As PMApplication, ByVal dbName As String, ByVal pmUser As String, ByVal psw As String, ByVal provider As LorsaTro.Data.EProvider)
    dbName = LorsaTro.Common.Crypto.DecryptData(dbName) : pmUser = LorsaTro.Common.Crypto.DecryptData(pmUser) : psw = LorsaTro.Common.Crypto.DecryptData(psw)
    Dim PMinstallationFolder As String = PMApplication.GetInstallationDirectory()
    Dim ScriptFolder As String = PMinstallationFolder & "\CreatePMdatabase\"
    Dim ext As String = String.Concat(provider.ToString, ".sql")
    Dim PMScriptTemplate As String = My.Computer.FileSystem.ReadAllText(ScriptFolder & "\PMCreateDatabaseAndTablesTemplate_" & ext)
    Dim PMcreateTableTemplate As String = My.Computer.FileSystem.ReadAllText(ScriptFolder & "\PMCreateTableTemplate_" & ext)
    Dim PMcreateProjTableTemplate As String = My.Computer.FileSystem.ReadAllText(ScriptFolder & "\PMCreateProjectTableTemplate_" & ext)
    Dim PMScriptFileName As String = PMApplication.GetPMappDirectory(PMapp.PMappName) & "\PMCreateDatabaseScript_" & ext
    Dim scriptTables As New System.Text.StringBuilder(2000)
    Dim projectTableScript As String = ""
    Dim wb As SpreadsheetGear.IWorkbook = PMDesc.Workbook
    ' Both flags default to False when the workbook has no such defined name.
    Dim isVistaOrWin7 As Boolean = CBool(Common.CommonUtility.GetWorkbookDefinedName(wb, "PM_USE_UTC_TIMES", False))
    Dim changeTrackingEnabled As Boolean = CBool(Common.CommonUtility.GetWorkbookDefinedName(wb, "PM_CHANGE_TRACKING_ENABLED", False))
    ' The key is True for tables that have a table-link column, and False sorts before True.
    ' Tables with no foreign keys are therefore emitted first, and the stable sort keeps the
    ' dictionary order within each group.
    For Each t In PMDesc.PMtables.Values.OrderBy(Function(ta) PMDesc.PMcolumns.Values.Any(Function(c) c.TableName = ta.TableName And c.ColumnType = PMColumnType.type_tablelink))
      ' Internal tables, virtual tables and the two named tables are skipped, so they get no
      ' script.
      If Not t.IsInternalTable Then
        If t.IsVirtualTable Then Continue For
        If t.TableName = "eucc_bu" Then Continue For
        If t.TableName = "eucc_currencies" Then Continue For
        Dim tableName As String = t.TableName
        Dim commandText As String = String.Empty
        Dim indexScript As String = String.Empty
        Dim pm_cols_constraint = ""
        Dim PMScriptTable As String = ""
        For Each c In PMDesc.PMcolumns.Values.Where(Function(col) col.TableName = tableName And col.ColumnType <> PMColumnType.type_multipletablelink)
          If Not c.IsComputed AndAlso Not c.IsVirtual Then
            ' Each definition ends with a comma and vbCrLf, three characters that are cut off the
            ' last one before formatting. For example, varchar "name", size 50, on MsSQL_2005
            ' gives "name nvarchar(50) NOT NULL CONSTRAINT DF_tbl_name DEFAULT " followed by the
            ' quoted default.
            commandText &= $"{c.ColumnName} {SQLDataType(provider, c.ColumnType, c.FieldSize)} {SQLDefaultValue(provider, c, c.TableName)},{vbCrLf}"
            ' Indexes are made only for columns with a non-empty Index value, and never for link
            ' columns.
            If Not String.IsNullOrEmpty(c.Index) AndAlso c.ColumnType <> PMColumnType.type_tablelink AndAlso c.ColumnType <> PMColumnType.type_multipletablelink Then
              indexScript &= $"CREATE INDEX IX_{t.TableName}_{c.ColumnName} ON {t.TableName} ({c.ColumnName});{vbCrLf}"
            End If
            ' A link column with no RelatedTable is still created, but it gets no foreign key.
            If c.ColumnType = PMColumnType.type_tablelink AndAlso Not String.IsNullOrEmpty(c.RelatedTable) Then
              pm_cols_constraint &= $"CONSTRAINT FK_{t.TableName}_{c.ColumnName} FOREIGN KEY ({c.ColumnName}) REFERENCES {c.RelatedTable}(id),{vbCrLf}"
            End If
          ElseIf c.IsComputed Then
            ' Computed columns get no type or default. Their expression is stored with an IF(...)
            ' form rewritten as CASE.
            commandText &= $"{c.ColumnName} as ({TranslateExpression(c.ComputedExpression)}),{vbCrLf}"
          End If
        Next
        Dim createHistoryTriggerCommand, changedCols, changedColsBitsDefinition, changedColsBits, changedColsNotBits As String
        changedCols = "" : changedColsBits = "" : changedColsNotBits = "" : changedColsBitsDefinition = "" : createHistoryTriggerCommand = ""
        ' Only the main table gets history definitions, and these loops cover the same stored
        ' columns as above.
        If tableName = PMDesc.MainTableName Then
          For Each c In PMDesc.PMcolumns.Values.Where(Function(col) col.TableName = tableName And col.ColumnType <> PMColumnType.type_multipletablelink)
            If Not c.IsVirtual AndAlso Not c.IsComputed Then
              ' The default constraint is named after the history table, so it does not clash with
              ' the main table's DF_ names.
              changedCols &= $"{vbCrLf}{c.ColumnName} {SQLDataType(provider, c.ColumnType, c.FieldSize)} {SQLDefaultValue(provider, c, c.TableName & "_history")},"
              changedCols &= vbCrLf & c.ColumnName & "_ischanged bit NOT NULL DEFAULT 0,"
              changedColsBits &= c.ColumnName & ", " & c.ColumnName & "_ischanged,"
              changedColsNotBits &= c.ColumnName & ", @" & c.ColumnName & "_ischanged,"
              changedColsBitsDefinition &= "@" & c.ColumnName & "_ischanged bit=0,"
              If c.ColumnType = PMColumnType.type_tablelink Then
                ' Link columns are nullable, so NULL is mapped to -999 and NULL-to-NULL counts as
                ' unchanged.
                createHistoryTriggerCommand &= $"@{c.ColumnName}_ischanged = case when isnull(i.{c.ColumnName},-999) = isnull(d.{c.ColumnName},-999) then 0 else 1 end,"
              Else
                ' For other types a plain comparison is used, so a NULL on either side gives an
                ' unknown result and sets the flag to 1.
                createHistoryTriggerCommand &= $"@{c.ColumnName}_ischanged = case when i.{c.ColumnName} = d.{c.ColumnName} then 0 else 1 end,"
              End If
            End If
          Next
        End If
        ' Trims the final comma and vbCrLf and adds a leading comma, so the constraints follow the
        ' last column definition.
        If Not String.IsNullOrEmpty(pm_cols_constraint) Then pm_cols_constraint = "," & pm_cols_constraint.Substring(0, pm_cols_constraint.Length - 3)
        If tableName = PMDesc.MainTableName Then
          ' Every Substring here assumes at least one stored column. An empty fragment gives a
          ' negative length, and Substring throws.
          PMScriptTable = String.Format(PMcreateProjTableTemplate, t.TableName, commandText.Substring(0, commandText.Length - 3) & vbCrLf & pm_cols_constraint, indexScript, changedCols.Substring(0, changedCols.Length - 1), changedColsBits.Substring(0, changedColsBits.Length - 1), changedColsNotBits.Substring(0, changedColsNotBits.Length - 1), changedColsBitsDefinition.Substring(0, changedColsBitsDefinition.Length - 1), createHistoryTriggerCommand.Substring(0, createHistoryTriggerCommand.Length - 1), If(changeTrackingEnabled, 1, 0))
          projectTableScript = PMScriptTable
        Else
          PMScriptTable = String.Format(PMcreateTableTemplate, t.TableName, commandText.Substring(0, commandText.Length - 3) & vbCrLf & pm_cols_constraint, indexScript)
          scriptTables.Append(PMScriptTable).Append(vbCrLf)
        End If
      End If
    Next
    ' The update script is prefixed with a Use statement, so it runs against the new database.
    Dim PMupdateScript As String = "Use " & dbName & vbCrLf & vbCrLf & My.Computer.FileSystem.ReadAllText(PMinstallationFolder & "\Update_DB\Update_Database_" & ext)
    ' This runs before the values are put in, so getdate() defaults from SQLDefaultValue are also
    ' switched to getutcdate().
    If isVistaOrWin7 Then
      PMScriptTemplate = PMScriptTemplate.Replace("getdate()", "getutcdate()")
      scriptTables = scriptTables.Replace("getdate()", "getutcdate()")
      projectTableScript = projectTableScript.Replace("getdate()", "getutcdate()")
      PMupdateScript = PMupdateScript.Replace("getdate()", "getutcdate()")
    End If
    PMScriptTemplate = PMScriptTemplate.Replace("@USE_UTC_TIMES", If(isVistaOrWin7, "1", "0"))
    PMScriptTemplate = PMScriptTemplate.Replace("@UCC_ENABLED", If(CBool(Common.CommonUtility.GetWorkbookDefinedName(wb, "PM_UCC_ENABLED", False)), "1", "0"))
    PMScriptTemplate = PMScriptTemplate.Replace("@UCC_PSW", SQLString(CStr(Common.CommonUtility.GetWorkbookDefinedName(wb, "PM_UCC_PSW", ""))).Replace("{", "{{").Replace("}", "}}"))
    PMScriptTemplate = PMScriptTemplate.Replace("@ADMIN_PSW", SQLString(LorsaTro.Common.Crypto.EncryptData("")))
    PMScriptTemplate = PMScriptTemplate.Replace("@CHANGE_TRACKING_ENABLED", If(changeTrackingEnabled, "1", "0"))
    ' The flag is inverted: when QDV functions are enabled, which is the default, the template
    ' gets 0.
    PMScriptTemplate = PMScriptTemplate.Replace("@HideQDVEstimateButtons", If(CBool(Common.CommonUtility.GetWorkbookDefinedName(wb, "PM_QDV_FUNCTIONS_ENABLED", True)), "0", "1"))
    ' Format items {0} to {5} are the database, the user, the quoted password, the current time,
    ' the other tables and the project table. Text substituted above also passes through
    ' String.Format, so braces in the password value are doubled to stay literal.
    My.Computer.FileSystem.WriteAllText(PMScriptFileName, String.Format(PMScriptTemplate, dbName, pmUser, SQLString(psw), Date.Now, scriptTables.ToString, projectTableScript), False)
    ' The update script is written beside the creation script, and both overwrite any existing
    ' file.
    My.Computer.FileSystem.WriteAllText(PMApplication.GetPMappDirectory(PMapp.PMappName) & "\Update_Database_" & ext, PMupdateScript, False)
  End Sub

  Private Shared Function SQLDataType(ByVal provider As LorsaTro.Data.EProvider, ByVal colType As PMColumnType, ByVal colSize As Integer) As String
    Select Case colType
      Case PMColumnType.type_varchar
        ' A size of zero or less falls back to nvarchar(1000).
        If colSize > 0 Then
          Return String.Format("nvarchar({0})", CStr(colSize))
        Else
          Return "nvarchar(1000)"
        End If
      Case PMColumnType.type_tablelink, PMColumnType.type_multipletablelink, PMColumnType.type_integer
        Return "int"
      Case PMColumnType.type_float : Return "float(53)"
      Case PMColumnType.type_boolean
        ' Only MsSQL_2005 uses bit; other providers store booleans as smallint.
        If provider = LorsaTro.Data.EProvider.MsSQL_2005 Then
          Return "bit"
        Else
          Return "smallint"
        End If
      Case PMColumnType.type_date : Return "datetime"
      Case PMColumnType.type_memo : Return "varbinary(max)"
      Case Else : Throw New System.NotImplementedException
    End Select
  End Function

  Private Shared Function SQLDefaultValue(ByVal dbType As LorsaTro.Data.EProvider, ByVal PMcol As PMColumn, ByVal tableName As String) As String
    ' On MsSQL_2005 the default gets a named constraint, DF_table_column. Other providers get an
    ' unnamed default.
    Dim retVal As String = String.Format("NOT NULL {0} DEFAULT ", If(dbType = LorsaTro.Data.EProvider.MsSQL_2005, String.Format("CONSTRAINT DF_{0}_{1}", tableName, PMcol.ColumnName), ""))
    Dim strDefaultValue As Object = PMcol.DefaultValue
    Select Case PMcol.ColumnType
      Case PMColumnType.type_varchar
        Return String.Format("{0}{1}", retVal, SQLString(CStr(If(strDefaultValue IsNot Nothing, strDefaultValue, String.Empty))))
      Case PMColumnType.type_tablelink, PMColumnType.type_multipletablelink
        ' Link columns are nullable with no default, which is why the history trigger compares
        ' them through isnull.
        Return "NULL "
      Case PMColumnType.type_integer, PMColumnType.type_float
        Return String.Format("{0}{1}", retVal, CStr(If(strDefaultValue IsNot Nothing, strDefaultValue, 0)))
      Case PMColumnType.type_boolean
        ' An empty default gives 0. Otherwise VB converts True to -1, and Math.Abs turns that into
        ' 1.
        Return retVal & CStr(If(String.IsNullOrEmpty(CStr(strDefaultValue)), 0, Math.Abs(CInt(Common.CommonUtility.String2Boolean(CStr(strDefaultValue), False)))))
      Case PMColumnType.type_date
        Dim dateDefaultValue = MasterConMgr.ToDateTime(strDefaultValue, False)
        ' An empty default becomes getdate(). Any other value is written as a quoted invariant
        ' yyyy-MM-ddTHH:mm:ss literal.
        Return String.Format("{0}{1}", retVal, If(String.IsNullOrEmpty(CStr(strDefaultValue)), "getdate()", SQLString(String.Format("{0}", dateDefaultValue.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)))))
      Case PMColumnType.type_memo
        Return "NULL"
      Case Else : Throw New System.NotImplementedException
    End Select
  End Function

  Private Shared Function TranslateExpression(ByVal ComputedExpression As String) As String
    ComputedExpression = ComputedExpression.Trim
    ' The match ignores case. For example, " IF(a>0,1,2) " is trimmed, Substring(3, Length - 4)
    ' drops "IF(" and ")", and the result is "case when a>0 then 1 else 2 end".
    If ComputedExpression.ToLower Like "if(*)" Then
      Dim innerExpression As String = ComputedExpression.Substring(3, ComputedExpression.Length - 4)
      Dim split() As String = innerExpression.Split(","c)
      ' The split is on every comma, so nested calls or extra commas give a count other than 3,
      ' and the expression is returned unchanged.
      If split.Length = 3 Then
        Return String.Format("case when {0} then {1} else {2} end", split(0), split(1), split(2))
      End If
    End If
    Return ComputedExpression
  End Function
End Class
