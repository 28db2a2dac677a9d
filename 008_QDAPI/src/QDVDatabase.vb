Imports System.Data.Common

Imports Qdv.CommonApi

Namespace QDAPI
Partial Public MustInherit Class QDVDatabase
    Private _QdvApi As Common

    Private _FullPathToDb As String

    Private _TheKeyInCollection As String

    Protected AllowWritingPrivateVariables As Boolean

    Public ReadOnly Property QdvApi As Common
        Get
            Return _QdvApi
        End Get
    End Property

    ''' <summary>
    ''' Full path to the database. Mainly used for LocalDatabases in the QdvFile.
    ''' </summary>
    Public Property FullPathToDb As String

        Get
            Return _FullPathToDb
        End Get
        Set(value As String)
            _FullPathToDb = value
        End Set
    End Property

    Public ReadOnly Property TheKeyInCollection As String
        Get
            Return _TheKeyInCollection
        End Get
    End Property

    ''' <summary>
    ''' HideCodeInTree True if the ShortFormat of BuildTreeKey must be used in BuildTree, False else
    ''' </summary>
    Public Property HideCodeInTree As Boolean
        Get
            ' Read from the cached settings. Any nonzero stored value means True, and a missing
            ' variable gives False.
            Return GetInformationValue("#USETREESHORTFORMAT#", False)
        End Get
        Set(value As Boolean)
            ' The name starts with "#", so SetInformation rejects it unless this flag is True. The
            ' flag is cleared straight after the write.
            AllowWritingPrivateVariables = True
            Try
                SetInformation("#USETREESHORTFORMAT#", If(value, -1, 0), "", Nothing)
            Finally
                AllowWritingPrivateVariables = False
            End Try
        End Set
    End Property

    ''' <summary>
    ''' True if all the conditions for managing a database are met, False else.
    ''' This value is in the database and can be set by a database manager
    ''' </summary>
    Public Property ManageDatabase As Boolean
        Get
            Return GetInformationValue("#MANAGEDATABASE#", False)
        End Get
        Set(value As Boolean)
            ' Same private-variable write pattern as HideCodeInTree. The value is stored as -1 or
            ' 0.
            AllowWritingPrivateVariables = True
            SetInformation("#MANAGEDATABASE#", If(value, -1, 0), "", Nothing)
            AllowWritingPrivateVariables = False
        End Set
    End Property

    ''' <summary>
    ''' Is the database actually managed?
    ''' </summary>
    Public ReadOnly Property IsManaged As Boolean
        Get
            Return _isManaged
        End Get
    End Property

    ''' <summary>
    ''' True if the database has been opened by a DB manager, False else
    ''' </summary>
    Public ReadOnly Property IsOpenedByManager As Boolean
        Get
            Return _isOpenedByManager
        End Get
    End Property


    Public ReadOnly Property IsEncrypted As Boolean
        Get
            Return _isEncrypted
        End Get
    End Property

    ''' <summary>
    ''' Provider able to open the database
    ''' </summary>
    Public ReadOnly Property DatabaseProvider As String
        Get
            Return _databaseProvider
        End Get
    End Property

    ''' <summary>
    ''' Type of database
    ''' </summary>
    Public ReadOnly Property KindOfBase As String
        Get
            Return _kindOfBase
        End Get
    End Property

    Protected ReadOnly _dbInfo As QDVDatabaseInfo
    Public ReadOnly Property DatabaseInfo As QDVDatabaseInfo
        Get
            Return _dbInfo
        End Get
    End Property

    Protected ReadOnly _conMgr As LorsaTro.Data.ConnectionManager
    Public ReadOnly Property ConMgr As LorsaTro.Data.ConnectionManager
        Get
            Return _conMgr
        End Get
    End Property

    ''' <summary>
    ''' Nothing is opened here; Open must be called before any setting is read. The connection
    ''' manager is the one held by dbInfo, so both share it.
    ''' </summary>
    Public Sub New(qdvApi As Common, fullPathToDb As String, dbInfo As QDVDatabaseInfo, key As String)
        _QdvApi = qdvApi
        Me.FullPathToDb = fullPathToDb
        _dbInfo = dbInfo
        _conMgr = _dbInfo.ConnectionManager
        _TheKeyInCollection = key

    End Sub

    ''' <summary>
    ''' INTERNAL
    ''' </summary>
    Friend Overridable Sub Open()
        ' The order matters. dbInfo is loaded before its connection is opened, and variables are
        ' cached before LoadSettings, so overrides can use GetInformationValue and
        ' GetInformationText.
        _dbInfo.Load()
        _conMgr.OpenConnection()
        LoadVariables()
        LoadSettings()
    End Sub

    ''' <summary>
    ''' INTERNAL
    ''' </summary>
    Protected Sub LoadVariables()
        ' Uses Add on the caches, so two names that differ only by case throw. A second call on
        ' the same instance also throws, because the caches are never cleared.
        Using reader As DbDataReader =
            _conMgr.GetDataReader("SELECT VariableName, VariableValue, VariableText FROM SettingsTable")

            While reader.Read()
                _settingsNumeric.Add(reader.GetString(0).ToUpperInvariant(), reader.GetDouble(1))
                _settingsText.Add(reader.GetString(0).ToUpperInvariant(), reader.GetString(2))
            End While
        End Using

        ' Computed after the loop because it reads the cache. AndAlso skips the role query on
        ' every provider other than SQL Server. ISNULL turns a NULL result from IS_ROLEMEMBER into
        ' 0.
        _isManaged = (_conMgr.Provider = LorsaTro.Data.EProvider.SQLSERVER) AndAlso GetInformationValue("#MANAGEDATABASE#", False)
        _isOpenedByManager = (_conMgr.Provider = LorsaTro.Data.EProvider.SQLSERVER) AndAlso CInt(_conMgr.ExecuteScalar("select ISNULL(IS_ROLEMEMBER ('QdvDatabaseManageDatabaseRole'),0)", Nothing)) = 1
    End Sub

    ''' <summary>
    ''' INTERNAL
    ''' </summary>
    Protected MustOverride Sub LoadSettings()

    ''' <summary>
    ''' Get the the value of a numeric database variable
    ''' </summary>
    ''' <param name="variableName">the name of the database variable</param>
    ''' <param name="defaultValue">the default value if the variable is not already in the database</param>
    ''' <returns>a double value</returns>
    Public Function GetInformationValue(variableName As String, defaultValue As Double) As Double
        ' The name is upper-cased to match the cache keys, so "#manageDatabase#" finds
        ' "#MANAGEDATABASE#".
        Return If(_settingsNumeric.ContainsKey(variableName.ToUpperInvariant()),
            _settingsNumeric(variableName.ToUpperInvariant()),
            defaultValue)
    End Function

    ''' <summary>
    ''' Get the boolean numeric database variable
    ''' </summary>
    ''' <param name="variableName">the variable name</param>
    ''' <param name="defaultValue">the default value if the variable is not already in the database</param>
    ''' <returns>a boolean value</returns>
    Public Function GetInformationValue(variableName As String, defaultValue As Boolean) As Boolean
        ' True is stored as -1 and False as 0, and any nonzero value reads back as True. For
        ' example, 1 or 2.5 both give True.
        Return GetInformationValue(variableName, If(defaultValue, -1, 0)) <> 0
    End Function

    ''' <summary>
    ''' Get the string value of a database variable
    ''' </summary>
    ''' <param name="variableName">the variable name</param>
    ''' <param name="defaultValue">the default value if the variable is not already in the database</param>
    ''' <returns>a string value<para></para>[NEW based VarTableVariable difference]It now removes the space character in the SetInformation</returns>
    Public Function GetInformationText(variableName As String, Optional defaultValue As String = "") As String
        If _settingsText.ContainsKey(variableName.ToUpperInvariant()) Then
            Dim _info = _settingsText(variableName.ToUpperInvariant())
            ' On the Excel provider only, a text of exactly one space comes back as an empty
            ' string. Other providers return it unchanged.
            Return If(_conMgr.Provider = LorsaTro.Data.EProvider.EXCEL AndAlso _info = " ", "", _info)
        Else
            Return defaultValue
        End If

    End Function

    ''' <summary>
    ''' Get a BLOB value of a database variable
    ''' </summary>
    ''' <param name="variableName">the variable name.</param>
    ''' <returns>a Byte() array. Throw QDAPIException(30039) if column not found</returns>
    Public Function GetInformationBlob(variableName As String) As Byte()
        ' Unlike the other getters, this reads the database on every call instead of the cache.
        ' When no row matches, it throws QDAPIException(30039).
        variableName = CaseTrim(String2SQL(variableName, True))

        Dim adapterSetupBase As DbDataAdapter = _conMgr.CreateDataAdapter("SELECT VariableBlob FROM SettingsTable WHERE UPPER(VariableName) = '" & variableName & "'")
        _conMgr.CreateCommandBuilder(adapterSetupBase)
        Dim lSetupBaseDs As New DataSet()
        adapterSetupBase.Fill(lSetupBaseDs, "SettingsTable")
        If lSetupBaseDs.Tables("SettingsTable").Rows.Count = 0 Then
            lSetupBaseDs.Dispose()
            adapterSetupBase.Dispose()
            Throw New QDAPIException(30039)
        End If

        Dim result As Byte() = TryCast(lSetupBaseDs.Tables("SettingsTable").Rows(0)("VariableBlob"), Byte())

        lSetupBaseDs.Dispose()
        adapterSetupBase.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Set the entire value of a database variable.
    ''' Variablesare passed as byte array since if variableText contains blocks of " " char spaces read in VarTableVariable, it could be lost when reading a string value in the VarTableVariable. <para></para>
    ''' </summary>
    ''' <param name="variableName">the variable name</param>
    ''' <param name="variableValue">the variable value</param>
    ''' <param name="variableText">the variable string</param>
    ''' <param name="variableBlob"> the variable array</param>
    Public Sub SetInformation(variableName As String, variableValue As Double, Optional variableText As String = "", Optional variableBlob As Byte() = Nothing)
        variableName = variableName.ToUpperInvariant()
        ' After trimming, an empty name or one starting with "#" is private, so "  #X" counts as
        ' private. Such names throw 30058 unless AllowWritingPrivateVariables is set.
        If Not AllowWritingPrivateVariables AndAlso (Trim(variableName) = "" Or Left(Trim(variableName) & " ", 1) = "#") Then
            Throw New QDAPIException(30058, variableName)
        End If

        ' Update first, matching on UPPER(VariableName) so mixed-case rows are found. When no row
        ' changes, the same command and parameters are reused as an INSERT, which stores the
        ' upper-cased name.
        Using cmd As DbCommand = _conMgr.CreateCommand("UPDATE SettingsTable SET VariableValue = @VariableValue, VariableText = @VariableText, VariableBlob = @VariableBlob WHERE UPPER(VariableName) = @VariableName")
            _conMgr.AddParameter(cmd, "VariableName", DbType.String, 50, variableName)
            _conMgr.AddParameter(cmd, "VariableValue", DbType.[Double], variableValue)
            _conMgr.AddParameter(cmd, "VariableText", DbType.String, 1000, variableText)
            ' A Nothing blob is written as DBNull.
            _conMgr.AddParameter(cmd, "VariableBlob", DbType.Binary, If(CObj(variableBlob), DBNull.Value))
            If cmd.ExecuteNonQuery() = 0 Then
                cmd.CommandText = _conMgr.GetCommandText("INSERT INTO SettingsTable (VariableName, VariableValue, VariableText, VariableBlob) VALUES (@VariableName, @VariableValue, @VariableText, @VariableBlob)")
                cmd.ExecuteNonQuery()
            End If
        End Using
        ' The cache is updated only after the database write returns, so a failing command leaves
        ' the cache unchanged.
        _settingsNumeric(variableName) = variableValue
        _settingsText(variableName) = variableText
    End Sub


    ''' <summary>
    ''' Update or create user defined grid names. Internal method.
    ''' </summary>
    ''' <param name="languages">the list of languages to add (enfr or enfrde)</param>
    ''' <param name="overwrite">true to force overwriting existing text</param>
    ''' <param name="varCols">a connection manager</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub UpdateShownNames(languages As List(Of String), overwrite As Boolean, varCols As Dictionary(Of String, ColumnDefiner))

        'Default Column definers, from common's variables tables
        Dim _Default = New Dictionary(Of String, ColumnDefiner)
        ' Keyed by ColumnId; a duplicate ColumnId in the defaults throws on Add.
        For Each item In Common.DefaultColumnsSettings
            _Default.Add(item.ColumnId, item)
        Next item

        ' get adapter and command builder
        Using cmd As DbCommand = _conMgr.CreateCommand("Update FieldNames Set ShownFieldName = @ShownFieldName, ParentName = @ParentName, SetOfFieldName = @SetOfFieldName Where ColumnID = @ColumnID")
        ' Parameters are created once with placeholder values, then refilled for each column
        ' through UpdateParameterValue.
        _conMgr.AddParameter(cmd, "ShownFieldName", DbType.String, "")
        _conMgr.AddParameter(cmd, "ParentName", DbType.String, "")
        _conMgr.AddParameter(cmd, "SetOfFieldName", DbType.String, "")
        _conMgr.AddParameter(cmd, "ColumnID", DbType.String, "")

        ' Update the field names
        For Each item As ColumnDefiner In varCols.Values
            Dim ColumnIdModified = item.ColumnId
            ' Set matches material reserved word and LorsaTro manufactured column definer
            Dim mat As Boolean = False
            Dim material As Boolean = False
            Dim ShownFieldName As String = item.ShownFieldName
            Dim ParentName As String = item.ParentName
            Dim SetOfFieldName As String = item.SetOfFieldName
            ' A column with a SetOfFields is kept only when it comes from DataMinutesMT or
            ' DataMinutesWF; any other table skips it. A column without a SetOfFields is looked up
            ' with its own id.
            If item.SetOfFields <> "" Then
                Select Case item.FromWhichTable
                    Case FromWhichTableEnum.DataMinutesMT
                        material = True
                    Case FromWhichTableEnum.DataMinutesWF
                    Case Else
                        Continue For
                End Select
                If material Then
                    'This assumption is made according to DataMinuteMT and DataMinutesWF since in there, table column definers from BuildSQLUpdate, Set contains updated MATERIAL. and WORKFORCE. that replace the mask
                    If ColumnIdModified.StartsWith("MATERIAL_") Then mat = True
                    ColumnIdModified = ColumnIdModified.Replace(item.SetOfFields & "_", "MATERIAL_")
                Else
                    If ColumnIdModified.StartsWith("WORKFORCE_") Then mat = True
                    ColumnIdModified = ColumnIdModified.Replace(item.SetOfFields & "_", "WORKFORCE_")
                End If
            End If
            ' Check if tge column exists in default column settings
            If (_Default.ContainsKey(ColumnIdModified)) Then
                ' Tables of the variables are ReadOnly
                Dim _Def As ColumnDefiner = _Default.Item(ColumnIdModified)
                ' Only columns with Allowed = 1 that are not reserved for the system are written.
                ' Their other FieldNames rows stay untouched.
                If (_Def.Allowed = 1 And Not _Def._ReservedForSystem) Then
                    ' Column is allowed => Read text and write it to the FieldNames table
                    ' First, get information
                    For Each lang In languages
                        ' The CultureInfo constructor throws for an unknown culture name.
                        Dim ci As New Globalization.CultureInfo(lang)
                        Dim text = My.Resources.ResourceManager.GetString("Field_" & ColumnIdModified, ci)
                        ' A missing resource is reported and skips only that language. An empty
                        ' resource leaves the shown name as it was.
                        If text Is Nothing Then
                            'This is impossible. If it happens, it is really a ResourceError !
                            Common.MyMsgBoxForAPI(String.Format(My.Resources.ResourceNFieldMissing, item.ColumnId), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                            Continue For
                        ElseIf text <> "" Then
                            ShownFieldName = WriteLocalizedStringToMultiLanguage(text, ShownFieldName, lang, overwrite)
                        End If
                        ' Parent and set names are rewritten only for ids already carrying the
                        ' prefix, and only when the default belongs to MATERIAL or WORKFORCE.
                        If mat Then
                            'Update ParentName & SetOfFieldName
                            Select Case _Def.SetOfFields
                                Case "MATERIAL"
                                    ParentName = WriteLocalizedStringToMultiLanguage(My.Resources.ResourceManager.GetString("MATERIAL", ci), ParentName, lang, overwrite)
                                    SetOfFieldName = WriteLocalizedStringToMultiLanguage(My.Resources.ResourceManager.GetString("MATERIAL", ci), SetOfFieldName, lang, overwrite)
                                Case "WORKFORCE"
                                    ParentName = WriteLocalizedStringToMultiLanguage(My.Resources.ResourceManager.GetString("WORKFORCE", ci), ParentName, lang, overwrite)
                                    SetOfFieldName = WriteLocalizedStringToMultiLanguage(My.Resources.ResourceManager.GetString("WORKFORCE", ci), SetOfFieldName, lang, overwrite)
                            End Select
                        End If
                    Next
                    'Write in database
                    _conMgr.UpdateParameterValue(cmd, "ColumnId", item.ColumnId)
                    _conMgr.UpdateParameterValue(cmd, "ShownFieldName", ShownFieldName)
                    _conMgr.UpdateParameterValue(cmd, "ParentName", ParentName)
                    _conMgr.UpdateParameterValue(cmd, "SetOfFieldName", SetOfFieldName)
                    cmd.ExecuteNonQuery()
                End If
            End If
        Next
        End Using

    End Sub


    ''' <summary>
    ''' Check the necessity and password (if necessary).
    ''' </summary>
    ''' <returns>False if database can be opened, True if the user cannot open it</returns>
    Protected Function CheckEncryption() As Boolean
        ' Returns True to block opening. Both flags are reset first so an earlier call leaves no
        ' state. An exception while reading the settings ends in the empty Catch, and the method
        ' returns False.
        _isEncrypted = False
        _encryptedDbIsAllowed = False
        Try
            _kindOfBase = GetInformationText("#BASEKIND#", "").ToUpper.Trim
            ' Only a PUBLIC base under this exact product name is checked. Every other case
            ' returns False.
            If Me.KindOfBase = "PUBLIC" AndAlso System.Windows.Forms.Application.ProductName = "QDV 7" Then
                'QDV 8 may need a DLL to call
                _requestedEncryptionDll = GetInformationText("#REQUESTEDDLL#", "").Trim
                _databaseProvider = GetInformationText("#PROVIDER#", "").Trim
                Try
                    'The values of _requestedEncryptionDll = "" except in specific case: if it is different to the QDVAPI, in this case, we need probably to call a specific DLL
                    _isEncrypted = True
                    ' The DLL name is compared without regard to case.
                    If _requestedEncryptionDll.ToLower = "EIDClass.DLL".ToLower Then
                        'Open Eid Class
                        Dim [myClass] As New EidClass.CheckEIDAuth
                        [myClass].FileName = IO.Path.GetFileName(FullPathToDb)
                        [myClass].ProductID = ""
                        [myClass].Caller = "QDV" 'Can be "QDV" or "QDAPI"
                        ' If the product id cannot be read, it stays empty.
                        Try
                            [myClass].ProductID = GetInformationText("#PRODUCTID#", "")
                        Catch
                        End Try
                        Try
                            Dim returnedValue = [myClass].CheckAuth()
                            ' "YES" allows opening and "NO" blocks it silently. Any other answer
                            ' is shown to the user, then blocks.
                            If returnedValue = "YES" Then
                                _encryptedDbIsAllowed = True
                            ElseIf returnedValue = "NO" Then
                                Return True
                            Else
                                Common.MyMsgBoxForAPI(My.Resources.ProblemDecryptingdatabase & vbCrLf & vbCrLf & returnedValue, MsgBoxStyle.Exclamation, My.Resources.CannotDecryptDatabase, Nothing)
                                Return True
                            End If
                        Catch ex As Exception
                            Common.MyMsgBoxForAPI(My.Resources.ProblemDecryptingdatabase & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.CannotDecryptDatabase, Nothing)
                            Return True
                        End Try

                    End If
                Catch
                End Try
            End If
        Catch
        End Try
        Return False
    End Function
#Region "(Protect) view creation"
    ''' <summary>
    ''' INTERNAL. Create an updatable database view
    ''' </summary>
    ''' <param name="dbInfo">connection informations</param>
    ''' <param name="query">query</param>
    ''' <param name="fromClause">from clause</param>
    ''' <param name="transaction">optional transaction</param>
    Protected Sub CreateQDVDbView(dbInfo As QDVDatabaseInfo, query As String, fromClause As String, Optional transaction As DbTransaction = Nothing)
        ' create the SQL statement
        Dim sql As String = "SELECT " & query & Chr(13) & Chr(10) &
                            fromClause & If(String.IsNullOrEmpty(dbInfo.Condition), "", String.Format(" WHERE {0}", dbInfo.Condition))
        ' The Using disposes the connection manager taken from dbInfo once the view and triggers
        ' are done.
        Using conMgr As LorsaTro.Data.ConnectionManager = dbInfo.ConnectionManager
            conMgr.OpenConnection()
            ' Replace changes every occurrence of "RowID", including inside longer names. The
            ' quote rewrite only matches '' with a space on both sides.
            If conMgr.Provider = LorsaTro.Data.EProvider.EXCEL Then
                'replace RowID (used in article files) by the IDColName (Used in excel files) in the SQL string
                sql = sql.Replace("RowID", conMgr.IDColName)
                'replace the unicodeless '' by unicode n''
                sql = sql.Replace(" '' ", " n' ' ")
            End If
            ' The first call on an instance creates the view without dropping anything first.
            If _isViewCreated Then
                conMgr.DropViewIfExists(dbInfo.ViewName)
            End If
            conMgr.CreateView(dbInfo.ViewName, sql, True)
            _isViewCreated = True
            ' add insert, delete and update triggers
            If conMgr.IsFileDatabase AndAlso conMgr.TableExists("Articles") AndAlso Not conMgr.IsReadOnly() Then
                conMgr.ExecuteSQLFile(Common.GetEmbeddedFile("CreateSQLiteArticlesTriggers.sql"))
            End If
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Add an item to the tree table
    ''' </summary>
    ''' <param name="item">the family value</param>
    ''' <param name="text">the family text</param>
    ''' <param name="treeId">the tree identifier (not used for file databases)</param>
    Public Sub AddTreeItem(item As String, text As String, Optional treeId As Integer = 1)
        ' File databases get no TreeID column, so treeId is ignored there.
        If _conMgr.IsFileDatabase Then
            _conMgr.ExecuteNonQuery2(String.Format("insert into TreeTable (FamilyValue, FamilyText) values ({0}, {1})", _conMgr.SQLString(item), _conMgr.SQLString(text)))
            Return
        End If
        _conMgr.ExecuteNonQuery2(String.Format("insert into TreeTable (FamilyValue, FamilyText, TreeID) values ({0}, {1}, {2})", _conMgr.SQLString(item), _conMgr.SQLString(text), treeId))
    End Sub

    ''' <summary>
    ''' Get the values of a field starting with a text, with the value of a second field
    ''' </summary>
    ''' <param name="fieldName">the searched field</param>
    ''' <param name="searchText">the beginning of the searched value</param>
    ''' <param name="secondField">the field returned with each value</param>
    ''' <param name="limit">the maximum number of rows</param>
    ''' <returns>a dictionary of the matching values</returns>
    Public Function GetMatchingReferences(fieldName As String, searchText As String, secondField As String, limit As Integer) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        ' Both names are checked against the view before they go into the SQL text. An unknown or
        ' empty name throws ArgumentException.
        If Not AreViewColumns(fieldName, secondField) Then
            Throw New ArgumentException("Unknown field name.")
        End If
        ' File databases use LIMIT and the others use TOP. A "%" is appended to the search text,
        ' so "AB" matches every value starting with "AB".
        Dim sql As String = If(_conMgr.IsFileDatabase,
            String.Format("Select {0}, {1} From {2} Where {3} Like {4} Order By {5} Limit {6}", fieldName, secondField, _dbInfo.ViewName, fieldName, _conMgr.SQLString(searchText & "%"), fieldName, limit),
            String.Format("Select Top {0} {1}, {2} From {3} Where {4} Like {5} Order By {6}", limit, fieldName, secondField, _dbInfo.ViewName, fieldName, _conMgr.SQLString(searchText & "%"), fieldName))
        Using table As DataTable = _conMgr.GetDataTable(sql, Nothing)
            For Each row As DataRow In table.Rows
                ' When first-column values repeat, the first row in sort order is kept. The result
                ' can therefore hold fewer than limit entries.
                If Not result.ContainsKey(row(0).ToString()) Then
                    result.Add(row(0).ToString(), row(1).ToString())
                End If
            Next
        End Using
        Return result
    End Function

    Private Function AreViewColumns(ParamArray columnNames As String()) As Boolean
        ' "Where 1 = 0" returns no rows but still gives the view's column schema.
        ' DataColumnCollection.Contains ignores case.
        Using table As DataTable = _conMgr.GetDataTable(String.Format("Select * From {0} Where 1 = 0", _dbInfo.ViewName), Nothing)
            For Each columnName As String In columnNames
                If String.IsNullOrEmpty(columnName) OrElse Not table.Columns.Contains(columnName) Then
                    Return False
                End If
            Next
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The field-name builder and adapter are disposed first. The view is dropped only while the
    ''' connection is open, because dropping needs it, and the connection is closed last.
    ''' </summary>
    Protected Sub CloseConnection()
        If Me.cmdBuilderFieldNames IsNot Nothing Then
            Me.cmdBuilderFieldNames.Dispose()
        End If
        If Me.daFieldNames IsNot Nothing Then
            If Me.daFieldNames.SelectCommand IsNot Nothing Then Me.daFieldNames.SelectCommand.Dispose()
            Me.daFieldNames.Dispose()
        End If
        If _conMgr.Connection IsNot Nothing AndAlso _conMgr.Connection.State = ConnectionState.Open Then
            _conMgr.DropViewIfExists(_dbInfo.ViewName)
        End If
        _conMgr.CloseConnection(True)
    End Sub

    Public MustOverride Sub Close()

    Public Enum IndexFields As Integer
        Reference = 0
        Description = 1
        Family = 2
        Manufacturer = 3
        UserDefinedField = 4
        ArticleName = 5
    End Enum

End Class
End Namespace
