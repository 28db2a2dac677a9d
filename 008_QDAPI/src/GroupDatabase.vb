' Reads and writes a database of reusable sets, or groups. Each row in Groups is identified by
' reference, description, family, manufacturer and user field. Extra per-column values live in
' xTendedFieldData, and column definitions live in FieldNames. Opening loads those definitions
' into the VarCols map and builds a view that joins the extended values onto each group; every
' group read goes through that view, while WriteGroupInfo splits a field dictionary into one
' Groups update plus one update per extended column. GetGroupInfo can also inflate a group's
' stored workbook, push inputs into its named ranges, raise UserEventTriggering and read field
' overrides and outputs back from it. Most commands join CurrentTransaction, managed by
' BeginTransaction, CommitTransaction and RollbackTransaction, and macros are stored as files in
' the Environ table.
Imports System.Data.Common
Imports System.IO
Imports System.Transactions
Imports SpreadsheetGear
Imports Qdv.CommonApi
Imports LorsaTro.Data

Namespace QDAPI
''' <summary>
''' Instances are reference-counted through OpenCounter and close only when the count reaches zero
''' or a forced close is requested. Whenever FieldNames changes, VarCols must be reloaded with
''' GetColumnDefinitionMap(True) and CreateSetsView rerun, otherwise reads keep selecting the old
''' columns.
''' </summary>
Public Class GroupDatabase

    Inherits QDVDatabase

    ''' <summary>
    ''' Plain holder of descriptive settings; its three date fields default to the moment the object
    ''' is created rather than to an empty date.
    ''' </summary>
    Public Class GeneralInfoArticlesDB
        Public Origin As String = ""
        Public ManufacturerName As String = ""
        Public Comment As String = ""
        Public DateOfIssue As Date = Now
        Public IsPublic As Boolean = False
        Public DatabaseName As String = ""
        Public NumTariff As String = ""
        Public NumCatalog As String = ""
        Public ExpiryDate As Date = Now
        Public ManufacturerTelephone As String = ""
        Public ManufacturerAddress As String = ""
        Public TransferDate As Date = Now
        Public FileName As String = ""
    End Class

    ''' <summary>
    ''' Holder of technical flags, all False or empty by default, with TreeStructureBoundOn starting
    ''' on Reference.
    ''' </summary>
    Public Class TechnicalInfoArticlesDB
        Public ReferenceRecognitionFlag As Boolean = False
        Public RebatesAreExternalFlag As Boolean = False
        Public HandleSuppliersFlag As Boolean = False
        Public UseKMaterial As Boolean = False
        Public UseKWorkforce As Boolean = False
        Public DatabaseIsLocked As Boolean = False
        Public DatabaseIsVirtual As Boolean = False
        Public Encrypted As Boolean = False
        Public Key As String = ""
        Public TreeStructureBoundOn As IndexFields = IndexFields.Reference
        Public ManufacturerCode As String = ""
    End Class

    ''' <summary>
    ''' The values 4 to 7 equal the rows of column 1 that GetGroupInfo reads as Y or N flags on the
    ''' set worksheet: 4 for EmbeddedExcel, 5 for EmbeddedWord, 6 for keeping the full workbook and
    ''' 7 for keeping input fields. Row 10 is where a cancelled Before_Drag_Set writes its message.
    ''' </summary>
    Public Enum RowsInData
        ImportExcelFromSet = 4        'Insertion de fichiers source par l'article parent
        ImportDocFromSet = 5          'Insertion de fichiers source par l'article parent
        ImportFullSetImage = 6
        ImportInputFields = 7
        ImportDocFromArticles = 8
        ImportExcelFromArticles = 9
        DisableMessage = 10
        HideArticleSheet = 11
        ImportSetAsGroup = 12
        ImportHeaderRows = 13
    End Enum

    ''' <summary>
    ''' Value-type record for one free field, with slots for a numeric, text or binary value keyed
    ''' by the field's internal name.
    ''' </summary>
    Public Structure ImageOfFreeFields
        Dim InternalNameOfField As String
        Dim NumericValue As Double
        Dim TextValue As String
        Dim BlobImage As Byte()
    End Structure

    Public Class SuppliersData
        Public Structure SupplierD
            Dim SupplierName As String
            Dim RebateCode As String
            Dim Unit As String
            Dim Currency As String
            Dim PricePerUnit As Double
            Dim Rebate As Double
            Dim ArticleDate As Date
            Dim AlterDate As Date
            Dim LastUserInformation As String
        End Structure

        Public Suppliers() As SupplierD

        Public Sub New()

        End Sub

        ''' <summary>
        ''' ReDim uses Size as the upper bound, so SetSize(3) yields four entries, indexes 0 to 3,
        ''' and any previous entries are discarded because Preserve is not used.
        ''' </summary>
        Public Sub SetSize(ByVal Size As Integer)

            ReDim Suppliers(Size)

        End Sub

    End Class

    ''' <summary>
    ''' Zero-based column indexes on the first worksheet of a set workbook, as read by
    ''' GetArticlesOrGroupsFromGroup; each row of that sheet describes one article or sub-set to
    ''' import.
    ''' </summary>
    Public Const Col2Quantity As Integer = 0
    Public Const Col2Description As Integer = 1
    Public Const Col2Reference As Integer = 2
    Public Const Col2Family As Integer = 3
    Public Const Col2Manufacturer As Integer = 4
    Public Const Col2UserField As Integer = 5
    Public Const Col2Path As Integer = 6
    Public Const Col2SourceDB As Integer = 7
    Public Const Col2SetDepth As Integer = 8
    Public Const Col2GroupID As Integer = 9
    Public Const Col2AlwaysImport As Integer = 10
    Public Const Col2Bold As Integer = 11
    Public Const Col2Italic As Integer = 12
    Public Const Col2Underline As Integer = 13
    Public Const Col2Color As Integer = 14
    Public Const Col2ColorIdx As Integer = 15
    ''' <summary>
    ''' Free fields start at this column and take three columns each, in the order name,
    ''' description, value; the field with index 1 therefore uses columns 19, 20 and 21.
    ''' </summary>
    Public Const Col2Fields As Integer = 16

    ''' <summary>
    ''' Pairs the Groups UPDATE being assembled with the hard column names it sets.
    ''' </summary>
    Private Structure querylist
        Dim Command As DbCommand
        Dim FieldNames As List(Of String)

    End Structure

    ''' <summary>
    ''' Raised by GetGroupInfo with Before_Drag_Set after inputs are pushed into the workbook, and
    ''' with After_Drop_Set at the end. A handler that sets canceled to True on the first event
    ''' causes a message to be written in row 10, column 1 of the worksheet at index 1, if that cell
    ''' is empty.
    ''' </summary>
    Public Event UserEventTriggering(ByVal eventName As String, ByVal Reference As String, ByVal setID As Long, ByVal Workbook As SpreadsheetGear.IWorkbook, ByRef canceled As Boolean)

    ''' <summary>
    ''' Set to True by the macro methods after they change the Environ table; nothing shown here
    ''' resets it.
    ''' </summary>
    Private _IsDirty As Boolean = False
    ''' <summary>
    ''' Loaded from the stored information by LoadSettings; the property setter writes any new value
    ''' straight back.
    ''' </summary>
    Private _CentralizedStorage As Boolean = True
    Private _HideLevels As Int32 = 0

    ''' <summary>
    ''' Starts at 1 for the first opener. Each Close decrements it, and the connection is closed
    ''' only when it reaches zero.
    ''' </summary>
    Friend OpenCounter As Integer = 1

    ''' <summary>
    ''' Nothing outside a transaction; most commands created in this class pass it so they join the
    ''' open transaction.
    ''' </summary>
    Private CurrentTransaction As DbTransaction = Nothing

    ''' <summary>
    ''' Hard column names whose text values are passed through CommonFunctions.CaseTrim before
    ''' GetUpdateString writes them.
    ''' </summary>
    Private CaseTrimNeeded As String() = {"CurrencyMT", "CurrencyOfForcedPrice", "CurrencyOfForcedPriceMT", "CurrencyOfForcedPriceWF", "MaterialKindID", "TimeKindID", "PlannerKindID", "CurrencyPL"}

    Public Sub New(ByVal qdvApi As Common, ByVal fullPathToDb As String, ByVal dbInfo As QDVDatabaseInfo, ByVal key As String)
        MyBase.New(qdvApi, fullPathToDb, dbInfo, key)
    End Sub

    Public Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal value As Boolean)
            _IsDirty = value
        End Set
    End Property

    Public Property CentralizedStorage() As Boolean
        Get
            Return _CentralizedStorage
        End Get
        Set(ByVal value As Boolean)
            _CentralizedStorage = value
            ' The flag is raised only around SetInformation so the reserved #-wrapped key can be
            ' written, and is lowered straight after; CInt(True) stores -1 and CInt(False) stores
            ' 0.
            AllowWritingPrivateVariables = True
            SetInformation("#CentralizedStorage#", CInt(_CentralizedStorage), , Nothing)
            AllowWritingPrivateVariables = False
        End Set
    End Property

    Public Property HideLevels() As Int32
        Get
            Return _HideLevels
        End Get
        Set(ByVal value As Int32)
            _HideLevels = value
            AllowWritingPrivateVariables = True
            ' Same pattern as CentralizedStorage: the value is kept in memory and persisted at
            ' once under its reserved key.
            SetInformation("#HideLevels#", _HideLevels, , Nothing)
            AllowWritingPrivateVariables = False
        End Set
    End Property

    ''' <summary>
    ''' Returns the RowID of the first group whose identifying fields match, ignoring case, or -1
    ''' when none matches. With reference recognition on, only Reference is compared and it must not
    ''' be empty; otherwise all five fields are compared and at least one must be non-empty.
    ''' </summary>
    Public Function GetGroupRowID(ByVal Reference As String, ByVal Description As String, ByVal Family As String, ByVal Manufacturer As String, ByVal UserDefinedField As String) As Long

        Dim retVar As Long = -1
        If Not ReferenceRecognitionFlag Then
            If Reference = "" And Description = "" And Family = "" And Manufacturer = "" And UserDefinedField = "" Then Throw New QDAPIException(30112, "")
        Else
            If Reference = "" Then Throw New QDAPIException(30114, "")
        End If

        Dim cmd As DbCommand = Nothing

        Dim reader As DbDataReader
        If Not ReferenceRecognitionFlag Then
            cmd = _conMgr.CreateCommand("SELECT RowID FROM Groups WHERE UPPER(Reference) = @Reference AND UPPER(Description) = @Description AND UPPER(Family) = @Family AND UPPER(Manufacturer) = @Manufacturer AND UPPER(UserDefinedField) = @UserDefinedField LIMIT 1", CurrentTransaction)

            With cmd
                ' Both sides are uppercased, the column by UPPER and the value by UCase, so the
                ' match ignores case.
                AddParameter2Cmd(cmd, "@Reference", DbType.String, 100, UCase(Reference))
                AddParameter2Cmd(cmd, "@Description", DbType.String, 1000, UCase(Description))
                AddParameter2Cmd(cmd, "@Family", DbType.String, 50, UCase(Family))
                AddParameter2Cmd(cmd, "@Manufacturer", DbType.String, 50, UCase(Manufacturer))
                AddParameter2Cmd(cmd, "@UserDefinedField", DbType.String, 50, UCase(UserDefinedField))
            End With
        Else
            cmd = _conMgr.CreateCommand(_conMgr.GetSelectCommandText("Groups", "RowID", "UPPER(Reference) = @Reference", Nothing, Nothing, 1), CurrentTransaction)

            With cmd
                AddParameter2Cmd(cmd, "@Reference", DbType.String, 100, UCase(Reference))
            End With
        End If

        ' The reader is opened before the Try, so a failing query escapes as the provider's own
        ' exception instead of the wrapped one below.
        reader = cmd.ExecuteReader()

        Try

            If reader.HasRows = True Then

                reader.Read()

                retVar = reader("RowID")

            End If
        Catch
            ' Any failure while reading the row is replaced by a QDAPIException, and the Finally
            ' still closes the reader and disposes the command.
            Throw New QDAPIException(30216)
        Finally
            reader.Close()
            cmd.Dispose()
            reader = Nothing
        End Try

        Return retVar

    End Function

    ''' <summary>
    ''' Inserts a new group after checking that no existing row has the same identity, ignoring
    ''' case, and returns its new RowID. The identity rule matches GetGroupRowID: Reference alone
    ''' under reference recognition, otherwise all five fields.
    ''' </summary>
    Public Function CreateGroup(ByVal Reference As String, ByVal Description As String, ByVal Family As String, ByVal Manufacturer As String, ByVal UserDefinedField As String, ByVal KeepDepths As Boolean) As Long

        Dim retVar As Long = -1
        If Not ReferenceRecognitionFlag Then
            If Reference = "" And Description = "" And Family = "" And Manufacturer = "" And UserDefinedField = "" Then Throw New QDAPIException(30112, "")
        Else
            If Reference = "" Then Throw New QDAPIException(30114, "")
        End If

        Dim cmd As DbCommand
        If Not ReferenceRecognitionFlag Then

            Dim countCmd As DbCommand = _conMgr.CreateCommand("SELECT COUNT(*) FROM Groups WHERE UPPER(Reference) = @Reference AND UPPER(Description) = @Description AND UPPER(Family) = @Family AND UPPER(Manufacturer) = @Manufacturer AND UPPER(UserDefinedField) = @UserDefinedField", CurrentTransaction)
            With countCmd
                AddParameter2Cmd(countCmd, "@Reference", DbType.String, 100, UCase(Reference))
                AddParameter2Cmd(countCmd, "@Description", DbType.String, 1000, UCase(Description))
                AddParameter2Cmd(countCmd, "@Family", DbType.String, 50, UCase(Family))
                AddParameter2Cmd(countCmd, "@Manufacturer", DbType.String, 50, UCase(Manufacturer))
                AddParameter2Cmd(countCmd, "@UserDefinedField", DbType.String, 50, UCase(UserDefinedField))

                Dim count As Object = countCmd.ExecuteScalar()
                countCmd.Dispose()
                ' COUNT(*) comes back as an Object and is compared late-bound; any existing match
                ' stops the method before the insert.
                If count > 0 Then
                    Throw New QDAPIException(30195, "")
                End If
            End With
        Else
            Dim countCmd As DbCommand = _conMgr.CreateCommand("SELECT COUNT(*) FROM Groups WHERE UPPER(Reference) = @Reference", CurrentTransaction)
            With countCmd
                AddParameter2Cmd(countCmd, "@Reference", DbType.String, 100, UCase(Reference))
                Dim count As Object = countCmd.ExecuteScalar()
                countCmd.Dispose()
                If count > 0 Then
                    Throw New QDAPIException(30196, "")
                End If
            End With
        End If

        ' The connection manager's last-insert-ID function is appended as a second statement, so
        ' ExecuteScalar returns the new RowID from the same command and transaction.
        cmd = _conMgr.CreateCommand("INSERT INTO Groups (Reference, Description, Family, Manufacturer, UserDefinedField, LastUserInformation, AlterDate, ArticleDate, KeepDepths) VALUES (@Reference, @Description, @Family, @Manufacturer, @UserDefinedField, @TheUserName, @NewDate, @NewDate, @KeepDepths)" & String.Format(";SELECT {0} as ID", _conMgr.LastInsertIDFncName), CurrentTransaction)
        With cmd

            ' Values are stored with their original case; only the duplicate checks uppercase
            ' them.
            AddParameter2Cmd(cmd, "@Reference", DbType.String, 100, Reference)
            AddParameter2Cmd(cmd, "@Description", DbType.String, 1000, Description)
            AddParameter2Cmd(cmd, "@Family", DbType.String, 50, Family)
            AddParameter2Cmd(cmd, "@Manufacturer", DbType.String, 50, Manufacturer)
            AddParameter2Cmd(cmd, "@UserDefinedField", DbType.String, 50, UserDefinedField)
            AddParameter2Cmd(cmd, "@TheUserName", DbType.String, 50, CommonFunctions.TheUserName)
            ' ArticleDate and AlterDate both receive the same numeric date, so a fresh group
            ' starts with equal creation and change dates.
            AddParameter2Cmd(cmd, "@NewDate", DbType.Double, 8, _conMgr.ToDbDateAsNumber(Now))
            ' Stored as 1 or 0 because the column is an integer; GetGroupInfo turns the stored 1
            ' back into True.
            AddParameter2Cmd(cmd, "@KeepDepths", DbType.Int32, 4, If(KeepDepths, 1, 0))

            Try
                retVar = CInt(cmd.ExecuteScalar())
            Catch ex As Exception
                Throw New QDAPIException(30197, ex)
            Finally
                cmd.Dispose()
            End Try
        End With


        Return retVar

    End Function

    ''' <summary>
    ''' Runs SQL through an existing command. For the Jet4 provider every occurrence of RowID in the
    ''' text becomes ROW_ID, so DELETE FROM Groups WHERE RowID = 5 is sent as DELETE FROM Groups
    ''' WHERE ROW_ID = 5.
    ''' </summary>
    Friend Sub CommandExecNonQuery(ByVal SQLstring As String, ByRef Command As DbCommand)

        If _conMgr.Provider = EProvider.Jet4 Then
            SQLstring = SQLstring.Replace("RowID", "ROW_ID")

        End If
        Command.CommandText = SQLstring
        Command.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Deletes the group row and then its extended field values, both through one command in the
    ''' current transaction. If the first statement fails, the second never runs and the error is
    ''' wrapped.
    ''' </summary>
    Public Sub DeleteGroup(ByVal GroupId As Long)

        Dim cmd As DbCommand = _conMgr.CreateCommand("", CurrentTransaction)

        Try

            CommandExecNonQuery("DELETE FROM Groups WHERE RowID = " & GroupId, cmd)
            CommandExecNonQuery("DELETE FROM xTendedFieldData WHERE IDInGroups = " & GroupId, cmd)

            cmd.Dispose()

        Catch ex As Exception
            cmd.Dispose()
            Throw New QDAPIException(30180, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a typed parameter and attaches it to the command. For Jet4 the @ in the parameter
    ''' name is swapped for the provider's parameter prefix, while the SQL text is left as it is.
    ''' Value is only read, despite being ByRef.
    ''' </summary>
    Public Sub AddParameter2Cmd(ByVal cmd As DbCommand, ByVal ParameterName As String, ByVal ParameterType As DbType, ByVal ParameterSize As Integer, ByRef Value As Object)

        Dim param As DbParameter

        param = cmd.CreateParameter
        If _conMgr.Provider = EProvider.Jet4 Then
            ParameterName = ParameterName.Replace("@", _conMgr.ParameterPrefix)
        End If
        param.ParameterName = ParameterName
        param.DbType = ParameterType
        param.Size = ParameterSize
        param.Value = Value
        cmd.Parameters.Add(param)

    End Sub

    ''' <summary>
    ''' Fetches one binary column for a group directly from its table, bypassing the view, which
    ''' carries only a marker for blobs. Returns Nothing when the column is unknown, is not a blob,
    ''' belongs to another kind of table, or is null in the database.
    ''' </summary>
    Public Function GetGroupInfoBlob(ByVal RowID As Long, ByVal ColumnID As String) As Byte()

        Dim retVar As Byte() = Nothing

        Dim Cmd4Fields As String = ""
        If VarCols.ContainsKey(ColumnID.ToUpper) Then
            Dim colD As ColumnDefiner = VarCols(ColumnID.ToUpper)

            If colD.FieldFormat = FieldFormat.Blob Then
                Select Case colD.FromWhichTable
                    Case FromWhichTableEnum.Minutes
                        ' Groups-table blobs are read by RowID alone; extended blobs also need the
                        ' ColumnID because xTendedFieldData holds one row per group and column.
                        Cmd4Fields = "SELECT " & colD.HardColumnName & " FROM Groups WHERE RowID = " & RowID
                    Case FromWhichTableEnum.DataMinutesExtended
                        Cmd4Fields = "SELECT " & colD.HardColumnName & " FROM xTendedFieldData WHERE IDInGroups = " & RowID & " AND ColumnID = @ColumnID"
                End Select
                If Cmd4Fields <> "" Then
                    Dim Cmd As DbCommand = _conMgr.CreateCommand(Cmd4Fields, CurrentTransaction)
                    If colD.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then AddParameter2Cmd(Cmd, "@ColumnID", DbType.String, 50, colD.ColumnId)
                    Dim result As Object = Cmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                        If colD.FromWhichTable = FromWhichTableEnum.Minutes Then
                            ' SetImage and EmbeddedExcel in Groups may come back as text; such a
                            ' value is treated as Base64 and decoded to bytes before the cast
                            ' below.
                            If colD.HardColumnName = "SetImage" OrElse colD.HardColumnName = "EmbeddedExcel" Then
                                If TypeOf (result) Is String Then
                                    result = Convert.FromBase64String(result)
                                End If
                            End If
                        End If
                        retVar = CType(result, Byte())
                    End If
                End If
            End If
        End If

        Return retVar

    End Function

    ''' <summary>
    ''' Loads the five identifying fields of one group into the ByRef arguments and returns True.
    ''' When the RowID does not exist it returns False and leaves them unchanged. The command runs
    ''' outside CurrentTransaction.
    ''' </summary>
    Private Function GetGroupIndexFields(ByVal ROWID As Long, ByRef Reference As String, ByRef Description As String, ByRef Family As String, ByRef Manufacturer As String, ByRef UserDefinedField As String) As Boolean

        Dim Command4Fields As String = String.Format("SELECT Reference, Description, Family, UserDefinedField, Manufacturer FROM Groups WHERE RowID = {0}", ROWID)
        ' Declared as Object, so HasRows, Read and the indexer are resolved late-bound.
        Dim Reader As Object = _conMgr.CreateCommand(Command4Fields).ExecuteReader

        Try

            If Reader.HasRows Then

                Reader.Read()

                Reference = Reader("Reference")
                Description = Reader("Description")
                Family = Reader("Family")
                Manufacturer = Reader("Manufacturer")
                UserDefinedField = Reader("UserDefinedField")

                Return True
            End If
        Finally
            Reader.Close()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Looks a group up by RowID: resolves its identity, then calls the full overload matching on
    ''' all five fields (IdentifyOn 0). The call passes no input fields, transfers, estimate or
    ''' visibility filter, with quantity 1 and main level on. A missing RowID returns Normal and
    ''' leaves Fields untouched.
    ''' </summary>
    Public Function GetGroupInfo(ByVal RowID As Long, ByRef Fields As Dictionary(Of String, Object), ByVal RawMode As Boolean) As Common.RowType
        Dim reference As String = ""
        Dim Description As String = ""
        Dim family As String = ""
        Dim Manufacturer As String = ""
        Dim UserDefinedField As String = ""
        If GetGroupIndexFields(RowID, reference, Description, family, Manufacturer, UserDefinedField) Then


            ' KeepDepth and wbookset are given throwaway values, so whatever the full overload
            ' writes to them is dropped; when RawMode is True no workbook is opened at all.
            Return GetGroupInfo(reference, Description, family, Manufacturer, UserDefinedField, Nothing, Nothing, Nothing, Fields, False, 0, True, False, Nothing, Nothing, RawMode, 1, False)
        Else
            Return Common.RowType.Normal
        End If
    End Function

    ''' <summary>
    ''' Reads one group through the view into Fields, then, unless RawMode is set, rebuilds its set
    ''' workbook to apply inputs and read overrides. Fields is both request and result: an empty
    ''' dictionary asks for every view column. Otherwise only the listed keys that are known columns
    ''' are kept, and when OnlyVisibleFields is set they also need a position of 0 or more;
    ''' AlterDate, EmbeddedExcel and EmbeddedWord are always kept. The return value tells what
    ''' SetImage now holds.
    ''' </summary>
    Public Function GetGroupInfo(ByVal Reference As String, ByVal Description As String, ByVal Family As String, ByVal Manufacturer As String, ByVal UserDefinedField As String, ByVal InputFields() As Byte, ByVal TransferIn As Dictionary(Of String, Object), ByVal TransferOut As Dictionary(Of String, Object), ByRef Fields As Dictionary(Of String, Object), ByVal OnlyVisibleFields As Boolean, ByVal IdentifyOn As Integer, ByVal mainlevel As Boolean, ByRef KeepDepth As Boolean, ByRef wbookset As IWorkbookSet, ByVal estimate As Estimate, ByVal RawMode As Boolean, ByVal Quantity As Double, ByVal ForUpdateSets As Boolean) As Common.RowType

        ' Stays HeaderOfSet_NoWorkbook when RawMode is set, when the group has no SetImage, or
        ' when Fields has no SetImage key.
        Dim retVar As Common.RowType = Common.RowType.HeaderOfSet_NoWorkbook
        Dim saveDefaultFields As Dictionary(Of String, Object)
        If Not ReferenceRecognitionFlag Then
            If Reference = "" And Description = "" And Family = "" And Manufacturer = "" And UserDefinedField = "" Then Throw New QDAPIException(30112)
        Else
            If Reference = "" Then Throw New QDAPIException(30114)
        End If

        ' The loop below walks this copy because it removes and adds keys of Fields as it goes.
        saveDefaultFields = New Dictionary(Of String, Object)(Fields)

        Dim Command4fields As String = ""
        Dim fieldswasempty As Boolean = False
        Dim SetFieldNamesOfPartialDesignation As New List(Of String)

        ' An empty request selects every view column, and the result loop then adds each one under
        ' its ColumnId.
        If Fields.Count = 0 Then
            Command4fields = Command4fields & "*"
            fieldswasempty = True
        Else
            'Return select of record
            Dim column As String
            For Each column In saveDefaultFields.Keys
                ' These four names are moved to uppercase keys for the read and are put back under
                ' the caller's spelling near the end of the method.
                If column = "TaskInGantt" OrElse column = "Gantt_SetDuration" OrElse column = "Gantt_SetStartDate" OrElse column = "WorkbookID" Then
                    Fields.Remove(column)
                    SetFieldNamesOfPartialDesignation.Add(column)
                    column = column.ToUpper

                    Fields.Add(column.ToUpper, Nothing)
                End If
                ' Quantity is never selected from the database; it can only come from the set
                ' workbook further down.
                If VarCols.ContainsKey(column.ToUpper) AndAlso column <> "Quantity" Then
                    If (OnlyVisibleFields = False OrElse VarCols(column.ToUpper).PositionOfField > -1) Or column = "AlterDate" Or column = "EmbeddedExcel" Or column = "EmbeddedWord" Then
                        Command4fields = Command4fields & ", " & column
                    Else
                        Fields.Remove(column)
                    End If
                Else
                    Fields.Remove(column)
                End If
            Next
            ' KeepDepths is always selected so the ByRef KeepDepth can be set, even when the
            ' caller did not ask for it.
            Command4fields = Command4fields & ", KeepDepths"
        End If

        ' The list was built with a leading comma, as in ", Reference, Description", which is
        ' trimmed here to " Reference, Description".
        Command4fields = Command4fields.TrimStart(","c)

        ' The ID column is prepended unless the caller asked for RowID by name, because _GroupID
        ' is read from it below.
        If Not Fields.ContainsKey("RowID") Then
            Command4fields = String.Format("{0}, {1}", _conMgr.IDColName, Command4fields)
        End If

        Dim ADOreader As DbDataReader = Nothing
        Dim ADOcommand As DbCommand = Nothing
        Dim _GroupID As Long

        If Not ReferenceRecognitionFlag Then
            ' IdentifyOn is a bit mask of fields to leave out of the match: 1 Reference, 2
            ' Description, 4 Family, 8 Manufacturer, 16 UserDefinedField. With IdentifyOn = 5,
            ' only the Description, Manufacturer and UserDefinedField conditions remain in the
            ' WHERE clause.
            If IdentifyOn > 0 Then

                Dim qConditions As String() = {"UPPER(Reference) = UPPER(@Reference)",
                                               "UPPER(Description) = UPPER(@Description)",
                                               "UPPER(Family) = UPPER(@Family)",
                                               "UPPER(Manufacturer) = UPPER(@Manufacturer)",
                                               "UPPER(UserDefinedField) = UPPER(@UserDefinedField)"}
                If (IdentifyOn And 1) <> 0 Then qConditions(0) = ""
                If (IdentifyOn And 2) <> 0 Then qConditions(1) = ""
                If (IdentifyOn And 4) <> 0 Then qConditions(2) = ""
                If (IdentifyOn And 8) <> 0 Then qConditions(3) = ""
                If (IdentifyOn And 16) <> 0 Then qConditions(4) = ""

                Dim i As Integer = 0

                Dim queryCondition As String = ""
                For i = 0 To 4
                    If qConditions(i) <> "" Then
                        If queryCondition = "" Then
                            queryCondition = qConditions(i)
                        Else
                            queryCondition = queryCondition & " AND " & qConditions(i)
                        End If
                    End If
                Next
                ' With all five bits set no condition is left, and that case is rejected.
                If queryCondition = "" Then
                    Throw New QDAPIException(30167)
                End If

                ADOcommand = _conMgr.CreateCommand("SELECT " & Command4fields & " FROM " & _dbInfo.ViewName & " WHERE " & queryCondition, CurrentTransaction)

            Else
                ADOcommand = _conMgr.CreateCommand("SELECT " & Command4fields & " FROM " & _dbInfo.ViewName & " WHERE UPPER(Reference) = UPPER(@Reference) AND UPPER(Description) = UPPER(@Description) AND UPPER(Family) = UPPER(@Family) AND UPPER(Manufacturer) = UPPER(@Manufacturer) AND UPPER(UserDefinedField) = UPPER(@UserDefinedField)", CurrentTransaction)

            End If

            ' Parameters are added only for the conditions still present in the SQL; with
            ' IdentifyOn = 0 all five are needed.
            If IdentifyOn = 0 Or (IdentifyOn And 1) = 0 Then AddParameter2Cmd(ADOcommand, "@Reference", DbType.String, 100, Reference)
            If IdentifyOn = 0 Or (IdentifyOn And 2) = 0 Then AddParameter2Cmd(ADOcommand, "@Description", DbType.String, 1000, Description)
            If IdentifyOn = 0 Or (IdentifyOn And 4) = 0 Then AddParameter2Cmd(ADOcommand, "@Family", DbType.String, 50, Family)
            If IdentifyOn = 0 Or (IdentifyOn And 8) = 0 Then AddParameter2Cmd(ADOcommand, "@Manufacturer", DbType.String, 50, Manufacturer)
            If IdentifyOn = 0 Or (IdentifyOn And 16) = 0 Then AddParameter2Cmd(ADOcommand, "@UserDefinedField", DbType.String, 50, UserDefinedField)
        Else
            ' Under reference recognition only Reference identifies the group, and IdentifyOn is
            ' ignored.
            ADOcommand = _conMgr.CreateCommand("SELECT " & Command4fields & " FROM " & _dbInfo.ViewName & " WHERE UPPER(Reference) = UPPER(@Reference)", CurrentTransaction)
            AddParameter2Cmd(ADOcommand, "@Reference", DbType.String, 100, Reference)
        End If
        Dim GroupData As New DataTable
        Try
            ADOreader = ADOcommand.ExecuteReader
            ' No match throws, with a different code for each identification mode; the Finally
            ' still closes the reader.
            If ADOreader.HasRows = False Then
                Throw New QDAPIException(If(ReferenceRecognitionFlag, 30117, 30118))
            End If
            ADOcommand.Dispose()

            ' DataTable.Load copies every matching row, but only the first is used below.
            GroupData.Load(ADOreader)

        Finally
            LorsaTro.Data.DataUtility.CloseReader(ADOreader)
        End Try
        _GroupID = CLng(GroupData.Rows(0)(_conMgr.IDColName))
        Dim ii As Integer
        For ii = 0 To GroupData.Columns.Count - 1
            Dim fieldname As String = GroupData.Columns(ii).ColumnName
            If fieldname = "KeepDepths" Then
                ' CInt(True) is -1 in VB and converts back to True when assigned to the Boolean,
                ' so KeepDepth becomes True exactly when the stored value is 1.
                KeepDepth = CInt(GroupData.Rows(0)("KeepDepths") = 1)
            End If
            If VarCols.ContainsKey(fieldname.ToUpper) Then
                Dim colD As ColumnDefiner = VarCols(fieldname.ToUpper)
                Dim data As Object = Nothing

                ' Text nulls become empty strings and dates go through the connection manager's
                ' conversion; numbers, integers and yes/no values are copied as stored.
                Select Case colD.FieldFormat
                    Case FieldFormat.Number, FieldFormat.[Integer], FieldFormat.YesNo
                        data = GroupData.Rows(0)(ii)
                    Case FieldFormat.Text
                        data = LorsaTro.Data.DataUtility.GetDftValueIfNull(GroupData.Rows(0)(ii), "")
                    Case FieldFormat.Date
                        data = _conMgr.ToDateTime(GroupData.Rows(0)(ii), False)
                    Case FieldFormat.Blob
                        ' The view returns the marker x for a non-null blob and an empty string
                        ' for a null one, so only x triggers the real fetch. An empty byte array
                        ' is reported as Nothing, and a null blob leaves data as Nothing.
                        If Not TypeOf GroupData.Rows(0)(ii) Is DBNull Then
                            If GroupData.Rows(0)(ii) = "x" Then
                                data = GetGroupInfoBlob(_GroupID, colD.ColumnId)
                                If CType(data, Byte()).Length = 0 Then
                                    data = Nothing
                                End If
                            End If
                        End If
                End Select

                ' There are three ways to store a value. Every column is added when the request
                ' was empty. An exact key is overwritten. For keys whose case differs from the
                ' ColumnId, the first key that matches ignoring case is overwritten.
                If fieldswasempty Then
                    Fields.Add(colD.ColumnId, data)
                ElseIf Fields.ContainsKey(colD.ColumnId) Then
                    Fields(colD.ColumnId) = data
                Else
                    'For From directives, the number of case can differ
                    For Each fname As String In Fields.Keys
                        If fname.ToUpper = colD.ColumnId.ToUpper Then
                            Fields(fname) = data
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
        ' The workbook stage is skipped in RawMode, and also when the group has no SetImage blob.
        If Not RawMode Then

            Dim group As Byte() = GetGroupInfoBlob(_GroupID, "SetImage")
            If Not group Is Nothing Then
                ' The stored image is compressed. It is inflated and opened in a new workbook set
                ' using the application's culture, and the caller receives that set through
                ' wbookset.
                Dim orgGroup As Byte() = QdvApi.InflateByteArray(group)

                Dim culture As New Globalization.CultureInfo(My.Application.Culture.Name)
                wbookset = Factory.GetWorkbookSet(culture)
                Dim workbook As IWorkbook = wbookset.Workbooks.OpenFromMemory(orgGroup)
                ' Worksheets is zero-based, so this is the second sheet; its rows 2 to 31 and its
                ' column 1 flags are read below.
                Dim wsheet As IWorksheet = workbook.Worksheets(1)

                ' Stored input values are written into the workbook first; the compatibility check
                ' runs only when updating sets at main level.
                FillInputFields(workbook, InputFields, ForUpdateSets And mainlevel)

                Dim nn As INames = workbook.Names
                Dim name As String = ""

                ' With an estimate, its global variables are written into the workbook; without
                ' one, only the language and user-name names are set.
                If Not estimate Is Nothing Then

                    estimate.FillWorkBookWithGlobalVariables(workbook)

                Else
                    For Each n As IName In CType(nn, IEnumerable)
                        name = n.Name
                        If name = "SYS_Lang_UI" Then
                            n.RefersTo = "=""" & QdvApi.CommonSettings.UserInterfaceLanguageCode & """"
                        ElseIf name = "SYS_UserName" Then
                            n.RefersTo = "=""" & Environment.UserName & """"
                        End If
                    Next
                End If

                If TransferIn IsNot Nothing Then

                    For Each n As IName In CType(nn, IEnumerable)
                        ' A name QDV_Input_Width takes its value from the TransferIn key WIDTH.
                        ' The 10-character prefix is dropped and the rest uppercased, so
                        ' TransferIn keys must be uppercase to be found.
                        If n.Name.ToUpper.StartsWith("QDV_Input_".ToUpper) Then
                            Dim inputName As String = n.Name.Substring(10).ToUpper
                            If TransferIn.ContainsKey(inputName) Then
                                Dim V As Object = TransferIn(inputName)
                                If n.RefersToRange IsNot Nothing Then
                                    n.RefersToRange.Value = V
                                End If
                            End If
                        ElseIf n.Name.ToUpper.StartsWith("Parent_".ToUpper) Then
                            ' Parent_ names are looked up by their full uppercased name and become
                            ' text constants. A value He said "hi" becomes the formula ="He said
                            ' ""hi""", with inner quotes doubled.
                            Dim parentName As String = n.Name.ToUpper
                            If TransferIn.ContainsKey(parentName) Then
                                Dim V As Object = TransferIn(parentName)
                                n.RefersTo = "=""" & V.ToString.Replace("""", """""") & """"

                            End If
                        End If

                    Next

                End If

                ' The set's own identity and quantity are exposed to its formulas through these
                ' names; text values are quoted the same way as parent values.
                For Each n As IName In CType(nn, IEnumerable)
                    name = n.Name
                    Select Case name.ToUpper
                        Case "Set_Description".ToUpper
                            n.RefersTo = "=""" & Description.Replace("""", """""") & """"
                        Case "Set_Reference".ToUpper
                            n.RefersTo = "=""" & Reference.Replace("""", """""") & """"
                        Case "Set_Family".ToUpper
                            n.RefersTo = "=""" & Family.Replace("""", """""") & """"
                        Case "Set_UserField".ToUpper
                            n.RefersTo = "=""" & UserDefinedField.Replace("""", """""") & """"
                        Case "Set_Manufacturer".ToUpper
                            n.RefersTo = "=""" & Manufacturer.Replace("""", """""") & """"
                        Case "Set_Quantity".ToUpper
                            n.RefersTo = "=" & Quantity.ToString
                    End Select
                Next


                Dim canceled As Boolean = False
                ' Handlers may change the workbook before overrides are read from it. Setting
                ' canceled only writes a visible message here; processing continues.
                RaiseEvent UserEventTriggering("Before_Drag_Set", Reference, _GroupID, workbook, canceled)
                If canceled Then
                    If wsheet.Cells(10, 1).Text = "" Then
                        wsheet.Cells(10, 1).Value = "Canceled by a macro"
                    End If
                End If

                ' Output names QDV_Output_X are copied into TransferOut under the uppercased
                ' suffix after the 11-character prefix. A key already present is kept, so the
                ' first value written wins.
                If TransferOut IsNot Nothing Then
                    Dim nn2 As INames = workbook.Names
                    For Each n As IName In CType(nn2, IEnumerable)
                        If n.Name.ToUpper.StartsWith("QDV_Output_".ToUpper) Then
                            Dim outputName As String = n.Name.Substring(11).ToUpper
                            If Not TransferOut.ContainsKey(outputName) Then
                                If n.RefersToRange IsNot Nothing Then
                                    TransferOut.Add(outputName, n.RefersToRange.Value)
                                End If
                            End If
                        End If
                    Next
                End If

                Dim colCounter As Integer
                ' Rows 2 to 31 (30 rows) of the sheet hold override directives: column 5 names a
                ' field and column 4 gives its value.
                For colCounter = 2 To 31

                    Dim field As String = wsheet.Cells(colCounter, 5).Text
                    If wsheet.Cells(colCounter, 5).Text <> "" Then

                        If VarCols.ContainsKey(field.ToUpper) Then
                            Dim colD As ColumnDefiner = VarCols(field.ToUpper)
                            'Infomations concernant les ID différent de la quantité sont archivées dans le sous set mais ne sont par recuperé 
                            If Not (colD.ColumnId = "Quantity" And Not mainlevel) Then
                                Dim value As Object = wsheet.Cells(colCounter, 4).Value

                                Dim ValueToWrite As Object = Nothing
                                ' Directive rules: ignore or [ignore] drops the field from the
                                ' result. Empty or [no_derogation] keeps the database value.
                                ' [blank] or [zero] writes the format's empty value (0, 0.0, an
                                ' empty string or OADate 1). Anything else is converted to the
                                ' field's format.
                                If Fields.ContainsKey(field) AndAlso TypeOf value Is System.[String] AndAlso (value.tolower() = "ignore" OrElse value.tolower = "[ignore]") Then
                                    Fields.Remove(field)

                                ElseIf value Is Nothing OrElse (TypeOf value Is System.[String] AndAlso (value = "" OrElse value.tolower() = "[no_derogation]")) Then

                                Else

                                    Select Case colD.FieldFormat
                                        Case FieldFormat.[Integer]
                                            If TypeOf value Is System.[String] AndAlso (value.tolower = "[blank]" OrElse value.tolower = "[zero]") Then
                                                ValueToWrite = 0
                                            ElseIf IsNumeric(value) Then
                                                ValueToWrite = CInt(value)
                                            End If
                                        Case FieldFormat.Number
                                            If TypeOf value Is System.[String] AndAlso (value.tolower = "[blank]" OrElse value.tolower = "[zero]") Then
                                                ValueToWrite = 0.0
                                            ElseIf IsNumeric(value) Then
                                                ValueToWrite = CDbl(value)
                                            End If
                                        Case FieldFormat.Text
                                            If TypeOf value Is System.[String] AndAlso (value.tolower = "[blank]" OrElse value.tolower = "[zero]") Then
                                                ValueToWrite = ""
                                            Else
                                                ValueToWrite = value.ToString
                                            End If
                                        Case FieldFormat.Date
                                            If TypeOf value Is System.[String] AndAlso (value.tolower = "[blank]" OrElse value.tolower = "[zero]") Then
                                                ValueToWrite = DateTime.FromOADate(1)
                                            ElseIf IsNumeric(value) Then
                                                ' Numbers are read as OLE automation dates and other
                                                ' text is parsed as a date; a value that converts to
                                                ' neither is silently ignored.
                                                Try
                                                    ValueToWrite = DateTime.FromOADate(CDbl(value))
                                                Catch ex As Exception
                                                End Try
                                            Else
                                                Try
                                                    ValueToWrite = DateTime.Parse(value.ToString)
                                                Catch ex As Exception
                                                End Try
                                            End If
                                    End Select
                                    ' Overrides only replace fields the caller requested; Quantity
                                    ' is the one field added when absent.
                                    If ValueToWrite IsNot Nothing Then
                                        If Fields.ContainsKey(field) Then
                                            Fields(field) = ValueToWrite
                                        ElseIf field = "Quantity" Then
                                            Fields.Add(field, ValueToWrite)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                'Collect and compress blob images

                If Fields.ContainsKey("SetImage") Then
                    ' The column 1 flags decide what SetImage carries back. Row 6 set to Y stores
                    ' the whole modified workbook, saved in Excel 97-2003 format and compressed.
                    ' Row 7 set to Y keeps only input fields.
                    If wsheet.Cells(6, 1).Text.ToUpper = "Y" Then
                        Dim workbookBytes As Byte() = workbook.SaveToMemory(SpreadsheetGear.FileFormat.Excel8)
                        Dim compressedByteArray As Byte() = QdvApi.CompressByteArray(workbookBytes, "MyName")
                        Fields("SetImage") = compressedByteArray
                        retVar = Common.RowType.HeaderOfSet_FullWorkbook
                    ElseIf wsheet.Cells(7, 1).Text.ToUpper = "Y" And mainlevel Then
                        ' At main level the caller's own serialized input fields are passed back
                        ' unchanged; Nothing means there is no workbook content.
                        Fields("SetImage") = InputFields
                        If InputFields Is Nothing Then
                            retVar = Common.RowType.HeaderOfSet_NoWorkbook
                        Else
                            retVar = Common.RowType.HeaderOfSet_SerializedClass
                        End If
                    ElseIf wsheet.Cells(7, 1).Text.ToUpper = "Y" And Not mainlevel Then
                        'only tranfer input
                        Dim InF As New InputFields
                        'here we need to change name of the fields
                        If TransferIn IsNot Nothing Then

                            ' Below main level the inputs received from the parent are turned into
                            ' input fields. The QDV_Input_ prefix that input names carry in the
                            ' workbook is added back, and Parent_ names are kept as they are.
                            For Each n As String In TransferIn.Keys
                                Dim fld As New InputFields.InputField
                                If n.ToUpper.StartsWith("Parent_".ToUpper) Then
                                    fld.FieldName = n
                                Else
                                    fld.FieldName = "QDV_Input_" & n
                                End If

                                fld.Value = TransferIn(n)
                                InF.Fields.Add(fld)
                            Next
                        End If
                        If InF.Fields.Count > 0 Then
                            Dim converted As Byte() = InF.Serialize
                            If Not IsNothing(converted) Then
                                Fields("SetImage") = converted
                            Else
                                ' A serialization failure shows a message and leaves SetImage as
                                ' it was read; the return value is HeaderOfSet_SerializedClass in
                                ' either case.
                                Common.MyMsgBoxForAPI("Cannot serialize data from set to input fields!", MsgBoxStyle.Exclamation)
                            End If
                            retVar = Common.RowType.HeaderOfSet_SerializedClass
                        Else
                            Fields("SetImage") = Nothing
                            retVar = Common.RowType.HeaderOfSet_NoWorkbook
                        End If
                    Else
                        Fields("SetImage") = Nothing
                        retVar = Common.RowType.HeaderOfSet_NoWorkbook
                    End If

                End If


                If Fields.ContainsKey("EmbeddedWord") Then
                    ' Row 5 set to N drops the embedded Word document and row 4 set to N drops the
                    ' embedded Excel file from the result; any other value keeps them.
                    If wsheet.Cells(5, 1).Text.ToUpper = "N" Then
                        Fields("EmbeddedWord") = Nothing
                    End If
                End If

                If Fields.ContainsKey("EmbeddedExcel") Then
                    If wsheet.Cells(4, 1).Text.ToUpper = "N" Then
                        Fields("EmbeddedExcel") = Nothing
                    End If
                End If

                Dim fn As String
                ' Moves the four renamed keys back to the caller's spelling, for example
                ' TASKINGANTT back to TaskInGantt.
                For Each fn In SetFieldNamesOfPartialDesignation
                    If Fields.ContainsKey(fn.ToUpper) Then
                        Fields.Add(fn, Fields(fn.ToUpper))
                        Fields.Remove(fn.ToUpper)
                    End If
                Next
                ' Raised after all overrides and images are collected, reusing the canceled flag
                ' from the first event.
                RaiseEvent UserEventTriggering("After_Drop_Set", Reference, _GroupID, workbook, canceled)

            End If
        End If
        Return retVar


    End Function

    ''' <summary>
    ''' Writes previously serialized input values into a freshly opened set workbook. With the check
    ''' on, every input field found in the workbook must have a stored match: by name when it is
    ''' named, otherwise by sheet index and cell address. A workbook that has inputs when nothing is
    ''' stored also throws.
    ''' </summary>
    Private Sub FillInputFields(ByVal workbook As IWorkbook, ByVal InFields As Byte(), ByVal CheckCompatibilityOfInputFields As Boolean)

        Dim fields As InputFields = Nothing
        If InFields IsNot Nothing Then
            fields = InputFields.Deserialize(InFields)
        End If

        If CheckCompatibilityOfInputFields Then
            Dim newFields As New InputFields()

            newFields.GetFieldsFromWorkbook(workbook)
            If fields Is Nothing AndAlso newFields.Fields.Count > 0 Then
                Throw New QDAPIException(30218, "")
            End If
            If newFields.Fields.Count > 0 Then

                For Each fld As InputFields.InputField In newFields.Fields
                    Dim found As Boolean = False
                    For Each fldS As InputFields.InputField In fields.Fields

                        If fld.FieldName <> "" AndAlso fldS.FieldName = fld.FieldName Then
                            found = True
                            Exit For
                        ElseIf fld.FieldName = "" AndAlso fldS.CtrlAddress = fld.CtrlAddress AndAlso fldS.CtrlSheetIdx = fld.CtrlSheetIdx Then
                            found = True
                            Exit For
                        End If

                    Next
                    If Not found Then
                        Throw New QDAPIException(30219, "")
                    End If
                Next
            End If

        End If

        If fields IsNot Nothing Then

            For Each fld As InputFields.InputField In fields.Fields

                If fld.FieldName <> "" Then
                    Dim nme As IName = workbook.Names(fld.FieldName)
                    If nme IsNot Nothing Then
                        If nme.RefersToRange IsNot Nothing Then
                            nme.RefersToRange.Value = fld.Value
                        End If
                    End If
                Else
                    ' Unnamed fields are written by sheet index and address, and an index past the
                    ' last sheet is skipped; named fields whose name is no longer in the workbook
                    ' are skipped too.
                    If fld.CtrlSheetIdx < workbook.Worksheets.Count Then
                        Dim shIdx As Integer = fld.CtrlSheetIdx
                        workbook.Worksheets(shIdx).Cells(fld.CtrlAddress).Value = fld.Value
                    End If

                End If
            Next

        End If


    End Sub

    ''' <summary>
    ''' Turns the first worksheet of a set workbook into a list of article or sub-set images to
    ''' import. Rows 0 and 1 are skipped. A row is kept when its AlwaysImport column is Y or its
    ''' quantity is numeric and not zero. Any failure is wrapped in a single QDAPIException.
    ''' </summary>
    Public Function GetArticlesOrGroupsFromGroup(ByVal estimate As Estimate, ByVal wbookset As IWorkbookSet, Optional ByVal ParentPath As Integer = -1) As ArticleDatabase.ArticlesImage

        Dim ArticlesImg As New ArticleDatabase.ArticlesImage

        Try
            If wbookset IsNot Nothing Then
                Dim workbook As IWorkbook = wbookset.Workbooks(0)
                Dim wsheet As IWorksheet = workbook.Worksheets(0)
                Dim i As Int32
                ' The loop bound treats RowCount - 1 as the last used row index, which holds when
                ' the used range starts at row 0.
                Dim maxRows As Integer = wsheet.UsedRange.RowCount

                For i = 2 To maxRows - 1
                    ' For example, quantity 0 with AlwaysImport Y is kept with quantity 0,
                    ' quantity 3 with AlwaysImport N is kept, and quantity text abc with N is
                    ' skipped.
                    If Not (wsheet.Cells(i, Col2AlwaysImport).Text.ToUpper <> "Y" AndAlso (Not IsNumeric(wsheet.Cells(i, Col2Quantity).Value) OrElse wsheet.Cells(i, Col2Quantity).Value = 0)) Then
                        Dim ArticleImage As New ArticleDatabase.ArticlesImage.ArticlesImg

                        With ArticleImage
                            .RowID = 0
                            .Description = wsheet.Cells(i, Col2Description).Text
                            .Reference = wsheet.Cells(i, Col2Reference).Text
                            .Family = wsheet.Cells(i, Col2Family).Text
                            .Manufacturer = wsheet.Cells(i, Col2Manufacturer).Text
                            .UserDefinedField = wsheet.Cells(i, Col2UserField).Text

                            .Quantity = If(IsNumeric(wsheet.Cells(i, Col2Quantity).Value), wsheet.Cells(i, Col2Quantity).Value, 0)
                            ' A row without a numeric path inherits ParentPath, which is -1 by
                            ' default.
                            .Path = If(IsNumeric(wsheet.Cells(i, Col2Path).Value), wsheet.Cells(i, Col2Path).Value, ParentPath)
                            .DatabaseName = wsheet.Cells(i, Col2SourceDB).Text
                            .SetDepth = If(IsNumeric(wsheet.Cells(i, Col2SetDepth).Value), wsheet.Cells(i, Col2SetDepth).Value, 0)
                            .SetId = wsheet.Cells(i, Col2GroupID).Text.ToUpper
                            .Bold = If(wsheet.Cells(i, Col2Bold).Text.ToUpper = "Y", 1, 0)
                            .Italic = If(wsheet.Cells(i, Col2Italic).Text.ToUpper = "Y", 1, 0)
                            .Underline = If(wsheet.Cells(i, Col2Underline).Text.ToUpper = "Y", 1, 0)
                            ' The stored colour index is cast directly to the estimate's colour
                            ' enum; the Color column itself is not read.
                            .Color = CType(wsheet.Cells(i, Col2ColorIdx).Value, Estimate.ColorMarking)
                            Dim countOfFields As Int32 = 0
                            ' QDV_System_NrFields holds a formula such as =3; dropping the leading
                            ' = gives the number of free-field triples to read per row.
                            If workbook.Names("QDV_System_NrFields") IsNot Nothing Then
                                countOfFields = CInt(workbook.Names("QDV_System_NrFields").RefersTo.Substring(1))
                            End If
                            If countOfFields > 0 Then
                                .Fields = New Dictionary(Of String, Object)
                                Dim i2 As Integer
                                For i2 = 0 To countOfFields - 1
                                    Dim colFieldName As Integer = Col2Fields + i2 * 3
                                    Dim colFieldDescription As Integer = colFieldName + 1
                                    Dim colFieldValue As Integer = colFieldName + 2
                                    Dim FieldName As String = wsheet.Cells(i, colFieldName).Text
                                    ' Empty field names are skipped. A name repeated within one
                                    ' row makes Add throw, and that error is wrapped like any
                                    ' other failure.
                                    If FieldName <> "" Then
                                        Dim value As Object = wsheet.Cells(i, colFieldValue).Value
                                        .Fields.Add(FieldName, value)
                                    End If
                                Next
                            End If
                        End With
                        ArticlesImg.Articles.Add(ArticleImage)
                    End If
                Next

            End If
        Catch ex As Exception
            Throw New QDAPIException(30191, ex)
        End Try

        Return ArticlesImg

    End Function

    Public Function GetNewCommand() As DbCommand

        GetNewCommand = _conMgr.CreateCommand

    End Function

    ''' <summary>
    ''' The order of these steps matters. The column map must be loaded before CreateSetsView, which
    ''' builds the view from it. A failing encryption check closes the database again before
    ''' throwing.
    ''' </summary>
    Friend Overrides Sub Open()

        MyBase.Open()
        VarCols = GetColumnDefinitionMap(True)
        CreateSetsView()

        If CheckEncryption() Then
            Close()
            Throw New QDAPIException(30200)
        End If

    End Sub

    Public Overrides Sub Close()

        CloseGroupDatabase(False)

    End Sub

    ''' <summary>
    ''' With forced True the connection closes whatever the counter says. For example, after two
    ''' opens the counter is 2: the first Close leaves the database open at 1, and the second closes
    ''' it and removes this object from the API's GroupDatabases collection.
    ''' </summary>
    Friend Sub CloseGroupDatabase(Optional forced As Boolean = False)
        OpenCounter -= 1

        If forced OrElse OpenCounter <= 0 Then
            CloseConnection()

            If QdvApi IsNot Nothing AndAlso TheKeyInCollection IsNot Nothing AndAlso QdvApi.GroupDatabases IsNot Nothing AndAlso QdvApi.GroupDatabases.Contains(TheKeyInCollection) Then
                QdvApi.GroupDatabases.Remove(TheKeyInCollection)
            End If
        End If

    End Sub

    Friend Function GetReader(ByVal SQLString As String) As DbDataReader

        Return _conMgr.GetDataReader(SQLString)

    End Function

    ''' <summary>
    ''' Copies the database file to a new path and continues working on the copy. An empty path or
    ''' the current path does nothing. The target must have the groups extension and, unless
    ''' overwrite is set, must not already exist.
    ''' </summary>
    Public Sub SaveSetDatabase(ByVal setDbFullPath As String, ByVal overwrite As Boolean)

        If setDbFullPath = "" OrElse CommonFunctions.CaseTrim(setDbFullPath) = CommonFunctions.CaseTrim(FullPathToDb) Then
            Exit Sub
        End If

        Dim extension As String = Path.GetExtension(setDbFullPath)
        If CommonFunctions.CaseTrim(extension) <> "." & CommonFunctions.CaseTrim(CommonFunctions.GroupsExtension) Then
            Throw New QDAPIException(30180)
        End If

        If Not overwrite Then
            Try
                If File.Exists(setDbFullPath) Then Throw New QDAPIException(30004)
            Catch ex As Exception
                Throw New QDAPIException(30003)
            End Try
        End If

        ' The connection is closed first so the file can be copied; it is then reopened on the
        ' copy and FullPathToDb is switched to it.
        CloseConnection()

        Try
            System.IO.File.Copy(FullPathToDb, setDbFullPath, overwrite)
            _conMgr.CreateConnection(setDbFullPath)
            FullPathToDb = setDbFullPath
        Catch
            ' On any failure the original file is reopened, and the error is passed on.
            _conMgr.CreateConnection(FullPathToDb)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Builds a ColumnDefiner for every FieldNames row. With WithUpperKey the keys are uppercased,
    ''' the form used to index VarCols throughout this class; without it they keep the stored case,
    ''' as AdaptPositionOfFields needs. In uppercase mode, two column IDs that differ only by case
    ''' make Add throw.
    ''' </summary>
    Public Function GetColumnDefinitionMap(Optional ByVal WithUpperKey As Boolean = False) As Dictionary(Of String, ColumnDefiner)

        Dim FieldMap As New Dictionary(Of String, ColumnDefiner)
        Using conReader As DbDataReader = _conMgr.GetDataReader("SELECT * FROM FieldNames", CurrentTransaction)
            While conReader.Read
                Dim strColName As String = conReader.GetString(conReader.GetOrdinal("ColumnID"))
                Dim colD As New ColumnDefiner
                colD.Init(QdvApi)
                colD.ColumnId = strColName
                colD.HardColumnName = conReader.GetString(conReader.GetOrdinal("HardColumnName"))
                colD.FromWhichTable = CType(conReader.GetInt32(conReader.GetOrdinal("FromWhichTable")), FromWhichTableEnum)
                colD.SetOfFields = LorsaTro.Data.DataUtility.GetDftValueIfNull(conReader.GetValue(conReader.GetOrdinal("SetOfFields")), "")
                colD.SetOfFieldName = LorsaTro.Data.DataUtility.GetDftValueIfNull(conReader.GetValue(conReader.GetOrdinal("SetOfFieldName")), "")
                colD.FieldBehavior = LorsaTro.Data.DataUtility.GetDftValueIfNull(conReader.GetValue(conReader.GetOrdinal("FieldBehavior")), "")
                colD.UseWhat = CType(conReader.GetInt32(conReader.GetOrdinal("UseWhat")), UseWhatEnum)
                colD.ShownFieldName = conReader.GetString(conReader.GetOrdinal("ShownFieldName"))
                colD.ParentName = conReader.GetString(conReader.GetOrdinal("ParentName"))
                colD.Comment = ""
                colD.DefaultValueTextField = LorsaTro.Data.DataUtility.GetDftValueIfNull(conReader.GetValue(conReader.GetOrdinal("DefaultValueTextField")), "")
                colD.DefaultValueNumericField = conReader.GetDouble(conReader.GetOrdinal("DefaultValueNumericField"))
                colD.FieldFormat = CType(conReader.GetInt32(conReader.GetOrdinal("FieldFormat")), FieldFormat)
                colD.FieldSize = conReader.GetInt32(conReader.GetOrdinal("FieldSize"))
                colD.PositionOfField = conReader.GetInt32(conReader.GetOrdinal("PositionOfField"))
                colD.NumberFormat = conReader.GetString(conReader.GetOrdinal("NumberFormat"))
                colD.HAlign = CType(conReader.GetInt32(conReader.GetOrdinal("HAlign")), ColumnHalign)
                colD.VAlign = CType(conReader.GetInt32(conReader.GetOrdinal("VAlign")), ColumnValign)
                colD.Width = conReader.GetInt32(conReader.GetOrdinal("Width"))
                ' Colours are stored as Win32 integers and converted back with ColorTranslator;
                ' SetColumnDefinition does the reverse.
                colD.BackColor = ColorTranslator.FromWin32(conReader.GetInt32(conReader.GetOrdinal("BackColor")))
                colD.ForeColor = ColorTranslator.FromWin32(conReader.GetInt32(conReader.GetOrdinal("ForeColor")))
                colD._AllowEntry = conReader.GetInt32(conReader.GetOrdinal("AllowEntry"))
                colD.DoNotWordWrap = conReader.GetInt32(conReader.GetOrdinal("DoNotWordWrap"))
                colD.FontShape = conReader.GetInt32(conReader.GetOrdinal("FontShape"))
                colD.FontSize = conReader.GetInt32(conReader.GetOrdinal("FontSize"))
                colD.FontName = conReader.GetString(conReader.GetOrdinal("FontName"))
                colD.Allowed = conReader.GetInt32(conReader.GetOrdinal("Allowed"))
                colD.Visible = conReader.GetInt32(conReader.GetOrdinal("Visible"))
                If WithUpperKey Then
                    FieldMap.Add(strColName.ToUpper, colD)
                Else
                    FieldMap.Add(strColName, colD)
                End If

            End While
        End Using
        Return FieldMap

    End Function

    Public Sub SetColumnDefinition(ByVal ColumnsDefinition As ColumnDefiner, Optional ByVal recreateView As Boolean = True, Optional ByVal setPosition As Boolean = True)

        ' Uses the Minutes view and passes the other arguments unchanged.
        SetColumnDefinition(Estimate.View.Minutes, ColumnsDefinition, recreateView, setPosition)

    End Sub
    ''' <summary>
    ''' Inserts or updates one FieldNames row, found by ColumnId ignoring case, and then mirrors it
    ''' in VarCols. A blank ColumnId throws. With setPosition False the stored position is kept, or
    ''' 0 for a new column. With recreateView False the view is left for the caller to rebuild, as
    ''' LocalizeGroupDB does once after its loop.
    ''' </summary>
    Public Sub SetColumnDefinition(ByVal view As Estimate.View, ByVal ColumnsDefinition As ColumnDefiner, Optional ByVal recreateView As Boolean = True, Optional ByVal setPosition As Boolean = True)

        If Trim(ColumnsDefinition.ColumnId) = "" Then

            Throw New QDAPIException(30131)

        End If

        Try

            ' The data adapter and command builder are created once and reused. Only the SELECT
            ' text changes per call, and the builder derives the INSERT or UPDATE from it.
            If daFieldNames Is Nothing Then
                daFieldNames = _conMgr.CreateDataAdapter(_conMgr.CreateSelectQuery("*", "FieldNames", ""), CurrentTransaction)
                cmdBuilderFieldNames = _conMgr.CreateCommandBuilder(daFieldNames)
            End If

            daFieldNames.SelectCommand.CommandText = _conMgr.CreateSelectQuery("*", "FieldNames", "WHERE UPPER(ColumnId) = '" & CommonFunctions.String2SQL(UCase(Trim(ColumnsDefinition.ColumnId)), True) & "'")
            Dim FieldNameTable As New DataTable

            daFieldNames.Fill(FieldNameTable)

            If FieldNameTable.Rows.Count <= 0 Then

                ' A new column gets position 0, AllowFormat 1 and ReservedForSystem 0; the
                ' position is replaced below when setPosition is True.
                FieldNameTable.Rows.Add()
                FieldNameTable.Rows(0)("PositionOfField") = 0
                FieldNameTable.Rows(0)("AllowFormat") = 1
                FieldNameTable.Rows(0)("ReservedForSystem") = 0

            End If

            FieldNameTable.Rows(0)("HardColumnName") = ColumnsDefinition.HardColumnName
            FieldNameTable.Rows(0)("ColumnId") = ColumnsDefinition.ColumnId
            FieldNameTable.Rows(0)("FromWhichTable") = ColumnsDefinition.FromWhichTable
            FieldNameTable.Rows(0)("SetOfFields") = ColumnsDefinition.SetOfFields
            FieldNameTable.Rows(0)("SetOfFieldName") = ColumnsDefinition.SetOfFieldName
            FieldNameTable.Rows(0)("FieldBehavior") = ColumnsDefinition.FieldBehavior
            FieldNameTable.Rows(0)("UseWhat") = ColumnsDefinition.UseWhat
            FieldNameTable.Rows(0)("ShownFieldName") = ColumnsDefinition.ShownFieldName
            FieldNameTable.Rows(0)("ParentName") = ColumnsDefinition.ParentName
            FieldNameTable.Rows(0)("DefaultValueTextField") = ColumnsDefinition.DefaultValueTextField
            FieldNameTable.Rows(0)("DefaultValueNumericField") = ColumnsDefinition.DefaultValueNumericField
            FieldNameTable.Rows(0)("FieldFormat") = ColumnsDefinition.FieldFormat
            FieldNameTable.Rows(0)("FieldSize") = ColumnsDefinition.FieldSize
            If setPosition Then FieldNameTable.Rows(0)("PositionOfField") = ColumnsDefinition.PositionOfField
            FieldNameTable.Rows(0)("NumberFormat") = ColumnsDefinition.NumberFormat
            FieldNameTable.Rows(0)("HAlign") = ColumnsDefinition.HAlign
            FieldNameTable.Rows(0)("VAlign") = ColumnsDefinition.VAlign
            FieldNameTable.Rows(0)("Width") = ColumnsDefinition.Width
            FieldNameTable.Rows(0)("BackColor") = ColorTranslator.ToWin32(ColumnsDefinition.BackColor)
            FieldNameTable.Rows(0)("ForeColor") = ColorTranslator.ToWin32(ColumnsDefinition.ForeColor)
            FieldNameTable.Rows(0)("AllowEntry") = ColumnsDefinition._AllowEntry
            FieldNameTable.Rows(0)("DoNotWordWrap") = ColumnsDefinition.DoNotWordWrap
            FieldNameTable.Rows(0)("FontShape") = ColumnsDefinition.FontShape
            FieldNameTable.Rows(0)("FontSize") = ColumnsDefinition.FontSize
            FieldNameTable.Rows(0)("FontName") = ColumnsDefinition.FontName
            FieldNameTable.Rows(0)("Allowed") = ColumnsDefinition.Allowed
            FieldNameTable.Rows(0)("Visible") = ColumnsDefinition.Visible

            daFieldNames.Update(FieldNameTable)

            ' VarCols always uses the uppercase ColumnId as its key.
            If VarCols.ContainsKey(ColumnsDefinition.ColumnId.ToUpper) Then
                VarCols(ColumnsDefinition.ColumnId.ToUpper) = ColumnsDefinition
            Else
                VarCols.Add(ColumnsDefinition.ColumnId.ToUpper, ColumnsDefinition)
            End If

            If recreateView Then
                CreateSetsView()
            End If

        Catch ex As Exception

            Throw New QDAPIException(30166, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites column positions in FieldNames inside a TransactionScope, which ts.Complete
    ''' commits. The in-memory VarCols is updated only after the scope has ended without error.
    ''' </summary>
    Public Sub SetColumnPositions(ByVal view As Estimate.View, ByVal colPositions As Generic.Dictionary(Of String, Int32))

        Dim finalcolPos As Dictionary(Of String, Int32)

        Using ts As TransactionScope = _conMgr.BeginTranScope

            finalcolPos = CommonFunctions.SetColumnPositions(colPositions, _conMgr, "FieldNames", "")

            ts.Complete()

        End Using

        CommonFunctions.UpdateVarColsPositions(VarCols, finalcolPos, True)


    End Sub

    ''' <summary>
    ''' Rebuilds the view that every group read goes through. It starts from RowID and KeepDepths of
    ''' Groups and adds Groups columns directly. It also LEFT JOINs xTendedFieldData once per
    ''' extended column, so a group without a value still appears, with a default in place of null.
    ''' Quantity is left out.
    ''' </summary>
    Public Sub CreateSetsView()
        Dim QdvFlds As String = "ar.RowID, ar.KeepDepths"
        Dim colD As ColumnDefiner
        Dim fromClause As String = " FROM Groups ar "

        For Each key As String In VarCols.Keys
            If key <> "Quantity".ToUpper Then
                colD = VarCols(key)
                Select Case colD.FromWhichTable
                    Case FromWhichTableEnum.Minutes
                        ' ID and KeepDepths are already in the list, so adding them again would
                        ' duplicate column names.
                        If colD.HardColumnName = _conMgr.IDColName OrElse colD.HardColumnName = "KeepDepths" Then
                            Continue For
                        End If
                        ' Blobs are not carried by the view. A non-null blob shows as x and a null
                        ' one as an empty string, and GetGroupInfoBlob fetches the bytes on
                        ' demand.
                        If colD.FieldFormat = FieldFormat.Blob Then
                            QdvFlds &= String.Format(", CASE WHEN {0} IS NULL THEN {1} ELSE {2} END AS {0}", colD.HardColumnName, _conMgr.SQLEmptyString, _conMgr.SQLString("x"))
                        Else
                            QdvFlds = QdvFlds & ", " & colD.HardColumnName & " AS " & colD.HardColumnName
                        End If
                    Case FromWhichTableEnum.DataMinutesExtended
                        Dim fieldExpression As String
                        ' Each join gets its own alias, X plus the ColumnId (XCost for a column
                        ' Cost), and picks only that column's row for the group; the result is
                        ' then named after the ColumnId.
                        Dim columnRef As String = "X" & colD.ColumnId
                        fromClause = fromClause & " LEFT JOIN xtendedFieldData " & columnRef & " ON ar.RowID = " & columnRef & ".IDInGroups AND " & columnRef & ".ColumnID = " & _conMgr.SQLString(colD.ColumnId)
                        columnRef = columnRef & "." & colD.HardColumnName
                        Select Case colD.FieldFormat
                            Case FieldFormat.Text
                                fieldExpression = String.Format("CASE WHEN {0} IS NULL THEN {1} ELSE {0} END AS {2}", columnRef, _conMgr.SQLEmptyString, colD.ColumnId)
                            Case FieldFormat.Number
                                ' Missing numbers fall back to the column's default numeric value,
                                ' while missing dates use a fixed numeric date constant.
                                fieldExpression = "CASE WHEN " & columnRef & " IS NULL THEN " & Common.Float2SQLString(colD.DefaultValueNumericField) & " ELSE " & columnRef & " END AS " & colD.ColumnId
                            Case FieldFormat.Blob
                                fieldExpression = String.Format("CASE WHEN {0} IS NULL THEN {1} ELSE {2} END AS {3}", columnRef, _conMgr.SQLEmptyString, _conMgr.SQLString("x"), colD.ColumnId)
                            Case FieldFormat.Date
                                fieldExpression = "CASE WHEN " & columnRef & " IS NULL THEN 2415020.5 ELSE " & columnRef & " END AS " & colD.ColumnId
                            Case Else
                                fieldExpression = "CASE WHEN " & columnRef & " IS NULL THEN " & CStr(colD.DefaultValueNumericField) & " ELSE " & columnRef & " END AS " & colD.ColumnId
                        End Select
                        QdvFlds = QdvFlds & ", " & fieldExpression
                End Select
            End If
        Next

        ' The view is created in the current transaction, so schema changes made inside it are
        ' visible.
        CreateQDVDbView(_dbInfo, QdvFlds, fromClause, CurrentTransaction)

    End Sub

    ''' <summary>
    ''' Deletes the listed columns' extended data and definitions, matching ColumnID exactly. It
    ''' then reloads VarCols and rebuilds the view so reads stop selecting them. The deletes do not
    ''' use CurrentTransaction.
    ''' </summary>
    Public Sub FieldsRemove(columns As List(Of String))
        Dim columnstr As String = ""


        For Each column As String In columns
            If columnstr = "" Then
                columnstr = "'" & CommonFunctions.String2SQL(column, True) & "'"
            Else
                columnstr = columnstr & ", " & "'" & CommonFunctions.String2SQL(column, True) & "'"
            End If
        Next

        Dim transactionCommand As DbCommand = _conMgr.CreateCommand("")

        transactionCommand.CommandText = "Delete from xTendedFieldData where ColumnID IN (" & columnstr & ")"
        transactionCommand.ExecuteNonQuery()
        transactionCommand.CommandText = "Delete from FieldNames where ColumnID IN (" & columnstr & ")"
        transactionCommand.ExecuteNonQuery()

        VarCols = GetColumnDefinitionMap(True)

        CreateSetsView()

    End Sub

    ''' <summary>
    ''' Renames columns: each key is the old ColumnID and its value the new one, applied to both the
    ''' data rows and the definition. For example, {Cost: UnitCost} moves every stored Cost value to
    ''' UnitCost. VarCols and the view are refreshed afterwards.
    ''' </summary>
    Public Sub FieldsChange(columns As Dictionary(Of String, String))
        Dim transactionCommand As DbCommand = _conMgr.CreateCommand("")
        For Each column As String In columns.Keys
            transactionCommand.CommandText = "Update xTendedFieldData set ColumnID = '" & CommonFunctions.String2SQL(columns(column), True) & "' Where ColumnID = '" & CommonFunctions.String2SQL(column, True) & "'"
            transactionCommand.ExecuteNonQuery()
            transactionCommand.CommandText = "Update FieldNames set ColumnID = '" & CommonFunctions.String2SQL(columns(column), True) & "' Where ColumnID = '" & CommonFunctions.String2SQL(column, True) & "'"
            transactionCommand.ExecuteNonQuery()
        Next

        VarCols = GetColumnDefinitionMap(True)

        CreateSetsView()

    End Sub

    ''' <summary>
    ''' Each definition is written through SetColumnDefinition, which also rebuilds the view on
    ''' every call; the map is reloaded from the database at the end.
    ''' </summary>
    Public Sub FieldsAdd(ArticleFields As Dictionary(Of String, ColumnDefiner))
        Dim transactionCommand As DbCommand = _conMgr.CreateCommand("")
        For Each column As String In ArticleFields.Keys
            SetColumnDefinition(ArticleFields(column))
        Next

        VarCols = GetColumnDefinitionMap(True)

        CreateSetsView()

    End Sub

    ''' <summary>
    ''' Compacts field positions and saves each changed definition, which also rebuilds the view.
    ''' Positioned fields that are not allowed get -1. Allowed ones are renumbered 1, 2, 3 in their
    ''' current order, so positions 2, 5 and 9 become 1, 2 and 3.
    ''' </summary>
    Public Sub AdaptPositionOfFields()
        Dim FieldMap As Dictionary(Of String, ColumnDefiner)
        Dim sortedFields As SortedList(Of Integer, String)
        Dim expectedPosition As Object
        Dim colD As ColumnDefiner
        Dim fieldName As String

        ' Loaded with original-case keys because the lookup below uses the ColumnId as stored.
        FieldMap = GetColumnDefinitionMap()
        sortedFields = New SortedList(Of Integer, String)

        For Each colD In FieldMap.Values
            If colD.PositionOfField > 0 And colD.Allowed = 0 Then
                colD.PositionOfField = -1
                SetColumnDefinition(colD)
            End If
        Next

        For Each colD In FieldMap.Values
            If colD.PositionOfField > 0 And colD.Allowed = 1 Then
                ' SortedList throws when a second field has the same position.
                sortedFields.Add(colD.PositionOfField, colD.ColumnId)
            End If
        Next

        expectedPosition = 1
        For Each field As Integer In sortedFields.Keys
            fieldName = sortedFields(field)
            colD = FieldMap(fieldName)
            If colD.PositionOfField <> expectedPosition Then
                colD.PositionOfField = CInt(expectedPosition)
                SetColumnDefinition(colD)
            End If
            expectedPosition += 1
        Next

    End Sub

    ''' <summary>
    ''' Deletes xTendedFieldData rows whose ColumnID is not an extended column in the freshly loaded
    ''' map; with no extended columns defined, every row is deleted.
    ''' </summary>
    Public Sub CleanUp()
        Dim SetFields As New List(Of String)
        Dim SetFieldStr As String = ""

        VarCols = GetColumnDefinitionMap(True)
        'Suppression des extended fields pour inconnues des set
        For Each colD As ColumnDefiner In VarCols.Values
            Select Case colD.FromWhichTable
                Case FromWhichTableEnum.DataMinutesExtended
                    If Not SetFields.Contains(colD.ColumnId) Then
                        SetFields.Add(colD.ColumnId)
                        SetFieldStr = SetFieldStr & "'" & CommonFunctions.String2SQL(colD.ColumnId, True) & "',"
                    End If
            End Select
        Next

        SetFieldStr = SetFieldStr.TrimEnd(","c)

        Dim SqlCmd As DbCommand = _conMgr.CreateCommand("", CurrentTransaction)

        If SetFieldStr = "" Then
            SqlCmd.CommandText = "Delete from xTendedFieldData"
        Else
            ' The list has the form 'A','B'; its trailing comma was trimmed above.
            SqlCmd.CommandText = "Delete from xTendedFieldData where ColumnID NOT IN (" & SetFieldStr & ")"
        End If
        SqlCmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Resets the column definitions in four steps: delete every FieldNames row, reload the
    ''' now-empty map, write the default columns with localized names, and remove extended data left
    ''' without a definition. Failures are wrapped.
    ''' </summary>
    Public Sub SetColumnDefinitionToDefault(ByVal view As Estimate.View)

        Dim CmdDelete As DbCommand = _conMgr.CreateCommand("", CurrentTransaction)
        Try

            CommandExecNonQuery("DELETE FROM FieldNames", CmdDelete)

            VarCols = GetColumnDefinitionMap(True)

            LocalizeGroupDB()

            CleanUp()

        Catch ex As Exception
            Throw New QDAPIException(30166, ex)

        Finally
            If CmdDelete IsNot Nothing Then
                CmdDelete.Dispose()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' After the base update of shown names, the map is reloaded so VarCols reflects what was
    ''' written.
    ''' </summary>
    Public Overloads Sub UpdateShownNames(ByVal languages As List(Of String), ByVal overwrite As Boolean)

        UpdateShownNames(languages, overwrite, VarCols)

        VarCols = GetColumnDefinitionMap(True)

    End Sub

    ''' <summary>
    ''' A failure is shown in a message box instead of being thrown, and CurrentTransaction then
    ''' keeps its previous value.
    ''' </summary>
    Public Sub BeginTransaction()
        Try
            CurrentTransaction = _conMgr.BeginTransaction()
        Catch ex As Exception
            Common.MyMsgBoxForAPI(My.Resources.Resources.NestedBiginNotAllowed & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Errors are passed on to the caller. CurrentTransaction is cleared only when the commit succeeds.
    ''' </summary>
    Public Sub CommitTransaction()
        Try
            _conMgr.Commit()
            CurrentTransaction = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Errors are shown, not thrown; CurrentTransaction is cleared only when the rollback succeeds.
    ''' </summary>
    Public Sub RollbackTransaction()
        Try
            CurrentTransaction.Rollback()
            CurrentTransaction = Nothing
        Catch ex As Exception
            Common.MyMsgBoxForAPI(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Splits a field dictionary into SQL updates for one group. All Groups-table fields go into
    ''' one UPDATE Groups keyed with an empty string, and each extended field gets its own UPDATE
    ''' keyed with its ColumnId. For RowID 7, Description and AlterDate give UPDATE Groups SET
    ''' Description = p1, AlterDate = p2 WHERE RowID = 7, and Cost gives an update WHERE IDInGroups
    ''' = 7 AND ColumnID = 'Cost'. The Groups command is added after the extended ones.
    ''' </summary>
    Private Function GetUpdateCommands(Fields As Dictionary(Of String, Object), TheRowID As Integer) As Dictionary(Of DbCommand, String)
        Dim colD As ColumnDefiner
        Dim retVar As New Dictionary(Of DbCommand, String)

        '... Filling the query
        Dim qInfo As New querylist
        qInfo.Command = _conMgr.CreateCommand("", CurrentTransaction)
        qInfo.FieldNames = New List(Of String)

        Dim theparam As DbParameter()
        Dim field As String
        Dim upStr As String

        ' The keys are copied to an array first. Every key must exist in VarCols, which
        ' WriteGroupInfo ensures by filtering.
        Dim copyColList(Fields.Count - 1) As String
        Fields.Keys.CopyTo(copyColList, 0)
        For Each field In copyColList
            If field <> "TaskInGantt" Then
                colD = VarCols(field.ToUpper)
                upStr = ""
                ' RowID identifies the row and is never written; TaskInGantt is skipped above.
                If colD.ColumnId <> "RowID" Then
                    ReDim theparam(0)

                    upStr = GetUpdateString(field, Fields, theparam)
                    ' An empty update string means the format has no mapping, and the field is
                    ' left out.
                    If upStr <> "" Then

                        Select Case colD.FromWhichTable
                            Case FromWhichTableEnum.Minutes
                                'Groups
                                qInfo.Command.CommandText &= ", " & upStr
                                qInfo.Command.Parameters.AddRange(theparam)
                                qInfo.FieldNames.Add(colD.HardColumnName)
                            Case FromWhichTableEnum.DataMinutesExtended
                                'xTendedFieldData
                                Dim comd2 As DbCommand = _conMgr.CreateCommand("", CurrentTransaction)
                                comd2.CommandText = "Update xTendedFieldData SET " & upStr &
                                    " WHERE IDInGroups = " & TheRowID & " AND ColumnID = '" & CommonFunctions.String2SQL(colD.ColumnId, True) & "'"
                                comd2.Parameters.AddRange(theparam)
                                retVar.Add(comd2, colD.ColumnId)

                        End Select

                    End If
                End If
            End If
        Next
        If qInfo.Command.CommandText <> "" Then
            qInfo.Command.CommandText = qInfo.Command.CommandText.TrimStart(","c)
            qInfo.Command.CommandText = "Update Groups SET " & qInfo.Command.CommandText & String.Format(" WHERE {0} = {1}", _conMgr.IDColName, TheRowID)
            retVar.Add(qInfo.Command, "")
        End If
        Return retVar

    End Function
    ''' <summary>
    ''' Builds the SET fragment and its single parameter for one field, typed by the column's
    ''' format. Yes/no becomes Int32, dates a Double from ToDbDateAsNumber, numbers Double, integers
    ''' Int64, blobs Binary, and text a String of size 1000. Formats not listed return an empty
    ''' string.
    ''' </summary>
    Private Function GetUpdateString(ByVal field As String, ByVal Fields As Dictionary(Of String, Object), ByRef params As DbParameter()) As String

        Dim retvar As String = ""

        Dim colD As ColumnDefiner
        Dim param As DbParameter
        colD = VarCols(field.ToUpper)
        Dim value As Object = Fields(field)
        Dim parameterName As String = _conMgr.GetParameterName(colD.HardColumnName)
        Select Case colD.FieldFormat
            Case FieldFormat.YesNo
                param = _conMgr.CreateParameter(parameterName, Common.Bool2SQLValue(CBool(value)))
                param.DbType = DbType.Int32
                param.Size = 4
                params(0) = param
                retvar = colD.HardColumnName & " = " & parameterName
            Case FieldFormat.Date
                param = _conMgr.CreateParameter(parameterName, _conMgr.ToDbDateAsNumber(value))
                param.DbType = DbType.Double
                param.Size = 8
                params(0) = param
                retvar = colD.HardColumnName & " = " & parameterName
            Case FieldFormat.Number
                param = _conMgr.CreateParameter(parameterName, value)
                param.DbType = DbType.Double
                param.Size = 8
                params(0) = param
                retvar = colD.HardColumnName & " = " & parameterName
            Case FieldFormat.[Integer]
                param = _conMgr.CreateParameter(parameterName, value)
                param.DbType = DbType.Int64
                param.Size = 8
                params(0) = param
                retvar = colD.HardColumnName & " = " & parameterName
            Case FieldFormat.Blob
                ' A missing blob is written as DBNull so the column is cleared; the size is 2^31 -
                ' 1, that is 2147483647 bytes.
                param = _conMgr.CreateParameter(parameterName, If(value Is Nothing, DBNull.Value, value))
                param.DbType = DbType.Binary
                param.Size = CInt(Math.Pow(2, 31) - 1)
                params(0) = param
                retvar = colD.HardColumnName & " = " & parameterName

            Case FieldFormat.Text
                ' Columns listed in CaseTrimNeeded have their text passed through CaseTrim first.
                If NeedsCaseTrim(colD.HardColumnName) Then
                    param = _conMgr.CreateParameter(parameterName, CommonFunctions.CaseTrim(value))
                Else
                    param = _conMgr.CreateParameter(parameterName, value)
                End If
                param.DbType = DbType.String
                param.Size = 1000
                If NeedsCaseTrim(colD.HardColumnName) Then

                    params(0) = param
                    retvar = colD.HardColumnName & " = " & parameterName
                Else
                    params(0) = param
                    retvar = colD.HardColumnName & " = " & parameterName
                End If
        End Select
        Return retvar

    End Function

    Private Function NeedsCaseTrim(fieldname As String) As Boolean
        For Each fldTrimmedName As String In CaseTrimNeeded
            If fieldname = fldTrimmedName Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' Writes the changed fields of one existing group, and Fields must contain RowID. The identity
    ''' is first checked for duplicates against every other row. Then only fields known to VarCols
    ''' are written, AlterDate is set to now and ArticleDate is never changed. QDAPIExceptions pass
    ''' through, and other failures are wrapped.
    ''' </summary>
    Public Sub WriteGroupInfo(ByRef Fields As Dictionary(Of String, Object))

        Try
            Dim RowID As Long = Fields("RowID")

            ';------------------------------------------------------------------------------------------
            '; Check for duplicated reference, description, family, manufacturer, userdefinedfields
            ';------------------------------------------------------------------------------------------

            If Not ReferenceRecognitionFlag Then
                If Fields.ContainsKey("Reference") OrElse
                Fields.ContainsKey("Description") OrElse
                Fields.ContainsKey("Family") OrElse
                Fields.ContainsKey("Manufacturer") OrElse
                Fields.ContainsKey("UserDefinedField") Then
                    ' All five identity keys are read once any of them is present, so a partial
                    ' set raises a missing-key error that the outer catch wraps.
                    Dim Reference As String = Fields("Reference")
                    Dim Description As String = Fields("Description")
                    Dim Family As String = Fields("Family")
                    Dim Manufacturer As String = Fields("Manufacturer")
                    Dim UserDefinedField As String = Fields("UserDefinedField")

                    If String.IsNullOrEmpty(Reference) AndAlso String.IsNullOrEmpty(Description) AndAlso String.IsNullOrEmpty(Family) AndAlso String.IsNullOrEmpty(Manufacturer) AndAlso String.IsNullOrEmpty(UserDefinedField) Then
                        Throw New QDAPIException(30112)
                    End If
                    ' RowID <> @RowID excludes the group itself, so saving it with an unchanged
                    ' identity does not count as a duplicate. This check runs outside
                    ' CurrentTransaction, unlike the reference-only check below.
                    Using cmd As DbCommand = _conMgr.CreateCommand("SELECT COUNT(*) FROM Groups WHERE RowID <> @RowID AND UPPER(Reference) = UPPER(@Reference) AND UPPER(Description) = UPPER(@Description) AND UPPER(Family) = UPPER(@Family) AND UPPER(Manufacturer) = UPPER(@Manufacturer) AND UPPER(UserDefinedField) = UPPER(@UserDefinedField)")
                        AddParameter2Cmd(cmd, "@RowID", DbType.Int32, 0, RowID)
                        AddParameter2Cmd(cmd, "@Reference", DbType.String, 100, Reference)
                        AddParameter2Cmd(cmd, "@Description", DbType.String, 1000, Description)
                        AddParameter2Cmd(cmd, "@Family", DbType.String, 50, Family)
                        AddParameter2Cmd(cmd, "@Manufacturer", DbType.String, 50, Manufacturer)
                        AddParameter2Cmd(cmd, "@UserDefinedField", DbType.String, 50, UserDefinedField)
                        If cmd.ExecuteScalar() > 0 Then
                            Throw New QDAPIException(30183, "")
                        End If
                    End Using
                End If
            Else
                If Fields.ContainsKey("Reference") Then
                    Dim Reference As String = Fields("Reference")
                    If String.IsNullOrEmpty(Reference) Then
                        Throw New QDAPIException(30114)
                    End If
                    Using cmdCD As DbCommand = _conMgr.CreateCommand("SELECT COUNT(*) FROM Groups WHERE RowID <> @RowID AND UPPER(Reference) = UPPER(@Reference)", CurrentTransaction)
                        AddParameter2Cmd(cmdCD, "@RowID", DbType.Int32, 0, RowID)
                        AddParameter2Cmd(cmdCD, "@Reference", DbType.String, 100, Reference)
                        If cmdCD.ExecuteScalar() > 0 Then
                            Throw New QDAPIException(30182, "")
                        End If
                    End Using
                End If
            End If
            ';------------------------------------------------------------------------------------------
            ';        Write Groups table
            ';------------------------------------------------------------------------------------------

            '.... Remove unallowed fields

            Dim cleanFields As New Dictionary(Of String, Object)(Fields)
            For Each fieldName As String In Fields.Keys
                If Not VarCols.ContainsKey(fieldName.ToUpper) Then
                    cleanFields.Remove(fieldName)
                End If
            Next

            ' AlterDate is always stamped; ArticleDate is removed so the creation date stays as it
            ' was first written.
            cleanFields("AlterDate") = Now
            If cleanFields.ContainsKey("ArticleDate") Then
                cleanFields.Remove("ArticleDate")
            End If

            Dim queries As Dictionary(Of DbCommand, String) = GetUpdateCommands(cleanFields, CInt(RowID))
            For Each cmdGroups As DbCommand In queries.Keys
                ' Zero rows affected means the target row is missing. For an extended field this
                ' is normal on first write: a (RowID, ColumnID) row is inserted and the same
                ' update is run again. For the Groups update, or anything else, the loop stops and
                ' the commands not yet run are skipped.
                If cmdGroups.ExecuteNonQuery() = 0 Then
                    Dim cmdInsert As DbCommand = _conMgr.CreateCommand("")
                    If cmdGroups.CommandText.ToLower.StartsWith("update groups") OrElse Not cmdGroups.CommandText.ToLower.StartsWith("update xtendedfielddata") Then
                        Exit For
                    End If

                    Dim cmdText As String
                    cmdText = "Insert INTO xTendedFieldData (IDInGroups,ColumnID) Values(" & RowID & ",'" & CommonFunctions.String2SQL(queries(cmdGroups), True) & "')"
                    CommandExecNonQuery(cmdText, cmdInsert)
                    cmdGroups.ExecuteNonQuery()
                End If
            Next

        Catch ex As QDAPIException
            ' Rethrown unchanged so the caller sees the original code instead of the generic write
            ' error.
            Throw ex
        Catch ex As Exception
            Throw New QDAPIException(30184, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Reads the stored settings and enforces the file version. Read errors are ignored by On Error
    ''' Resume Next, leaving the defaults. Version 0 on a writable database is treated as new and
    ''' stamped 19. Versions below 19 are upgraded, 20 is accepted as is, and 21 or above close the
    ''' database and throw.
    ''' </summary>
    Protected Overrides Sub LoadSettings()
        Dim savedVersion As Int32

        'Lecture des paramètres stocks dans informations
        On Error Resume Next
        savedVersion = CInt(GetInformationValue("#FILEVERSION#", 0))
        _CentralizedStorage = GetInformationValue("#CentralizedStorage#", False)
        _HideLevels = GetInformationValue("#HideLevels#", 0)
        On Error GoTo 0

        If savedVersion = 0 AndAlso Not _dbInfo.ConnectionManager.IsReadOnly() Then
            AllowWritingPrivateVariables = True
            SetInformation("#FILEVERSION#", 19, "", Nothing)
            AllowWritingPrivateVariables = False

            savedVersion = 19
        End If

        If savedVersion < 19 Then
            UpgradeTheFile(savedVersion)
        ElseIf savedVersion > 19 Then
            ' Only version 20, one above the supported 19, passes this test.
            If savedVersion - 19 - 1 = 0 Then
                'Ok on continue
            Else
                Close()
                Throw New QDAPIException(30105)
            End If
        End If

        ' Makes sure the macro table exists whenever the database can be modified.
        If _conMgr.IsUpgradeable() Then
            AddMacroSupportIfNeeded()
        End If

    End Sub

    ''' <summary>
    ''' Versions below 16 cannot be upgraded. A writable database asks the user, or proceeds without
    ''' asking when Common.MustBeSilent is set. A read-only one only warns; with the answer left at
    ''' No, it is closed and throws. The waiting bar is stopped before and after the upgrade.
    ''' </summary>
    Private Sub UpgradeTheFile(ByVal localFileVersion As Int32)

        If localFileVersion < 16 Then
            Throw New QDAPIException(30102)
        End If

        QdvApi.MainWaitingBar.StopAllProcesses()

        Dim dr As DialogResult = DialogResult.No

        If _conMgr.IsUpgradeable() Then
            If Not Common.MustBeSilent Then
                dr = MessageBox.Show(My.Resources.Resources.UPGRADE_Warning, My.Resources.Resources.UPGRADE_Warning_Title, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            Else
                dr = DialogResult.Yes
            End If
        Else
            If Not Common.MustBeSilent Then
                MessageBox.Show(My.Resources.Resources.UPGRADE_Warning_ReadOnlyDatabase, My.Resources.Resources.UPGRADE_Warning_Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If


        If dr = DialogResult.Yes Then
            Try
                QdvApi.MainWaitingBar.StartProcess(String.Format(My.Resources.Resources.STATUS_UpgradeDatabase, _dbInfo.Name), 100, True, False, 5000)

                ' A False result closes the database without throwing.
                If Not UpgradeGroupDatabaseToLatestVersion(localFileVersion) Then
                    Close()
                End If
            Finally
                QdvApi.MainWaitingBar.StopAllProcesses()
            End Try
        Else
            Close()
            Throw New QDAPIException(30111)
        End If
    End Sub

    ''' <summary>
    ''' Runs every step between CurrentVersion and 19 in one transaction and then stamps version 19.
    ''' Only the step to 19 does work: it adds the SetImage column, moves EmbeddedExcel content into
    ''' it and registers its definition. Starting from 16 or 17 also resets the column definitions
    ''' to default. Any failure rolls back and throws.
    ''' </summary>
    Private Function UpgradeGroupDatabaseToLatestVersion(ByVal CurrentVersion As Int32) As Boolean

        If CurrentVersion < 16 Then
            Return False
        End If

        Try
            Dim i As Int32

            If CurrentVersion < 19 Then

                BeginTransaction()

                For i = CurrentVersion + 1 To 19

                    If i = 19 Then
                        Using cmd As DbCommand = _conMgr.CreateCommand("", CurrentTransaction)
                            If _conMgr.IsFileDatabase Then
                                ' File databases and server databases need different ALTER syntax
                                ' and blob types.
                                cmd.CommandText = "Alter Table Groups Add Column SetImage blob "
                                cmd.ExecuteNonQuery()
                            Else
                                cmd.CommandText = "Alter Table Groups Add [SetImage] [varbinary](max)"
                                cmd.ExecuteNonQuery()
                            End If
                            ' Existing embedded workbooks move to the new column, and
                            ' EmbeddedExcel is cleared in the same statement.
                            cmd.CommandText = "Update Groups Set SetImage = EmbeddedExcel, EmbeddedExcel = NULL"
                            cmd.ExecuteNonQuery()
                            cmd.CommandText = "Insert Into FieldNames (HardColumnName ,ColumnId, FromWhichTable, FieldFormat, Allowed, Visible, ReservedForSystem) Values('SetImage','SetImage',0,6,0,0,1)"
                            cmd.ExecuteNonQuery()
                        End Using
                        If CurrentVersion < 18 Then
                            SetColumnDefinitionToDefault(Estimate.View.Minutes)
                        End If
                    End If
                Next

                AllowWritingPrivateVariables = True
                SetInformation("#FILEVERSION#", 19, "", Nothing)
                AllowWritingPrivateVariables = False

                CommitTransaction()

            End If

        Catch ex As Exception
            RollbackTransaction()
            Throw New QDAPIException(30183, ex)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Deletes every group and its extended data, plus the tree structure when asked. For Jet4 the
    ''' statements are split on ; and run one by one through ExecuteNonQuery2 without
    ''' CurrentTransaction; other providers run the whole batch within it.
    ''' </summary>
    Public Sub ClearGroup(ByVal clearAlsoTreeStructure As Boolean)

        Dim commandText As String = "DELETE FROM Groups; DELETE FROM xTendedFieldData" & If(clearAlsoTreeStructure, "; DELETE FROM TreeTable", "")

        If _conMgr.Provider = EProvider.Jet4 Then
            For Each command As String In commandText.Split(";"c)
                If Not String.IsNullOrEmpty(command) Then
                    _conMgr.ExecuteNonQuery2(command)
                End If
            Next
        Else
            _conMgr.ExecuteNonQuery(commandText, CurrentTransaction)
        End If
    End Sub

    Public Function CreateCommand(ByVal cmdText As String) As DbCommand
        Return _conMgr.CreateCommand(cmdText)
    End Function

    ''' <summary>
    ''' Writes every default set column definition. Allowed, non-system columns get their shown name
    ''' from the resource Field_ plus the ColumnId, and a missing resource shows an error and keeps
    ''' the default name. The view is rebuilt once at the end instead of after each column.
    ''' </summary>
    Public Sub LocalizeGroupDB()
        For Each col As ColumnDefiner In Common.DefaultColumnsSetsSettings
            If col.Allowed = 1 And Not col._ReservedForSystem Then
                Dim descr As String = My.Resources.Resources.ResourceManager.GetString("Field_" & col.ColumnId, Nothing)
                If descr Is Nothing Then
                    Common.MyMsgBoxForAPI(My.Resources.Resources.ResNameField & col.ColumnId & My.Resources.Resources.DoesNotEx, MsgBoxStyle.Critical, My.Resources.Resources.ErrorSimple)
                Else
                    col.ShownFieldName = descr
                End If
            End If
            SetColumnDefinition(Estimate.View.Minutes, col, False, True)
        Next
        CreateSetsView()
    End Sub

#Region "Macro Handling"
    ''' <summary>
    ''' Macros live in Environ under the ID #MACRO#_ plus the macro ID, with
    ''' ProgressStatementItBelongs 0. Returns each macro ID, without the prefix, mapped to its
    ''' stored file name, in RowID order.
    ''' </summary>
    Public Function GetAllMacros() As Dictionary(Of String, String)

        Dim macros As New Dictionary(Of String, String)
        Using cmd As DbCommand = _conMgr.CreateCommand("Select ID, FileName from Environ Where ProgressStatementItBelongs = 0 AND ID Like '#MACRO#_%' ORDER BY RowID")
            Using adapter As DbDataAdapter = _conMgr.CreateDataAdapter(cmd)
                Using environTable As New DataTable
                    adapter.Fill(environTable)
                    For Each row As DataRow In environTable.Rows
                        macros.Add(row("ID").replace("#MACRO#_", ""), row("FileName"))
                    Next
                End Using
            End Using
        End Using
        Return macros
    End Function

    ''' <summary>
    ''' Writes a macro's stored bytes to savingLocation, or to its stored file name when
    ''' savingLocation is empty.
    ''' </summary>
    Public Sub GetMacro(ByVal macroID As String, ByVal savingLocation As String, ByVal replace As Boolean)
        GetFileFromEnvironTable("#MACRO#_" & macroID, savingLocation, replace, 0)
    End Sub
    ''' <summary>
    ''' Stores the file's bytes under the macro ID; a non-empty displayName is kept as the file
    ''' name.
    ''' </summary>
    Public Sub SaveMacro(ByVal macroID As String, ByVal sourceLocation As String, ByVal displayName As String)
        SaveFileToEnvironTable("#MACRO#_" & macroID, sourceLocation, displayName, 0)
        IsDirty = True
    End Sub

    Public Sub RemoveMacro(ByVal macroID As String)
        RemoveRecordFromEnvironTableIfExist("#MACRO#_" & macroID, 0)
        IsDirty = True
    End Sub

    ''' <summary>
    ''' IDs are compared ignoring case, so macro and MACRO name the same macro.
    ''' </summary>
    Public Function MacroExists(ByVal macroID As String) As Boolean
        Dim id As String = "#MACRO#_" & UCase(CommonFunctions.String2SQL(macroID, True))
        Dim iProgressStatement As Integer = 0

        If GetCount("FROM Environ WHERE ProgressStatementItBelongs = " & iProgressStatement & " AND UPPER(ID) = '" & UCase(id) & "'") <= 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Changes only the stored file name and leaves the ID as it is. IDs are saved uppercase by
    ''' SaveFileToEnvironTable, which is why the exact ID comparison here finds them.
    ''' </summary>
    Public Sub RenameMacro(ByVal macroID As String, ByVal newMacroName As String)
        If MacroExists(macroID) Then
            Dim id As String = "#MACRO#_" & UCase(CommonFunctions.String2SQL(macroID, True))
            Dim iProgressStatement As Integer = 0
            Using cmd As DbCommand = _conMgr.CreateCommand("Update Environ Set FileName = @MyFileName WHERE ProgressStatementItBelongs = " & iProgressStatement & " AND ID = '" & id & "'")
                Common.AddParameter2Cmd(cmd, "@MyFileName", DbType.String, 8, newMacroName)

                cmd.ExecuteNonQuery()
            End Using

            IsDirty = True
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string when no record exists; otherwise writes the bytes to disk and
    ''' returns the stored file name. An existing target file is deleted when replace is set and
    ''' refused otherwise, and a missing folder is created.
    ''' </summary>
    Private Function GetFileFromEnvironTable(ByVal recordName As String, ByVal savingLocation As String, ByVal replace As Boolean, _
                                    ByVal progressStatement As Integer) As String

        recordName = UCase(CommonFunctions.String2SQL(recordName, True))
        Using cmd As DbCommand = _conMgr.CreateCommand("SELECT RowID, ID, FileName, BinaryData FROM Environ WHERE ProgressStatementItBelongs = " & progressStatement & " AND UPPER(ID) = '" & UCase(recordName) & "'")
            Using adapter As DbDataAdapter = _conMgr.CreateDataAdapter(cmd)

                Using environTable As New DataTable

                    adapter.Fill(environTable)

                    If environTable.Rows.Count = 0 Then
                        Return ""

                    End If

                    If savingLocation = "" Then
                        If environTable.Rows(0)("FileName") <> "" Then
                            savingLocation = environTable.Rows(0)("FileName")
                        Else
                            Throw New QDAPIException(30036)

                        End If
                    End If
                    ' Every error in this block, including the refusal to overwrite, reaches the
                    ' caller as the same wrapped file error.
                    Try
                        If File.Exists(savingLocation) Then
                            If replace Then
                                Try
                                    My.Computer.FileSystem.DeleteFile(savingLocation)

                                Catch ex As Exception

                                    Throw New QDAPIException(30038, ex)

                                End Try
                            Else
                                Throw New QDAPIException(30004)

                            End If
                        End If
                    Catch ex As Exception

                        Throw New QDAPIException(30036, ex)

                    End Try

                    Dim savedFile() As Byte = DirectCast(environTable.Rows(0)("BinaryData"), Byte())

                    If Not System.IO.Directory.Exists(CommonFunctions.GetPath(savingLocation)) Then
                        System.IO.Directory.CreateDirectory(CommonFunctions.GetPath(savingLocation))

                    End If

                    Try

                        QdvApi.MyBlobManager.ByteArrayToFile(savedFile, savingLocation)

                    Catch ex As Exception

                        Throw New QDAPIException(30159, ex)

                    End Try

                    Return environTable.Rows(0)("FileName")

                End Using

            End Using

        End Using


    End Function

    ''' <summary>
    ''' Deletes a record only when the count shows it exists, and marks the database dirty only in
    ''' that case.
    ''' </summary>
    Private Sub RemoveRecordFromEnvironTableIfExist(ByVal recordname As String, ByVal ProgressStatement As Integer)

        recordname = UCase(CommonFunctions.String2SQL(recordname, True))

        If GetCount("FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID) = '" & UCase(recordname) & "'") <= 0 Then
            Exit Sub

        End If

        Using cmd As DbCommand = _conMgr.CreateCommand
            cmd.CommandText = "DELETE FROM Environ" & " WHERE " & "ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID)= '" & UCase(recordname) & "'"

            cmd.ExecuteNonQuery()
        End Using

        IsDirty = True
    End Sub


    ''' <summary>
    ''' Saves a file as a record. An existing row with the same ID and statement is updated,
    ''' otherwise a new one is added, and the command builder derives the insert or update. The
    ''' source file must exist, and the ID is stored uppercase.
    ''' </summary>
    Private Sub SaveFileToEnvironTable(ByVal recordName As String, ByVal sourceLocation As String, ByVal displayName As String, ByVal progressStatement As Integer)

        recordName = UCase(CommonFunctions.String2SQL(recordName, True))

        If sourceLocation = "" Then
            Throw New QDAPIException(30036)

        End If

        Try

            If Not File.Exists(sourceLocation) Then
                Throw New QDAPIException(30036)

            End If
        Catch ex As Exception
            Throw New QDAPIException(30036)

        End Try

        Using cmd As DbCommand = _conMgr.CreateCommand("SELECT RowID, ProgressStatementItBelongs, ID, FileName, BinaryData FROM Environ WHERE ProgressStatementItBelongs = " & progressStatement & " AND UPPER(ID) = '" & UCase(recordName) & "'")

            Using adapter As DbDataAdapter = _conMgr.CreateDataAdapter(cmd)
                Using cmdBuilder As DbCommandBuilder = _conMgr.CreateCommandBuilder(adapter)
                    Using environTable As New DataSet

                        adapter.Fill(environTable, "Environ")

                        If environTable.Tables("Environ").Rows.Count = 0 Then
                            environTable.Tables("Environ").Rows.Add()
                        End If

                        Dim myFi As Byte()
                        Try
                            myFi = QdvApi.MyBlobManager.FileToByteArray(sourceLocation)
                        Catch ex As Exception
                            Throw New QDAPIException(30160, ex)

                        End Try
                        environTable.Tables("Environ").Rows(0)("ProgressStatementItBelongs") = progressStatement
                        environTable.Tables("Environ").Rows(0)("BinaryData") = myFi
                        environTable.Tables("Environ").Rows(0)("ID") = recordName
                        ' Without a display name, the full source path is stored as the file name.
                        If displayName <> "" Then
                            environTable.Tables("Environ").Rows(0)("FileName") = displayName
                        Else
                            environTable.Tables("Environ").Rows(0)("FileName") = sourceLocation
                        End If
                        '' Wanna comment this call? Look for BeginTransaction in this code before deciding
                        adapter.Update(environTable, "Environ")

                        IsDirty = True

                    End Using
                End Using
            End Using
        End Using

    End Sub


    ''' <summary>
    ''' SqlCondition must start with FROM: GetCount("FROM Environ WHERE ...") runs SELECT COUNT(*)
    ''' FROM Environ WHERE .... The command does not join CurrentTransaction.
    ''' </summary>
    Private Function GetCount(ByVal SqlCondition As String) As Int32

        Dim retVar As Int32 = 0
        Using cmd As DbCommand = _conMgr.CreateCommand("SELECT COUNT(*) " & SqlCondition)

            retVar = CInt(cmd.ExecuteScalar())

        End Using
        Return retVar
    End Function

    ''' <summary>
    ''' Creates the Environ table when it is absent. The unique index on
    ''' (ProgressStatementItBelongs, ID) allows one record per ID and statement, matching the save
    ''' path, which updates an existing row instead of adding another.
    ''' </summary>
    Private Sub AddMacroSupportIfNeeded()
        If Not _conMgr.TableExists("Environ") Then
            _conMgr.ExecuteNonQuery(String.Format(
            "CREATE TABLE Environ (
                RowID {0} PRIMARY KEY,
                ID nchar(60) DEFAULT '' NOT NULL ,
                ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL ,
                FileName nvarchar(260) DEFAULT '' NOT NULL ,
                BinaryData {1}
                );
            CREATE UNIQUE INDEX IX_Environ_ID ON Environ (ProgressStatementItBelongs, ID);", _conMgr.SQLDataType("int primary key"), _conMgr.SQLDataType("blob")))
        End If
    End Sub

#End Region

End Class
End Namespace
