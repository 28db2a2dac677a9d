Imports System.Data.Common
Imports Unite = QDAPI.CommonFunctions.Unite
Imports CFG = QDAPI.CommonFunctions.Globals
Imports QdvCom = LorsaTro.Common
Imports QdvData = LorsaTro.Data

Namespace QDAPI
Partial Public Class Common

#Region "Database Methods"
    ''' <summary>
    ''' Call this once per table, after the table exists. The statements have no IF NOT EXISTS, so
    ''' running them again fails because the index name is already taken.
    ''' </summary>
    Public Shared Sub CreateGroupIndexes(ByVal TableName As String, ByVal conMgr As QdvData.ConnectionManager)


        ' No transaction wraps these statements. If one fails, the indexes built before it stay
        ' and the exception goes to the caller.
        Using cmd As DbCommand = conMgr.CreateCommand

            ' The timeout is in seconds, so each index build may run for up to five minutes before
            ' it is cut off.
            cmd.CommandTimeout = 300
            Select Case TableName
                Case "Groups"
                    ' Each of these five indexes leads with a different field and then lists the
                    ' other four. A search or sort on any one of these fields can therefore start
                    ' from its own index.
                    cmd.CommandText = "CREATE INDEX IndexOnDescription ON Groups (Description, Reference, Manufacturer, Family, UserDefinedField)"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "CREATE INDEX IndexOnFamily ON Groups (Family, Description, Reference, Manufacturer, UserDefinedField)"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "CREATE INDEX IndexOnReference ON Groups (Reference, Description, Manufacturer, Family, UserDefinedField)"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "CREATE INDEX IndexOnManufacturer ON Groups (Manufacturer, Description, Reference, Family, UserDefinedField)"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "CREATE INDEX IndexOnUserDefinedKey ON Groups (UserDefinedField, Description, Reference, Manufacturer, Family)"
                    cmd.ExecuteNonQuery()

                Case "xTendedFieldData"
                    ' An item holds at most one value per extended column, so a second row for the
                    ' same IDInGroups and ColumnId is rejected at insert.
                    cmd.CommandText = "CREATE UNIQUE INDEX IndexOnXtended ON xTendedFieldData (IDInGroups, ColumnId)"
                    cmd.ExecuteNonQuery()

                ' This table gets no index, and matching it here stops the wrong-name message
                ' below.
                Case "DataOfGroups"

                Case "TreeTable"
                    ' On a server database a FamilyValue may repeat across trees; only the TreeID
                    ' and FamilyValue pair must be unique.
                    If conMgr.IsFileDatabase Then
                        ' the files must be unique in the treeids
                        cmd.CommandText = "CREATE UNIQUE INDEX IndexOnTree ON TreeTable (FamilyValue)"
                    Else
                        cmd.CommandText = "CREATE UNIQUE INDEX IndexOnTree ON TreeTable (TreeID, FamilyValue)"
                    End If
                    cmd.ExecuteNonQuery()

                Case "SettingsTable"
                    cmd.CommandText = "CREATE UNIQUE INDEX IndexOnVariable ON SettingsTable (VariableName)"
                    cmd.ExecuteNonQuery()

                Case "GlobalVars"
                    cmd.CommandText = "CREATE UNIQUE INDEX GlobalVarsIdx ON GlobalVars (VarName)"
                    cmd.ExecuteNonQuery()

                Case "FieldNames"
                    cmd.CommandText = "CREATE UNIQUE INDEX FieldNamesIndex ON FieldNames (ColumnId)"
                    cmd.ExecuteNonQuery()

                Case "Environ"
                    ' An ID only has to be unique within the same ProgressStatementItBelongs
                    ' value.
                    cmd.CommandText = "CREATE UNIQUE INDEX IX_Environ_ID ON Environ (ProgressStatementItBelongs, ID)"
                    cmd.ExecuteNonQuery()

                ' An unknown name only shows a message. Nothing is created and no exception is
                ' raised, so the caller carries on.
                Case Else
                    MyMsgBoxForAPI(My.Resources.INTERNALWRONGA & TableName, MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
            End Select

        End Using
    End Sub

    ''' <summary>
    ''' Every table of the item database that takes an index is listed here, so all of them must
    ''' already exist.
    ''' </summary>
    Public Shared Sub CreateAllGroupIndexes(ByVal conMgr As QdvData.ConnectionManager)
        CreateGroupIndexes("Groups", conMgr)
        CreateGroupIndexes("xTendedFieldData", conMgr)
        CreateGroupIndexes("FieldNames", conMgr)
        CreateGroupIndexes("TreeTable", conMgr)
        CreateGroupIndexes("SettingsTable", conMgr)
        CreateGroupIndexes("GlobalVars", conMgr)
        CreateGroupIndexes("Environ", conMgr)
    End Sub

    ''' <summary>
    ''' Only Rebates_SettingsTable has separate text for file and server databases. The other two
    ''' tables use the same statement for both.
    ''' </summary>
    Public Shared Sub CreateRebatesTable(ByVal TableName As String, ByVal conMgr As QdvData.ConnectionManager)

        Using cmd As DbCommand = conMgr.CreateCommand

            Select Case TableName
                Case "Rebates"
                    cmd.CommandText = "CREATE TABLE Rebates " & _
                    "(RowID INTEGER PRIMARY KEY, Version integer DEFAULT 0 NOT NULL, Date float DEFAULT 2415020.5 NOT NULL, ManufacturerCode nvarchar(50) " & _
                    "DEFAULT '' NOT NULL, SupplierCode nvarchar(50) DEFAULT '' NOT NULL, RebateCode nvarchar(25) DEFAULT '' NOT NULL, Rebate float DEFAULT 0 NOT NULL, " & _
                    "DerogationRebate float DEFAULT 0 NOT NULL, UseDerogation integer DEFAULT 0 NOT NULL, RebateLabel nvarchar(500) DEFAULT '' NOT NULL, " & _
                    "RebateComment nvarchar(1000) DEFAULT '' NOT NULL)"
                    cmd.ExecuteNonQuery()
                Case "Rebates_Header"
                    cmd.CommandText = "CREATE TABLE Rebates_Header (RowID INTEGER PRIMARY KEY, DateOfIssue float DEFAULT 2415020.5 NOT NULL, Date float DEFAULT 2415020.5 NOT NULL, " & _
                    "Version integer DEFAULT 0 NOT NULL, ManufacturerCode nvarchar(50) DEFAULT '' NOT NULL, PreviousManufacturerCode nvarchar(50) DEFAULT '' NOT NULL, " & _
                    "IsSupplier integer DEFAULT 0 NOT NULL, ManufacturerName nvarchar(100) DEFAULT '' NOT NULL, PreviousManufacturerName nvarchar(100) " & _
                    "DEFAULT '' NOT NULL, ApplicableStartDate float DEFAULT 2415020.5 NOT NULL, ApplicableEndDate float DEFAULT 2415020.5 NOT NULL, " & _
                    "GenericInformation blob, IsEncrypted integer DEFAULT 0 NOT NULL, DataEncryption blob, " & _
                    "Comment nvarchar(2000) DEFAULT '' NOT NULL)"
                    cmd.ExecuteNonQuery()
                Case "Rebates_SettingsTable"
                    If conMgr.IsFileDatabase Then
                        ' In SQLite an INTEGER PRIMARY KEY stands in for the rowid, so an insert
                        ' that omits RowID gets the next number.
                        cmd.CommandText = "CREATE TABLE Rebates_SettingsTable " & _
                       "(RowID INTEGER PRIMARY KEY, VariableName nvarchar(25) DEFAULT '' NOT NULL, VariableValue float DEFAULT 0 NOT NULL, " & _
                       "VariableText nvarchar(1000) DEFAULT '' NOT NULL, VariableBlob blob)"
                    Else
                        ' On the server the key is numbered from 1 by IDENTITY, and varbinary(max)
                        ' takes the place of blob.
                        cmd.CommandText = "CREATE TABLE Rebates_SettingsTable (RowID bigint IDENTITY(1,1) PRIMARY KEY," & _
                            "VariableName nvarchar(25) DEFAULT '' NOT NULL,VariableValue float DEFAULT 0 NOT NULL," & _
                            "VariableText nvarchar(1000) DEFAULT '' NOT NULL,VariableBlob varbinary(max))"
                    End If
                    cmd.ExecuteNonQuery()

                Case Else
                    MyMsgBoxForAPI(My.Resources.INTERNALWRONGA & TableName, MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
            End Select

        End Using
    End Sub


    Public Shared Function ReplaceSingleQuotes4SQL(ByVal InputString As String, ByVal RemoveTrailingBlanks As Boolean) As String
        Return CommonFunctions.String2SQL(InputString, RemoveTrailingBlanks)

    End Function

    ' Returns a string which is suitable for SQL database.(same as:Replace(Format$(Task%.SchedCost, , vbFalse), ",", "."))
    Public Shared Function Float2SQLString(ByVal InputFloat As Double) As String

        Return CommonFunctions.FormatWithDot(InputFloat)

        ' not return 0 OR 1 !!!!!!!!
    End Function

    ' Returns a number that SQLite can accept. Not True OR False Keywords.TRUE CHECKS OK.
    Public Shared Function Bool2SQLValue(ByVal InputBoolean As Boolean) As Integer

        If InputBoolean Then Return 1 Else Return 0

        ' not return True OR False !!!!!!
    End Function

    ' Returns a string which is suitable for SQL database.(just there as a couterpart for  float2sql)
    ' It only uses the CFG.SQLITEDATEFORMAT format
    ' Note that dates are really REAL INTEGER in SQLite, and TEXT in SQLite! But we
    ' do not care, this function can be used with SQLITE only!
    Public Shared Function Date2SQLString(ByVal InputDate As Date) As String
        Return CommonFunctions.Date2SQL(InputDate)
    End Function


    ' input any string, out an empty string if string was null or nothing
    Friend Shared Function AvoidNullStrings(ByVal InputField As Object) As String
        Return CommonFunctions.EnsureNotNullString(InputField)
    End Function

    '
    ' NOT TO BE USED FOR ANYTHING  : This is an internal to be used with
    ' the internal database management functions : adds ,removes and updates
    ' and makes it fit the FIELDSPEC requirements
    ' the string provided (its length) If str
    ' is too long it is truncated
    ' if null or =nothing then it returns an empty string
    ' only used to make strings fit the FIELDS specifications
    Friend Shared Function StringThatFits(ByVal InputString As String, ByVal Length As Integer) As String
        Return CommonFunctions.SetLength(InputString, Length)

    End Function


    '
    ' Returns the first 18 digits representing up to 6 levels in the tree (UP TO 999 NODES BROTHERS PER LEVEL)
    '
    Public Shared Function SignificantPart(ByVal Task24Chars As String) As String

        Return CommonFunctions.GetSignificantPart(Task24Chars)

    End Function

    '
    ' Returns the level of depth in the tree (up to 6)
    '
    Public Shared Function SignificantLevel(ByVal Task24Chars As String) As Integer

        Return CommonFunctions.GetLevel(Task24Chars)

    End Function



#End Region


    ' <summary>
    ' Gets the short user name (25 chars max), replacing the function available in VB6
    ' </summary>
    Public Shared Function GetTheUserName() As String
        Dim UserName As String = Environment.UserName
        ' Names longer than 25 characters are cut, so a 30-character name keeps its first 25.
        If UserName.Length > 25 Then
            UserName = UserName.Substring(0, 25)
        End If
        Return UserName
    End Function

    ' <summary>
    ' Returns the number of a column in spreadsheet
    ' </summary>
    Public Shared Function GetColumnAsNumber(ByVal ColumnAsLetters As String) As Integer
        Return CType(QdvCom.CommonUtility.GetColumnAsNumber(ColumnAsLetters), Integer)

    End Function

    ' <summary>
    ' Returns the letters for a column in spreadsheet
    ' </summary>
    Public Shared Function GetColumnAsLetters(ByVal ColumnAsNumber As Integer) As String
        Return QdvCom.CommonUtility.GetSpreadsheetLetters(ColumnAsNumber)
    End Function



End Class
End Namespace
