' Wraps one article database on top of QDVDatabase. Open loads the field definitions from
' FieldNames into the VarCols cache and builds a view that joins Articles with the material rows
' (ColumnsDataMT), workforce rows (ColumnsDataWF) and extended-field rows (xTendedFieldData).
' GetArticleInfo reads single articles from that view into dictionaries keyed by ColumnID, and
' WriteArticleInfo splits such a dictionary back into per-table UPDATE commands. Every method that
' changes field definitions reloads VarCols and recreates the view afterwards, so the cache and
' the view match FieldNames. File databases match keys case-insensitively through the lowercase
' shadow columns LReference and LDescription, and can attach an external rebates file whose rates
' take part in the view. The class also stores settings as #NAME# information values, upgrades old
' files to version 23, exports to Excel and keeps macro files in the Environ table.
Imports System.Transactions
Imports System.IO
Imports System.Data.Common
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports Qdv.CommonApi
Imports SpreadsheetGear

Namespace QDAPI
''' <summary>
''' One open article database: the connection and settings come from QDVDatabase, and this class
''' adds article CRUD, field-definition management, the article view, rebates, file upgrades and
''' macro storage.
''' </summary>
Public Class ArticleDatabase
    Inherits QDVDatabase

    ''' <summary>
    ''' Set to True by the macro methods further down; no shown method sets it back to False, so the
    ''' owner resets it after saving.
    ''' </summary>
    Private _IsDirty As Boolean = False
    ''' <summary>
    ''' The Friend settings from here on mirror values stored in the settings table;
    ''' ReadDataWhenLoading fills some of them and WriteTechnicalInformation or
    ''' WriteGeneralInformation copies and persists them.
    ''' </summary>
    Friend QueryForeignProgram As Boolean = False
    Friend SearchPrefix As String = ""
    Friend RebatesAreExternalFlag As Boolean = False
    Friend HandleSuppliersFlag As Boolean = False
    Friend UseKMaterial As Boolean = False
    Friend UseKWorkforce As Boolean = False
    ''' <summary>
    ''' Default used until ReadDataWhenLoading reads #TreeStructureBoundOn#, which falls back to the
    ''' numeric value 2 when the setting is absent.
    ''' </summary>
    Friend TreeStructureBoundOn As QDVDatabase.IndexFields = QDVDatabase.IndexFields.Reference
    Friend DatabaseIsVirtual As Boolean = False
    ''' <summary>
    ''' Starts True here, but ReadDataWhenLoading uses False as its default, so a database without
    ''' the #CentralizedStorage# setting ends up with False.
    ''' </summary>
    Friend CentralizedStorage As Boolean = True
    Friend NumTariff As String = ""
    Friend NumCatalog As String = ""
    Friend ManufacturerTelephone As String = ""
    Friend ManufacturerAddress As String = ""
    ''' <summary>
    ''' Set in CreateArticleView to the short name of the database path, then replaced by the
    ''' manufacturer name from the rebates header when LoadRebates finds one.
    ''' </summary>
    Private _manufacturerName As String
    ''' <summary>
    ''' True while the view joins external rebates; for file databases this also means RebatesFile
    ''' is attached to the connection, which is why Close detaches it before closing.
    ''' </summary>
    Private _useExternalRebates As Boolean = False

    ''' <summary>
    ''' Only stores the arguments in the base class; the connection, settings, VarCols and the view
    ''' are set up later by Open.
    ''' </summary>
    Public Sub New(ByVal commonApi As Common, ByVal pathToDb As String, ByVal databaseInfo As QDVDatabaseInfo, ByVal databaseKey As String)
        MyBase.New(commonApi, pathToDb, databaseInfo, databaseKey)
    End Sub

    Public Property IsDirty As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal value As Boolean)
            _IsDirty = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until CreateArticleView has run during Open.
    ''' </summary>
    Public ReadOnly Property ManufacturerName As String
        Get
            Return _manufacturerName
        End Get
    End Property

    ''' <summary>
    ''' ArticlesImage contains a list of Articles whom have the
    ''' same properties
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> Public Class ArticlesImage
#Region "Variables"

        Public Articles As List(Of ArticlesImg) ' The list of articles

#End Region

#Region "Subs"

        Public Sub New()
            MyBase.New()
            Me.Articles = New List(Of ArticlesImg)
        End Sub

#End Region

#Region "Types"

        ''' <summary>
        ''' Marked Serializable, like its container, so a list of article images can be serialized
        ''' as a whole, for example to carry them between processes or through a clipboard.
        ''' </summary>
        <Serializable()> Public Class ArticlesImg
#Region "Variables"

            Public RowID As Long = 0 ' Row id in the Article table
            Public Quantity As Double = 0.0# 'Quantity
            Public Path As Integer = 0 'path level
            Public DatabaseName As String = ""    'Database Name
            Public Reference As String = "" 'Reference
            Public Description As String = "" 'Description
            Public Family As String = "" 'Family
            Public Manufacturer As String = "" 'Manufacturer
            Public UserDefinedField As String = "" 'User defined key
            Public Supplier As String = "" 'Supplier
            Public Unit As String = "" 'Unit
            Public ImportEmbeddedExcel As Boolean = True 'Import EmbeddedExcel ?
            Public ImportEmbeddedWord As Boolean = True 'Import EmbeddedWord ?
            ''' <summary>
            ''' Has no initializer, so a new image starts at 0.
            ''' </summary>
            Public AlwaysImport As Integer 'Does this article always import previous fields content ?
            Public Bold As Integer = 0 'Article is writen in Bold
            Public Italic As Integer = 0 'Article is writen in Italic
            Public Underline As Integer = 0 'Article is underlined
            Public Strikeout As Integer = 0 'Article is written barred
            Public Color As Estimate.ColorMarking = Estimate.ColorMarking.NoColor 'Color of an article
            ''' <summary>
            ''' Field values keyed by ColumnID, in the same shape that GetArticleInfo fills and
            ''' WriteArticleInfo consumes.
            ''' </summary>
            Public Fields As Dictionary(Of String, Object) 'An object Dictionary of fields
            ''' <summary>
            ''' Free fields kept as a byte array image rather than as the Fields dictionary.
            ''' </summary>
            Public InputFields As Byte() 'A serialized image of articles' free fields
            ''' <summary>
            ''' SetDepth, QuantityPerUnit and SetId are only meaningful for rows that belong to a
            ''' set of articles.
            ''' </summary>
            Public SetDepth As Integer = 0 'For sets, contains the depth level of processing
            Public QuantityPerUnit As Double = 0.0# 'For sets, contains quantity for 1 set
            Public SetId As String = "" 'Internal Id for the current set

#End Region

        End Class

#End Region

    End Class

    ''' <summary>
    ''' Transfer object for GetGeneralInformation and WriteGeneralInformation; its date fields
    ''' default to the moment of construction.
    ''' </summary>
    Public Class GeneralInfoArticlesDB

#Region "Variables / Types"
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
#End Region
    End Class

    ''' <summary>
    ''' Transfer object for GetTechnicalInformation and WriteTechnicalInformation;
    ''' CentralizedStorage defaults to False here, while the matching field of ArticleDatabase
    ''' starts True.
    ''' </summary>
    Public Class TechnicalInfoArticlesDB
#Region "Variables / Types"
        Public QueryForeignProgram As Boolean = False
        Public SearchPrefix As String = ""
        Public ReferenceRecognitionFlag As Boolean = False
        Public RebatesAreExternalFlag As Boolean = False 'Rebates are stored in an external file
        Public HandleSuppliersFlag As Boolean = False
        Public UseKMaterial As Boolean = False
        Public UseKWorkforce As Boolean = False
        ''' <summary>
        ''' DatabaseIsLocked, Encrypted and Key are copied into the base members by
        ''' WriteTechnicalInformation but are not written back to the settings table by that method.
        ''' </summary>
        Public DatabaseIsLocked As Boolean = False
        Public DatabaseIsVirtual As Boolean = False
        Public Encrypted As Boolean = False
        Public Key As String = ""
        Public TreeStructureBoundOn As QDVDatabase.IndexFields = QDVDatabase.IndexFields.Reference
        Public ManufacturerCode As String = ""
        Public CentralizedStorage As Boolean = False
#End Region
    End Class

    ''' <summary>
    ''' SuppliersData is a structure that will contain all the data of
    ''' suppliers. it is used when you recover a row from the Article
    ''' database to hold all the data for the current article's supplier
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SuppliersData
#Region "Variables"

        ''' <summary>
        ''' Holds one entry per supplier row, laid out as SetSize allocates it.
        ''' </summary>
        Public Suppliers() As SupplierD ' Un tableau de supplier

#End Region

#Region "Functions/subs"

        ''' <summary>
        ''' ReDim allocates indexes 0 to Size, so SetSize(3) yields four slots; with 1-based use,
        ''' slot 0 stays empty.
        ''' </summary>
        Public Sub SetSize(ByVal Size As Integer)
            ' We allocate the table with the given size
            ' We begin indexes at 1

            ReDim Suppliers(Size)

        End Sub

#End Region

#Region "Types"

        ''' <summary>
        ''' One supplier row; the members line up with the columns of the Suppliers table that
        ''' GetArticleInfo reads.
        ''' </summary>
        Structure SupplierD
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

#End Region

    End Class

    ''' <summary>
    ''' Detaches the rebates file while the connection is still open, closes the connection and
    ''' removes this instance from the API's collection of open article databases.
    ''' </summary>
    Public Overrides Sub Close()
        Try
            ' DETACH is only issued for file databases because LoadRebates only attaches there;
            ' any error is swallowed so that closing always goes on.
            If _useExternalRebates AndAlso _conMgr.IsFileDatabase Then
                _conMgr.ExecuteNonQuery("DETACH RebatesFile")
            End If
        Catch ex As Exception
        End Try
        ' Clears the flag after closing so that a later Open can attach the rebates file again.
        CloseConnection()
        _useExternalRebates = False
        ' Every object in the chain is tested, so Close also works on an instance that was never
        ' registered in ArticleDatabases.
        If QdvApi IsNot Nothing AndAlso TheKeyInCollection IsNot Nothing AndAlso QdvApi.ArticleDatabases IsNot Nothing AndAlso QdvApi.ArticleDatabases.Contains(TheKeyInCollection) Then
            QdvApi.ArticleDatabases.Remove(TheKeyInCollection)
        End If
    End Sub

    ''' <summary>
    ''' Inserts a new article row and returns its RowID. Keys are validated first, then a duplicate
    ''' check runs in the same identification mode that lookups use, and only then is the row
    ''' inserted. Material, workforce and extended data are not created here; WriteArticleInfo
    ''' inserts those rows the first time they are written.
    ''' </summary>
    Public Function CreateArticle(ByVal Reference As String, ByVal Description As String, ByVal Family As String, ByVal Manufacturer As String, ByVal UserDefinedField As String) As Long
        ' With ReferenceRecognitionFlag an article is identified by Reference alone, which must
        ' not be empty (30114); otherwise by all five keys together, at least one of which must be
        ' non-empty (30112).
        If Not ReferenceRecognitionFlag Then
            If Reference = "" And Description = "" And Family = "" And Manufacturer = "" And UserDefinedField = "" Then
                Throw New QDAPIException(30112)
            End If
        ElseIf Reference = "" Then
            Throw New QDAPIException(30114)
        End If

        ' Check that the article does not exist yet
        If Not ReferenceRecognitionFlag Then
            ' File databases compare against the stored lowercase columns, so the check ignores
            ' case: an existing "ABC-1" and a new "abc-1" with equal other keys count 1 and raise
            ' 30113. Server databases compare the raw values with =.
            Dim cmdCount As DbCommand = _conMgr.CreateCommand(String.Format("SELECT COUNT(*) FROM Articles WHERE {0}",
                If(_conMgr.IsFileDatabase,
                   "LReference = lower(@Reference) AND LDescription = lower(@Description) AND lower(Family) = lower(@Family) AND lower(Manufacturer) = lower(@Manufacturer) AND lower(UserDefinedField) = lower(@UserDefinedField)",
                   "Reference = @Reference AND Description = @Description AND Family = @Family AND Manufacturer = @Manufacturer AND UserDefinedField = @UserDefinedField")))
            _conMgr.AddParameter(cmdCount, "@Reference", DbType.String, 100, Reference)
            _conMgr.AddParameter(cmdCount, "@Description", DbType.String, 1000, Description)
            _conMgr.AddParameter(cmdCount, "@Family", DbType.String, 50, Family)
            _conMgr.AddParameter(cmdCount, "@Manufacturer", DbType.String, 50, Manufacturer)
            _conMgr.AddParameter(cmdCount, "@UserDefinedField", DbType.String, 50, UserDefinedField)
            Dim count As Integer = CInt(cmdCount.ExecuteScalar())
            cmdCount.Dispose()
            If count > 0 Then
                Throw New QDAPIException(30113)
            End If
        Else
            ' Reference-only mode: a single match on Reference is enough to reject the new article
            ' with 30115.
            Dim cmdCount As DbCommand = _conMgr.CreateCommand(String.Format("SELECT COUNT(*) FROM Articles WHERE {0}",
                If(_conMgr.IsFileDatabase, "LReference = lower(@Reference)", "Reference = @Reference")))
            _conMgr.AddParameter(cmdCount, "@Reference", DbType.String, 100, Reference)
            Dim count As Integer = CInt(cmdCount.ExecuteScalar())
            cmdCount.Dispose()
            If count > 0 Then
                Throw New QDAPIException(30115)
            End If
        End If

        ' File databases also fill LReference and LDescription with lower() of the inputs, so
        ' later case-insensitive lookups find the row. Every provider except SOOracle appends ";
        ' SELECT <last id function>" so that one ExecuteScalar both inserts and returns the new
        ' RowID.
        Using cmd As DbCommand = _conMgr.CreateCommand(String.Format("INSERT INTO Articles (Reference, Description, Family, Manufacturer, UserDefinedField, LastUserInformation, AlterDate, ArticleDate{0}) VALUES (@Reference, @Description, @Family, @Manufacturer, @UserDefinedField, @TheUserName, @NewDate, @NewDate{1}){2}",
                If(_conMgr.IsFileDatabase, ", LReference, LDescription", ""),
                If(_conMgr.IsFileDatabase, ", lower(@Reference), lower(@Description)", ""),
                If(_conMgr.Provider <> EProvider.SOOracle, "; SELECT " & _conMgr.LastInsertIDFncName(Nothing), "")))
            _conMgr.AddParameter(cmd, "@Reference", DbType.String, 100, Reference)
            _conMgr.AddParameter(cmd, "@Description", DbType.String, 1000, Description)
            _conMgr.AddParameter(cmd, "@Family", DbType.String, 50, Family)
            _conMgr.AddParameter(cmd, "@Manufacturer", DbType.String, 50, Manufacturer)
            _conMgr.AddParameter(cmd, "@UserDefinedField", DbType.String, 50, UserDefinedField)
            _conMgr.AddParameter(cmd, "@TheUserName", DbType.String, 50, CommonFunctions.TheUserName)
            _conMgr.AddParameter(cmd, "@NewDate", DbType.Double, 8, _conMgr.ToDbDateAsNumber(DateTime.Now))
            Try
                ' The batched form returns the id directly; for SOOracle the statements run apart,
                ' and the id is read with the function that LastInsertIDFncName builds for the
                ' Articles table.
                If _conMgr.Provider <> EProvider.SOOracle Then
                    Return CLng(cmd.ExecuteScalar())
                End If
                cmd.ExecuteNonQuery()
                Return CLng(_conMgr.ExecuteScalar("SELECT " & _conMgr.LastInsertIDFncName("Articles"), Nothing))
            Catch ex As Exception
                ' Only failures of the insert itself are wrapped as 30116; validation and
                ' duplicate errors are raised earlier, outside this Try.
                Throw New QDAPIException(30116, ex)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Builds the SELECT list and FROM clause of the article view from VarCols and hands them to
    ''' CreateQDVDbView. As side effects it sets _manufacturerName, may attach the rebates file
    ''' (file databases) and sets _useExternalRebates (server databases). VarCols must be loaded
    ''' first; Open and every definition-changing method call this right after loading it.
    ''' </summary>
    Public Sub CreateArticleView()
        Dim rebatesVersion As Integer
        Dim rebatesDate As Double
        Dim viewWithExtendedFields As Byte
        ' The view always starts with the article id; file databases also expose LReference and
        ' LDescription, because GetArticleInfo filters the view on those columns.
        Dim selectList As String = "ar." & _conMgr.IDColName & If(_conMgr.IsFileDatabase, ", LReference, LDescription", "")
        Dim mtAliases As New Dictionary(Of String, String)
        Dim wfAliases As New Dictionary(Of String, String)
        Dim coldef As ColumnDefiner
        Dim fromClause As String = " FROM Articles ar "
        Dim rebatesManufacturerCode As String = ""

        ' Provisional name; LoadRebates replaces it with the header's manufacturer name when a
        ' rebates header is found.
        _manufacturerName = _dbInfo.QdvDbPath.ShortName
        If _conMgr.IsFileDatabase Then
            ' The defaults -1 for the version, 0 for the date and "" for the manufacturer code
            ' mean that no rebates are configured.
            rebatesVersion = CInt(GetInformationValue("#REBATESVERSION#", -1.0))
            rebatesDate = GetInformationValue("#REBATESDATE#", 0.0)
            rebatesManufacturerCode = GetInformationText("#MANUFACTURERCODE#", "")
            ' The rebates file is looked for as Rebates.qdbr in the folder of the database file.
            Dim rebatesFile As String = System.IO.Path.GetDirectoryName(_dbInfo.FullName) & "\Rebates.qdbr"
            ' The header is read whenever a code is stored and the file exists, but attach is True
            ' only when code, date and version all equal the values derived from the database file
            ' name. If only the date differs, the manufacturer name is still taken from the
            ' header, nothing is attached, and the view falls back to the article's own Rebate.
            If Not _useExternalRebates AndAlso Not String.IsNullOrEmpty(rebatesManufacturerCode) AndAlso rebatesVersion >= -1 AndAlso File.Exists(rebatesFile) Then
                Dim attach As Boolean = rebatesManufacturerCode = _dbInfo.QdvDbPath.ShortName AndAlso
                    rebatesDate = _conMgr.ToDbDateAsNumber(_dbInfo.QdvDbPath.DateFromFileName) AndAlso
                    rebatesVersion = _dbInfo.QdvDbPath.VersionFromFileName
                LoadRebates(rebatesVersion, _dbInfo.QdvDbPath.DateFromFileName, rebatesManufacturerCode, attach)
            End If
        Else
            ' Server databases keep rebates in their own Rebates table, so a non-empty
            ' manufacturer code is all that is needed to join it.
            rebatesManufacturerCode = _dbInfo.RebatesManufacturerCode
            _useExternalRebates = Not String.IsNullOrEmpty(rebatesManufacturerCode)
            ' Only server databases read this setting; in file databases it stays 0, so extended
            ' fields are always joined there.
            viewWithExtendedFields = CByte(GetInformationValue("#ARTICLES_VIEW_WITH_EXTENDED_FIELDS#", 0.0))
        End If

        ' Each column contributes one expression according to its source table; columns from any
        ' other source add nothing to the view.
        For Each colKey As String In VarCols.Keys
            coldef = VarCols(colKey)
            Select Case coldef.FromWhichTable
                Case FromWhichTableEnum.Minutes
                    ' Table Articles
                    If coldef.HardColumnName <> "RowID" Then
                        ' Blob contents are not carried in the view: the column becomes 'x' when a
                        ' value is stored and an empty string when not, and GetArticleInfo fetches
                        ' the bytes with GetArticleInfoBlob when it sees 'x'.
                        If coldef.FieldFormat = FieldFormat.Blob Then
                            selectList &= String.Format(", CASE WHEN {0} IS NULL THEN {1} ELSE {2} END AS {3}",
                                coldef.HardColumnName, _conMgr.SQLEmptyString, _conMgr.SQLString("x"), _conMgr.GetAlias(coldef.HardColumnName))
                        Else
                            selectList = selectList & ", " & coldef.HardColumnName
                        End If
                    End If

                Case FromWhichTableEnum.DataMinutesMT
                    ' Material tables
                    Dim columnExpr As String
                    Dim tableAlias As String = ""
                    ' One LEFT JOIN per set of fields, reused by all its columns: two columns of
                    ' set MATERIAL share a single join aliased MMATERIAL. The LEFT JOIN keeps
                    ' articles without a material row, and the CASE expressions below supply the
                    ' defaults for them.
                    If Not mtAliases.ContainsKey(coldef.SetOfFields) Then
                        tableAlias = "M" & coldef.SetOfFields
                        fromClause &= String.Format(" LEFT JOIN ColumnsDataMT {0} ON ar.{1} = {0}.IDInArticles AND {0}.SetOfFields = {2}",
                            tableAlias, _conMgr.IDColName, _conMgr.SQLString(coldef.SetOfFields))
                        mtAliases.Add(coldef.SetOfFields, tableAlias)
                    Else
                        tableAlias = mtAliases(coldef.SetOfFields)
                    End If
                    ' From here tableAlias holds the qualified column, for example
                    ' MMATERIAL.Rebate.
                    tableAlias = tableAlias & "." & coldef.HardColumnName
                    Select Case coldef.FieldFormat
                        Case FieldFormat.Numeric2
                            columnExpr = "CASE "
                            ' The Rebate column uses its own alias, <set>_Rebate, instead of
                            ' GetAlias(ColumnId).
                            If coldef.HardColumnName = "Rebate" Then
                                If _useExternalRebates Then
                                    ' Priority: the derogation rebate when UseDerogation = 1, then
                                    ' the external rebate, then the article's own Rebate, else
                                    ' 0.0. Example: external 12 without derogation and article
                                    ' value 5 gives 12; with no external row the result is 5.
                                    columnExpr &= String.Format("WHEN M{0}_Rebates.UseDerogation = 1 THEN M{0}_Rebates.DerogationRebate WHEN M{0}_Rebates.Rebate IS NOT NULL THEN M{0}_Rebates.Rebate WHEN M{0}.Rebate IS NOT NULL THEN M{0}.Rebate ELSE 0.0 END AS {0}_Rebate", coldef.SetOfFields)
                                    If _conMgr.IsFileDatabase Then
                                        ' The attached file can hold several versions and dates of
                                        ' a manufacturer's rebates, so the join also fixes version
                                        ' and date; the date is formatted with the invariant
                                        ' culture so the SQL literal always uses a dot as decimal
                                        ' separator.
                                        fromClause = fromClause & vbCrLf & String.Format("LEFT JOIN RebatesFile.Rebates AS M{0}_Rebates ON M{0}_Rebates.RebateCode = M{0}.RebateCode AND M{0}_Rebates.ManufacturerCode = {1} AND M{0}_Rebates.Version = {2} AND  M{0}_Rebates.Date = {3}",
                                            coldef.SetOfFields, DataUtility.SQLString(rebatesManufacturerCode), rebatesVersion, rebatesDate.ToString(System.Globalization.CultureInfo.InvariantCulture))
                                    Else
                                        ' The server Rebates table is matched only by rebate code
                                        ' and manufacturer code.
                                        fromClause = fromClause & vbCrLf & String.Format("LEFT JOIN Rebates M{0}_Rebates ON M{0}_Rebates.RebateCode = M{0}.RebateCode AND M{0}_Rebates.ManufacturerCode = {1}",
                                            coldef.SetOfFields, DataUtility.SQLString(rebatesManufacturerCode))
                                    End If
                                Else
                                    columnExpr &= String.Format("WHEN M{0}.Rebate IS NOT NULL THEN M{0}.Rebate ELSE 0.0 END AS {0}_Rebate", coldef.SetOfFields)
                                End If
                            Else
                                ' A missing material row yields the column's numeric default
                                ' instead of NULL.
                                columnExpr = columnExpr & "WHEN " & tableAlias & " IS NULL THEN " & Common.Float2SQLString(coldef.DefaultValueNumericField) &
                                    " ELSE " & tableAlias & " END AS " & _conMgr.GetAlias(coldef.ColumnId)
                            End If
                        Case FieldFormat.TextField
                            ' Text columns fall back to an empty string when the material row is
                            ' missing or the value is NULL.
                            columnExpr = String.Format("CASE WHEN {0} IS NULL THEN {1} ELSE {0} END AS {2}", tableAlias, _conMgr.SQLEmptyString, _conMgr.GetAlias(coldef.ColumnId))
                        Case Else
                            columnExpr = "CASE WHEN " & tableAlias & " IS NULL THEN " & CStr(coldef.DefaultValueNumericField) &
                                " ELSE " & tableAlias & " END AS " & _conMgr.GetAlias(coldef.ColumnId)
                    End Select
                    ' The line break only makes the generated SQL easier to read.
                    selectList = selectList & ", " & columnExpr & vbCrLf

                Case FromWhichTableEnum.DataMinutesWF
                    ' Workforce tables
                    Dim columnExpr As String
                    Dim tableAlias As String = ""
                    ' Workforce columns follow the same pattern as material columns: one LEFT JOIN
                    ' per set, aliased "W" plus the set name.
                    If Not wfAliases.ContainsKey(coldef.SetOfFields) Then
                        tableAlias = "W" & coldef.SetOfFields
                        fromClause &= String.Format(" LEFT JOIN ColumnsDataWF {0} ON ar.RowID = {0}.IDInArticles AND {0}.SetOfFields = {1}",
                            tableAlias, _conMgr.SQLString(coldef.SetOfFields))
                        wfAliases.Add(coldef.SetOfFields, tableAlias)
                    Else
                        tableAlias = wfAliases(coldef.SetOfFields)
                    End If
                    tableAlias = tableAlias & "." & coldef.HardColumnName
                    Select Case coldef.FieldFormat
                        Case FieldFormat.Numeric2
                            columnExpr = "CASE WHEN " & tableAlias & " IS NULL THEN " & Common.Float2SQLString(coldef.DefaultValueNumericField) &
                                " ELSE " & tableAlias & " END AS " & _conMgr.GetAlias(coldef.ColumnId)
                        Case FieldFormat.TextField
                            columnExpr = String.Format("CASE WHEN {0} IS NULL THEN {1} ELSE {0} END AS {2}", tableAlias, _conMgr.SQLString(""), _conMgr.GetAlias(coldef.ColumnId))
                        Case Else
                            columnExpr = "CASE WHEN " & tableAlias & " IS NULL THEN " & CStr(coldef.DefaultValueNumericField) &
                                " ELSE " & tableAlias & " END AS " & _conMgr.GetAlias(coldef.ColumnId)
                    End Select
                    selectList = selectList & ", " & columnExpr & vbCrLf

                Case FromWhichTableEnum.DataMinutesExtended
                    ' Extended fields
                    If viewWithExtendedFields = 0 Then
                        ' Extended fields are stored one row per article and ColumnID, so every
                        ' extended column gets its own LEFT JOIN, aliased "X" plus the ColumnID.
                        Dim columnExpr As String
                        Dim tableAlias As String = "X" & coldef.ColumnId
                        fromClause = fromClause & " LEFT JOIN xtendedFieldData " & tableAlias & " ON ar.RowID = " & tableAlias &
                            ".IDInArticles AND " & tableAlias & ".ColumnID = " & _conMgr.SQLString(coldef.ColumnId)
                        tableAlias = tableAlias & "." & coldef.HardColumnName
                        Select Case coldef.FieldFormat
                            Case FieldFormat.TextField
                                columnExpr = String.Format("CASE WHEN {0} IS NULL THEN {1} ELSE {0} END AS {2}", tableAlias, _conMgr.SQLEmptyString, _conMgr.GetAlias(coldef.ColumnId))
                            Case FieldFormat.Numeric2
                                columnExpr = "CASE WHEN " & tableAlias & " IS NULL THEN " & Common.Float2SQLString(coldef.DefaultValueNumericField) &
                                    " ELSE " & tableAlias & " END AS " & _conMgr.GetAlias(coldef.ColumnId)
                            Case FieldFormat.Blob
                                columnExpr = String.Format("CASE WHEN {0} IS NULL THEN {1} ELSE {2} END AS {3}",
                                    tableAlias, _conMgr.SQLEmptyString, _conMgr.SQLString("x"), _conMgr.GetAlias(coldef.ColumnId))
                            ' A NULL date is replaced by the column's default, converted to the
                            ' database's numeric date form with an invariant decimal point.
                            Case FieldFormat.DateTime
                                columnExpr = String.Format("CASE WHEN {0} IS NULL THEN {1} ELSE {0} END AS {2}", tableAlias,
                                    _conMgr.ToDbDateAsNumber(coldef.DefaultValue).ToString(System.Globalization.CultureInfo.InvariantCulture), _conMgr.GetAlias(coldef.ColumnId))
                            Case Else
                                columnExpr = "CASE WHEN " & tableAlias & " IS NULL THEN " & CStr(coldef.DefaultValueNumericField) &
                                    " ELSE " & tableAlias & " END AS " & _conMgr.GetAlias(coldef.ColumnId)
                        End Select
                        selectList = selectList & ", " & columnExpr & vbCrLf
                    Else
                        ' When the server setting is non-zero, no join is added and the ColumnID
                        ' is selected as a plain column name of the FROM clause.
                        selectList = selectList & ", " & coldef.ColumnId & vbCrLf
                    End If
            End Select
        Next

        ' The base class creates or replaces the view from the collected lists.
        CreateQDVDbView(_dbInfo, selectList, fromClause, Nothing)
    End Sub

    ''' <summary>
    ''' Deletes one article with all its dependent rows. TheRow = 0 means the row is first looked up
    ''' by the keys, in the current identification mode.
    ''' </summary>
    Public Sub DeleteArticle(ByVal Reference As String, ByVal Description As String, ByVal Family As String, ByVal Manufacturer As String, ByVal UserDefinedField As String, Optional ByVal TheRow As Long = 0)
        If TheRow = 0 Then
            ' Find the article row
            If Not ReferenceRecognitionFlag Then
                ' Same five-key comparison as CreateArticle: lowercase columns for file databases,
                ' plain equality on servers.
                Dim cmd As DbCommand = _conMgr.CreateCommand("SELECT RowID FROM Articles WHERE " &
                    If(_conMgr.IsFileDatabase,
                       "LReference = lower(@Reference) AND LDescription = lower(@Description) AND lower(Family) = lower(@Family) AND lower(Manufacturer) = lower(@Manufacturer) AND lower(UserDefinedField) = lower(@UserDefinedField)",
                       "Reference = @Reference AND Description = @Description AND Family = @Family AND Manufacturer = @Manufacturer AND UserDefinedField = @UserDefinedField"))
                AddParameter2Cmd(cmd, "@Reference", DbType.String, 100, Reference)
                AddParameter2Cmd(cmd, "@Description", DbType.String, 1000, Description)
                AddParameter2Cmd(cmd, "@Family", DbType.String, 50, Family)
                AddParameter2Cmd(cmd, "@Manufacturer", DbType.String, 50, Manufacturer)
                AddParameter2Cmd(cmd, "@UserDefinedField", DbType.String, 50, UserDefinedField)
                Dim reader As DbDataReader = cmd.ExecuteReader()
                Try
                    ' When several rows match, only the first returned RowID is deleted; no match
                    ' raises 30117 in both modes.
                    If reader.HasRows Then
                        reader.Read()
                        TheRow = reader.GetInt64(reader.GetOrdinal("RowID"))
                    Else
                        Throw New QDAPIException(30117)
                    End If
                Finally
                    DataUtility.CloseReader(reader)
                    cmd.Dispose()
                End Try
            Else
                Dim cmd As DbCommand = _conMgr.CreateCommand("SELECT RowID FROM Articles WHERE " &
                    If(_conMgr.IsFileDatabase, "LReference = lower(@Reference)", "Reference = @Reference"))
                AddParameter2Cmd(cmd, "@Reference", DbType.String, 100, Reference)
                Dim reader As DbDataReader = cmd.ExecuteReader()
                Try
                    If reader.HasRows Then
                        reader.Read()
                        TheRow = reader.GetInt64(reader.GetOrdinal("RowID"))
                    Else
                        Throw New QDAPIException(30117)
                    End If
                Finally
                    DataUtility.CloseReader(reader)
                    cmd.Dispose()
                End Try
            End If
        End If

        ' All deletes run in one transaction scope: if any statement throws, disposing the scope
        ' without Complete rolls the whole delete back.
        Using tscope As TransactionScope = _conMgr.BeginTranScope()
            Using cmd As DbCommand = _conMgr.CreateCommand("DELETE FROM Articles WHERE RowID = @RowID")
                _conMgr.AddParameter(cmd, "RowID", DbType.Int64, TheRow)
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New QDAPIException(30119, ex)
                End Try
            End Using

            Dim mtRows As DataTable
            mtRows = New DataTable
            ' The material row ids are read before anything is deleted, because Suppliers rows are
            ' linked through RowIDinColumnsDataMT and cannot be found once the material rows are
            ' gone. Format with "0" writes the id as a plain integer without separators.
            Using reader As DbDataReader = _conMgr.GetDataReader("SELECT RowID FROM ColumnsDataMT WHERE IDInArticles = " & Format(TheRow, "0"))
                mtRows.Load(reader)
            End Using
            If mtRows.Rows.Count > 0 Then
                ' Suppliers are removed material row by material row, before the material rows
                ' themselves.
                For Each row As DataRow In mtRows.Rows
                    Dim mtRowID As Long = CLng(row(_conMgr.IDColName))
                    _conMgr.ExecuteNonQuery("DELETE FROM Suppliers WHERE RowIDinColumnsDataMT = " & Format(mtRowID, "0"))
                Next
                _conMgr.ExecuteNonQuery("DELETE FROM ColumnsDataMT WHERE IDInArticles = " & Format(TheRow, "0"))
            End If
            ' Workforce and extended rows are deleted without a prior count; deleting zero rows is
            ' harmless.
            _conMgr.ExecuteNonQuery("DELETE FROM ColumnsDataWF WHERE IDInArticles = " & Format(TheRow, "0"))
            _conMgr.ExecuteNonQuery("DELETE FROM xTendedFieldData WHERE IDInArticles = " & Format(TheRow, "0"))
            tscope.Complete()
        End Using
    End Sub

    ''' <summary>
    ''' True when FindArticle returns a RowID.
    ''' </summary>
    Public Function ArticleExists(ByVal reference As String) As Boolean
        Return FindArticle(reference).HasValue
    End Function

    ''' <summary>
    ''' Looks the reference up with the identification clause of the current mode and returns the
    ''' first RowID, or Nothing when ExecuteScalar finds no row. In five-key mode the other four
    ''' keys come from a new ArticleInfo that only has ArticleReference set.
    ''' </summary>
    Public Function FindArticle(ByVal reference As String) As Long?
        Using cmd As IDbCommand = _conMgr.CreateCommand("select RowID from Articles where " & SQLArticleIdentification)
            AddKeyParameters(cmd, ReferenceRecognitionFlag, New ArticleInfo With {.ArticleReference = reference})
            Return CType(cmd.ExecuteScalar(), Long?)
        End Using
    End Function

    ''' <summary>
    ''' Returns the reference as it is stored. In a file database, "abc-1" matches a stored "ABC-1"
    ''' through LReference and returns "ABC-1"; "" when nothing matches or the value is not a
    ''' String.
    ''' </summary>
    Public Function GetCorrectReference(ByVal reference As String) As String
        Using cmd As IDbCommand = _conMgr.CreateCommand("select Reference from Articles where " & SQLArticleIdentification)
            AddKeyParameters(cmd, ReferenceRecognitionFlag, New ArticleInfo With {.ArticleReference = reference})
            Dim result As Object = cmd.ExecuteScalar()
            If result IsNot Nothing AndAlso TypeOf result Is String Then
                Return CStr(result)
            End If
            Return ""
        End Using
    End Function

    ''' <summary>
    ''' In reference mode only the Reference parameter is added; otherwise all five key parameters
    ''' are added.
    ''' </summary>
    Private Sub AddKeyParameters(ByVal cmd As IDbCommand, ByVal identifyByReference As Boolean, ByVal artInfo As ArticleInfo)
        AddKeyParameters(cmd, True, Not identifyByReference, Not identifyByReference, Not identifyByReference, Not identifyByReference, artInfo)
    End Sub

    ''' <summary>
    ''' Parameter names carry no "@" prefix and are bound by name by the connection manager. Sizes
    ''' are 100 for Reference, 1000 for Description and 50 for the other keys.
    ''' </summary>
    Private Sub AddKeyParameters(ByVal cmd As IDbCommand, ByVal addRefParam As Boolean, ByVal addDescParam As Boolean, ByVal addManParam As Boolean,
                                 ByVal addFamilyParam As Boolean, ByVal addUDFParam As Boolean, ByVal artInfo As ArticleInfo)
        If addRefParam Then
            _conMgr.AddParameter(DirectCast(cmd, DbCommand), "Reference", DbType.String, 100, artInfo.ArticleReference)
        End If
        If addDescParam Then
            _conMgr.AddParameter(DirectCast(cmd, DbCommand), "Description", DbType.String, 1000, artInfo.ArticleDescription)
        End If
        If addManParam Then
            _conMgr.AddParameter(DirectCast(cmd, DbCommand), "Family", DbType.String, 50, artInfo.ArticleFamily)
        End If
        If addFamilyParam Then
            _conMgr.AddParameter(DirectCast(cmd, DbCommand), "Manufacturer", DbType.String, 50, artInfo.ArticleManufacturer)
        End If
        If addUDFParam Then
            _conMgr.AddParameter(DirectCast(cmd, DbCommand), "UserDefinedField", DbType.String, 50, artInfo.ArticleUserField)
        End If
    End Sub

    ''' <summary>
    ''' SQLCondition must begin with FROM: "FROM Environ WHERE ID = 'X'" becomes "SELECT COUNT(*)
    ''' FROM Environ WHERE ID = 'X'".
    ''' </summary>
    Friend Function GetCount(ByVal SQLCondition As String) As Integer
        Dim result As Integer = 0
        Dim cmd As DbCommand = _conMgr.CreateCommand()
        cmd.CommandText = "SELECT COUNT(*) " & SQLCondition
        result = CInt(cmd.ExecuteScalar())
        cmd.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Writes field values of an existing article. The dictionary must contain RowID. Key
    ''' uniqueness is checked against the other rows, the fields are filtered against VarCols,
    ''' AlterDate is stamped, and the per-table UPDATE commands from GetUpdateCommands are run.
    ''' Side-table rows that do not exist yet are inserted and updated again.
    ''' </summary>
    Public Sub WriteArticleInfo(ByRef Fields As Dictionary(Of String, Object), Optional ByVal OnlyEditableFields As Boolean = False)
        Try
            ' A missing RowID entry throws KeyNotFoundException, which the outer Catch reports as
            ' 30134.
            Dim TheRowID As Long = CLng(Fields("RowID"))
            Dim FieldsToWrite As Dictionary(Of String, Object)
            Dim Commands As Dictionary(Of DbCommand, String)
            Dim InsertQuery As String

            ' Check the unicity of the article
            If Not ReferenceRecognitionFlag AndAlso (Fields.ContainsKey("Reference") OrElse Fields.ContainsKey("Description") OrElse
                    Fields.ContainsKey("Family") OrElse Fields.ContainsKey("Manufacturer") OrElse Fields.ContainsKey("UserDefinedField")) Then
                ' In five-key mode, once any key is present all five are read, so the dictionary
                ' must then hold all five; the check needs the complete key to compare against
                ' other rows.
                Dim articleReference As String = CStr(Fields("Reference"))
                Dim articleDescription As String = CStr(Fields("Description"))
                Dim articleFamily As String = CStr(Fields("Family"))
                Dim articleManufacturer As String = CStr(Fields("Manufacturer"))
                Dim articleUserField As String = CStr(Fields("UserDefinedField"))
                If String.IsNullOrEmpty(articleReference) AndAlso String.IsNullOrEmpty(articleDescription) AndAlso String.IsNullOrEmpty(articleFamily) AndAlso
                        String.IsNullOrEmpty(articleManufacturer) AndAlso String.IsNullOrEmpty(articleUserField) Then
                    Throw New QDAPIException(30112)
                End If
                ' RowID <> @RowID excludes the article itself, so writing back unchanged keys is
                ' not a duplicate; a clash with another row raises 30136.
                Using cmd As DbCommand = _conMgr.CreateCommand(String.Format("SELECT COUNT(*) FROM Articles WHERE RowID <> @RowID AND {0}",
                        If(_conMgr.IsFileDatabase,
                           "LReference = lower(@Reference) and LDescription = lower(@Description) and lower(Family) = lower(@Family) and lower(Manufacturer) = lower(@Manufacturer) and lower(UserDefinedField) = lower(@UserDefinedField)",
                           "Reference = @Reference and Description = @Description and Family = @Family and Manufacturer = @Manufacturer and UserDefinedField = @UserDefinedField")))
                    AddParameter2Cmd(cmd, "@RowID", DbType.Int32, 0, TheRowID)
                    AddParameter2Cmd(cmd, "@Reference", DbType.String, 100, articleReference)
                    AddParameter2Cmd(cmd, "@Description", DbType.String, 1000, articleDescription)
                    AddParameter2Cmd(cmd, "@Family", DbType.String, 50, articleFamily)
                    AddParameter2Cmd(cmd, "@Manufacturer", DbType.String, 50, articleManufacturer)
                    AddParameter2Cmd(cmd, "@UserDefinedField", DbType.String, 50, articleUserField)
                    If CInt(cmd.ExecuteScalar()) > 0 Then
                        Throw New QDAPIException(30136)
                    End If
                End Using
            ElseIf Fields.ContainsKey("Reference") Then
                ' In reference mode the check only runs when Reference is being written; an empty
                ' value raises 30114 and a clash with another row 30135.
                Dim articleReference As String = CStr(Fields("Reference"))
                If String.IsNullOrEmpty(articleReference) Then
                    Throw New QDAPIException(30114)
                End If
                Using cmd As DbCommand = _conMgr.CreateCommand(String.Format("SELECT COUNT(*) FROM Articles WHERE RowID <> @RowID AND {0}",
                        If(_conMgr.IsFileDatabase, "LReference = lower(@Reference)", "Reference = @Reference")))
                    AddParameter2Cmd(cmd, "@RowID", DbType.Int32, 0, TheRowID)
                    AddParameter2Cmd(cmd, "@Reference", DbType.String, 100, articleReference)
                    If CInt(cmd.ExecuteScalar()) > 0 Then
                        Throw New QDAPIException(30135)
                    End If
                End Using
            End If

            ' Keep only the fields that can be written
            FieldsToWrite = New Dictionary(Of String, Object)(Fields)
            ' The loop walks the original dictionary and removes entries from the copy, so the
            ' collection being enumerated is never modified. Unknown names, disabled coefficient
            ' columns and, with OnlyEditableFields, non-editable columns are dropped; the embedded
            ' Excel and Word blobs always stay writable.
            For Each fieldKey As String In Fields.Keys
                Dim coldef As ColumnDefiner = ColumnDefiner.FindColumn(VarCols, fieldKey)
                If coldef.ColumnId Is Nothing Then
                    FieldsToWrite.Remove(fieldKey)
                ElseIf Not UseKMaterial AndAlso coldef.HardColumnName = "CoefficientMT" Then
                    FieldsToWrite.Remove(fieldKey)
                ElseIf Not UseKWorkforce AndAlso coldef.HardColumnName = "CoefficientWF" Then
                    FieldsToWrite.Remove(fieldKey)
                ElseIf OnlyEditableFields AndAlso coldef.AllowEntry = 0 AndAlso coldef.ColumnId <> "EmbeddedExcel" AndAlso coldef.ColumnId <> "EmbeddedWord" Then
                    FieldsToWrite.Remove(fieldKey)
                End If
            Next

            ' AlterDate is stamped on every write, while ArticleDate is removed so the creation
            ' date set by CreateArticle never changes.
            FieldsToWrite("AlterDate") = Now
            If FieldsToWrite.ContainsKey("ArticleDate") Then
                FieldsToWrite.Remove("ArticleDate")
            End If

            ' GetUpdateCommands takes the row id as Integer, so CInt throws OverflowException for
            ' a RowID above Integer.MaxValue, which is reported as 30134.
            Commands = GetUpdateCommands(FieldsToWrite, CInt(TheRowID))
            For Each updateCmd As DbCommand In Commands.Keys
                ' An UPDATE that touches no row means the side-table row for this article does not
                ' exist yet. The dictionary value (set name or ColumnID) supplies the key for a
                ' bare INSERT, after which the same UPDATE runs again.
                If updateCmd.ExecuteNonQuery() = 0 Then
                    ' The row does not exist yet, create it and update again
                    Dim insertCmd As DbCommand = _conMgr.CreateCommand()
                    ' Only the three side tables get a row inserted; any other command that
                    ' touches no row, such as the Articles update for a missing RowID, ends the
                    ' loop, and the commands after it are not run.
                    If updateCmd.CommandText.ToLower().StartsWith("update minutes") Then
                        Exit For
                    End If
                    If updateCmd.CommandText.ToLower().StartsWith("update columnsdatamt") Then
                        ' Material rows are keyed by article id and set of fields; the inserted
                        ' row carries only those two values and the repeated UPDATE fills the
                        ' rest.
                        InsertQuery = "Insert INTO ColumnsDataMT (IDInArticles,SetOfFields) Values(" & CStr(TheRowID) & "," & DataUtility.SQLString(Commands(updateCmd)) & ")"
                    ElseIf updateCmd.CommandText.ToLower().StartsWith("update columnsdatawf") Then
                        InsertQuery = "Insert INTO ColumnsDataWF (IDInArticles,SetOfFields) Values(" & CStr(TheRowID) & "," & DataUtility.SQLString(Commands(updateCmd)) & ")"
                    ElseIf updateCmd.CommandText.ToLower().StartsWith("update xtendedfielddata") Then
                        InsertQuery = "Insert INTO xTendedFieldData (IDInArticles,ColumnID) Values(" & CStr(TheRowID) & "," & DataUtility.SQLString(Commands(updateCmd)) & ")"
                    Else
                        Exit For
                    End If
                    ' CommandExecNonQuery reuses insertCmd by replacing its text before executing
                    ' it.
                    CommandExecNonQuery(InsertQuery, insertCmd)
                    updateCmd.ExecuteNonQuery()
                End If
            Next
        Catch ex As QDAPIException
            ' API exceptions pass through with their own codes; any other failure is wrapped as
            ' 30134 with the original as inner exception.
            Throw ex
        Catch ex As Exception
            Throw New QDAPIException(30134, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the bytes of a blob column of one article, or Nothing when the column is unknown,
    ''' not a blob, stored in another table or empty. Articles-table blobs are read from the row
    ''' itself, extended blobs from the row with the matching ColumnID.
    ''' </summary>
    Public Function GetArticleInfoBlob(ByVal RowID As Long, ByVal ColumnID As String) As Byte()
        Dim result As Byte() = Nothing
        Dim query As String = ""
        Dim coldef As ColumnDefiner = ColumnDefiner.FindColumn(VarCols, ColumnID)
        If coldef.ColumnId IsNot Nothing AndAlso coldef.FieldFormat = FieldFormat.Blob Then
            Select Case coldef.FromWhichTable
                Case FromWhichTableEnum.Minutes
                    query = "SELECT " & coldef.HardColumnName & " FROM Articles WHERE RowID = " & CStr(RowID)
                Case FromWhichTableEnum.DataMinutesExtended
                    query = "SELECT " & coldef.HardColumnName & " FROM xTendedFieldData WHERE IDInArticles = " & CStr(RowID) &
                        " AND ColumnID = " & DataUtility.SQLString(coldef.ColumnId)
            End Select
            If query <> "" Then
                ' ExecuteScalar returns Nothing for a missing row and DBNull for a NULL value;
                ' both leave result as Nothing.
                Dim blobValue As Object = _conMgr.CreateCommand(query).ExecuteScalar()
                If blobValue IsNot Nothing AndAlso Not IsDBNull(blobValue) Then
                    ' When the provider hands the column back as a String, the text is taken as
                    ' Base64 and decoded to bytes.
                    If TypeOf blobValue Is String Then
                        blobValue = Convert.FromBase64String(CStr(blobValue))
                    End If
                    result = DirectCast(blobValue, Byte())
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' RowID overload: it passes no keys and IdentifyOn 0, and since RowID is at least 1 the key
    ''' validation of the main overload is skipped.
    ''' </summary>
    Public Sub GetArticleInfo(ByVal RowID As Long, ByRef Fields As Dictionary(Of String, Object), ByVal ReturnForeignData As Boolean, ByVal Supplier As String,
                              ByVal OnlyVisibleFields As Boolean, Optional ByVal CallingEstimateContext As Dictionary(Of String, Object) = Nothing,
                              Optional ByRef ReturnedStatus As ArticleInfoStatus = ArticleInfoStatus.OK)
        GetArticleInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Fields, ReturnForeignData, Supplier, OnlyVisibleFields, 0, RowID, CallingEstimateContext, ReturnedStatus)
    End Sub

    ''' <summary>
    ''' Fills Fields for one article found by RowID or by keys. An empty dictionary receives every
    ''' column of the view; otherwise each requested known field is filled and unknown ones are
    ''' removed. Material values can then be overlaid by a supplier's row, and an optional custom
    ''' articles module may add fields, change values and set ReturnedStatus.
    ''' </summary>
    Public Sub GetArticleInfo(ByVal Reference As String, ByVal Description As String, ByVal Family As String, ByVal Manufacturer As String, ByVal UserDefinedField As String,
                              ByRef Fields As Dictionary(Of String, Object), ByVal ReturnForeignData As Boolean, ByVal Supplier As String, ByVal OnlyVisibleFields As Boolean,
                              ByVal IdentifyOn As Integer, Optional ByVal RowID As Long = -1, Optional ByVal CallingEstimateContext As Dictionary(Of String, Object) = Nothing,
                              Optional ByRef ReturnedStatus As ArticleInfoStatus = ArticleInfoStatus.OK)
        ' Keys only need to be valid when no RowID is given, with the same rules as CreateArticle.
        If RowID < 1 Then
            If Not ReferenceRecognitionFlag Then
                If Reference = "" AndAlso Description = "" AndAlso Family = "" AndAlso Manufacturer = "" AndAlso UserDefinedField = "" Then
                    Throw New QDAPIException(30112)
                End If
            ElseIf Reference = "" Then
                Throw New QDAPIException(30114)
            End If
        End If

        Dim MoreFields As Dictionary(Of String, Integer) = Nothing
        Dim FieldsToRemove As New Dictionary(Of String, Integer)
        Dim FieldsCopy As Dictionary(Of String, Object)
        Dim ForeignFields As Dictionary(Of String, Dictionary(Of String, String))
        Dim SelectList As String
        Dim AllFields As Boolean
        Dim reader As DbDataReader
        Dim cmd As DbCommand
        Dim table As DataTable
        Dim TheRowID As Long

        ' Ask the custom articles module for more fields
        If Not QdvApi.PreventFromConnectingToContextAgain AndAlso QueryForeignProgram AndAlso Not IsNothing(CallingEstimateContext) AndAlso
                Not IsNothing(Common.CustomArticlesImageObject) AndAlso Common.CustomArticlesVersion >= 2 Then
            ' The extra-fields call is only made for module version 2 and above and when a calling
            ' estimate context exists; errors are shown in a message box and ignored so the lookup
            ' goes on.
            Try
                MoreFields = CType(Common.CustomArticlesImageObject.GetMoreFieldsIntoFieldsDictionary(), Dictionary(Of String, Integer))
            Catch ex As Exception
                Common.MyMsgBoxForAPI("Unhandled error in 'GetMoreFieldsIntoFieldsDictionary' in Custom_Articles.dll!" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "")
            End Try
            If Not IsNothing(MoreFields) Then
                ' A value of 0 marks a field that is added only for the module's use; such fields
                ' are removed again after CustomizeArticles has run.
                For Each kvp As KeyValuePair(Of String, Integer) In MoreFields
                    If Not Fields.ContainsKey(kvp.Key) Then
                        Fields.Add(kvp.Key, Nothing)
                        If kvp.Value = 0 Then
                            FieldsToRemove.Add(kvp.Key, 0)
                        End If
                    End If
                Next
            End If
        End If

        ' The copy is iterated because entries are removed from Fields inside the loop.
        FieldsCopy = New Dictionary(Of String, Object)(Fields)
        ForeignFields = New Dictionary(Of String, Dictionary(Of String, String))
        SelectList = ""
        AllFields = False
        ' With "*" every view column comes back, and AllFields makes the result loop add each of
        ' them to Fields.
        If Fields.Count = 0 Then
            SelectList &= "*"
            AllFields = True
        Else
            For Each fieldName As String In FieldsCopy.Keys
                ' SetVisibility is never selected and never removed, so it keeps whatever value
                ' the caller put in.
                If fieldName <> "SetVisibility" Then
                    Dim coldef As ColumnDefiner = ColumnDefiner.FindColumn(VarCols, fieldName)
                    ' When IMPORTED_REFERENCE is not a defined column, or is hidden under
                    ' OnlyVisibleFields, Reference is selected instead; the result loop copies its
                    ' value into IMPORTED_REFERENCE when Reference itself is also requested.
                    If fieldName = "IMPORTED_REFERENCE" Then
                        If coldef.ColumnId Is Nothing OrElse (OnlyVisibleFields AndAlso coldef.PositionOfField <= 0) Then
                            SelectList &= ", Reference"
                        End If
                    ElseIf coldef.ColumnId IsNot Nothing AndAlso ((Not OnlyVisibleFields OrElse coldef.PositionOfField > 0) Or fieldName = "AlterDate" Or
                            fieldName = "EmbeddedExcel" Or fieldName = "EmbeddedWord") Then
                        ' AlterDate and the embedded Excel and Word columns are selected even when
                        ' OnlyVisibleFields would hide them; other hidden or unknown fields are
                        ' removed from Fields.
                        SelectList = SelectList & ", " & _conMgr.GetAlias(fieldName)
                        ' ForeignFields maps each material set to its hard column names and the
                        ' requested field names, e.g. MATERIAL -> {Rebate -> MATERIAL_Rebate}; the
                        ' supplier overlay below uses it to know which fields to overwrite.
                        If ReturnForeignData AndAlso coldef.FromWhichTable = FromWhichTableEnum.DataMinutesMT Then
                            If ForeignFields.ContainsKey(coldef.SetOfFields) Then
                                ForeignFields(coldef.SetOfFields).Add(coldef.HardColumnName, fieldName)
                            Else
                                Dim hardNames As New Dictionary(Of String, String)
                                hardNames.Add(coldef.HardColumnName, fieldName)
                                ForeignFields.Add(coldef.SetOfFields, hardNames)
                            End If
                        End If
                        ' Coefficient columns stay in the SELECT list, but when their mapping is
                        ' off they are removed from Fields, so their values are not returned.
                        If Not UseKMaterial AndAlso coldef.HardColumnName = "CoefficientMT" Then
                            Fields.Remove(fieldName)
                        End If
                        If Not UseKWorkforce AndAlso coldef.HardColumnName = "CoefficientWF" Then
                            Fields.Remove(fieldName)
                        End If
                    Else
                        Fields.Remove(fieldName)
                    End If
                End If
            Next
        End If

        ' Removes the leading comma: ", Reference, Description" becomes " Reference, Description";
        ' the leading space does no harm.
        SelectList = SelectList.TrimStart(","c)
        ' The id column is needed to read TheRowID from the result, for blobs and suppliers, so it
        ' is added whenever RowID was not requested.
        If Not Fields.ContainsKey("RowID") Then
            SelectList = String.Format("{0}, {1}", _conMgr.IDColName, SelectList)
        End If

        reader = Nothing
        cmd = Nothing
        If RowID < 1 Then
            If Not ReferenceRecognitionFlag Then
                ' Each bit of IdentifyOn drops one key from the match: 1 Reference, 2 Description,
                ' 4 Family, 8 Manufacturer, 16 UserDefinedField. IdentifyOn = 6 matches on
                ' Reference, Manufacturer and UserDefinedField only; 31 drops all keys and raises
                ' 30167.
                If IdentifyOn > 0 Then
                    Dim conditions(4) As String
                    If _conMgr.IsFileDatabase Then
                        conditions(0) = "LReference = lower(@Reference)"
                        conditions(1) = "LDescription = lower(@Description)"
                        conditions(2) = "lower(Family) = lower(@Family)"
                        conditions(3) = "lower(Manufacturer) = lower(@Manufacturer)"
                        conditions(4) = "lower(UserDefinedField) = lower(@UserDefinedField)"
                    Else
                        conditions(0) = "Reference = @Reference"
                        conditions(1) = "Description = @Description"
                        conditions(2) = "Family = @Family"
                        conditions(3) = "Manufacturer = @Manufacturer"
                        conditions(4) = "UserDefinedField = @UserDefinedField"
                    End If
                    If (IdentifyOn And 1) <> 0 Then conditions(0) = ""
                    If (IdentifyOn And 2) <> 0 Then conditions(1) = ""
                    If (IdentifyOn And 4) <> 0 Then conditions(2) = ""
                    If (IdentifyOn And 8) <> 0 Then conditions(3) = ""
                    If (IdentifyOn And 16) <> 0 Then conditions(4) = ""

                    Dim idx As Integer = 0
                    Dim whereClause As String = ""
                    ' Joins the remaining conditions with AND, skipping the emptied ones.
                    For idx = 0 To 4
                        If conditions(idx) <> "" Then
                            If whereClause = "" Then
                                whereClause = conditions(idx)
                            Else
                                whereClause = whereClause & " AND " & conditions(idx)
                            End If
                        End If
                    Next
                    If whereClause = "" Then
                        Throw New QDAPIException(30167)
                    End If
                    cmd = _conMgr.CreateCommand("SELECT " & SelectList & " FROM " & _dbInfo.ViewName & " WHERE " & whereClause)
                Else
                    cmd = _conMgr.CreateCommand("SELECT " & SelectList & " FROM " & _dbInfo.ViewName & " WHERE " &
                        If(_conMgr.IsFileDatabase,
                           "LReference = lower(@Reference) AND LDescription = lower(@Description) AND lower(Family) = lower(@Family) AND lower(Manufacturer) = lower(@Manufacturer) AND lower(UserDefinedField) = lower(@UserDefinedField)",
                           "Reference = @Reference AND Description = @Description AND Family = @Family AND Manufacturer = @Manufacturer AND UserDefinedField = @UserDefinedField"))
                End If
                ' A parameter is added only when its condition is still in the WHERE clause;
                ' IdentifyOn = 0 keeps all five.
                If IdentifyOn = 0 Or (IdentifyOn And 1) = 0 Then
                    _conMgr.AddParameter(cmd, "@Reference", DbType.String, 100, Reference)
                End If
                If IdentifyOn = 0 Or (IdentifyOn And 2) = 0 Then
                    _conMgr.AddParameter(cmd, "@Description", DbType.String, 1000, Description)
                End If
                If IdentifyOn = 0 Or (IdentifyOn And 4) = 0 Then
                    _conMgr.AddParameter(cmd, "@Family", DbType.String, 50, Family)
                End If
                If IdentifyOn = 0 Or (IdentifyOn And 8) = 0 Then
                    _conMgr.AddParameter(cmd, "@Manufacturer", DbType.String, 50, Manufacturer)
                End If
                If IdentifyOn = 0 Or (IdentifyOn And 16) = 0 Then
                    _conMgr.AddParameter(cmd, "@UserDefinedField", DbType.String, 50, UserDefinedField)
                End If
            Else
                cmd = _conMgr.CreateCommand("SELECT " & SelectList & " FROM " & _dbInfo.ViewName & " WHERE " &
                    If(_conMgr.IsFileDatabase, "LReference = lower(@Reference)", "Reference = @Reference"))
                _conMgr.AddParameter(cmd, "@Reference", DbType.String, 100, Reference)
            End If
        Else
            ' A RowID lookup ignores the keys and the identification mode.
            cmd = _conMgr.CreateCommand("SELECT " & SelectList & " FROM " & _dbInfo.ViewName & " WHERE RowID = @RowID")
            _conMgr.AddParameter(cmd, "@RowID", DbType.Int64, 8, RowID)
        End If

        table = New DataTable
        ' Only the first returned row is used. No row raises 30181 for a key lookup, and 30117 or
        ' 30118 for a RowID lookup, depending on the identification mode.
        Using adapter As DbDataAdapter = _conMgr.CreateDataAdapter(cmd)
            adapter.Fill(table)
            If table.Rows.Count = 0 Then
                Throw New QDAPIException(If(RowID < 1, 30181, If(ReferenceRecognitionFlag, 30117, 30118)))
            End If
        End Using
        cmd.Dispose()

        ' Read from the first row because the blob fetch and the supplier queries below need the
        ' article id.
        TheRowID = CLng(table.Rows(0)(_conMgr.IDColName))
        For colIdx As Integer = 0 To table.Columns.Count - 1
            Dim columnName As String = table.Columns(colIdx).ColumnName
            Dim coldef As ColumnDefiner = ColumnDefiner.FindColumn(VarCols, columnName)
            If coldef.ColumnId IsNot Nothing Then
                Dim fieldValue As Object = Nothing
                Select Case coldef.FieldFormat
                    ' Plain formats are copied as they come, so NULL values reach the caller as
                    ' DBNull.
                    Case FieldFormat.Numeric, FieldFormat.Numeric2, FieldFormat.[Integer], FieldFormat.TextField, FieldFormat.Boolean
                        fieldValue = table.Rows(0)(colIdx)
                    Case FieldFormat.DateTime
                        fieldValue = _conMgr.ToDateTime(table.Rows(0)(colIdx), False)
                    ' The view holds 'x' for a stored blob, so the bytes are fetched separately
                    ' here; an empty array is returned as Nothing.
                    Case FieldFormat.Blob
                        If Not TypeOf table.Rows(0)(colIdx) Is DBNull AndAlso table.Rows(0)(colIdx) = "x" Then
                            fieldValue = GetArticleInfoBlob(TheRowID, coldef.ColumnId)
                            If DirectCast(fieldValue, Byte()).Length = 0 Then
                                fieldValue = Nothing
                            End If
                        End If
                End Select
                ' Exact keys are filled directly; otherwise the caller's key is found ignoring
                ' case, so a request for "reference" is filled under that spelling.
                If AllFields Then
                    Fields.Add(coldef.ColumnId, fieldValue)
                ElseIf Fields.ContainsKey(coldef.ColumnId) Then
                    Fields(coldef.ColumnId) = fieldValue
                    If coldef.ColumnId = "Reference" AndAlso Fields.ContainsKey("IMPORTED_REFERENCE") Then
                        Fields("IMPORTED_REFERENCE") = fieldValue
                    End If
                Else
                    For Each fieldName As String In Fields.Keys
                        If fieldName.ToUpper() = coldef.ColumnId.ToUpper() Then
                            Fields(fieldName) = fieldValue
                            Exit For
                        End If
                    Next
                End If
            End If
        Next

        ' Suppliers data
        Try
            ' Supplier overlay: only when foreign data is requested, suppliers are handled and a
            ' supplier name is given. #LOWEST# and #HIGHEST# pick a supplier by net price; any
            ' other name selects that supplier.
            If ReturnForeignData AndAlso (HandleSuppliersFlag And CommonFunctions.CaseTrim(Supplier) <> "") Then
                For Each setOfFields As String In ForeignFields.Keys
                    Dim supplierFound As Boolean = False
                    ' The first query only reads price, rebate and name of every supplier of the
                    ' set, which is enough to pick the best one.
                    If CommonFunctions.CaseTrim(Supplier) = "#LOWEST#" Or CommonFunctions.CaseTrim(Supplier) = "#HIGHEST#" Then
                        reader = GetReader("SELECT  s.PricePerUnit, s.Rebate, s.SupplierName FROM Articles a INNER JOIN ColumnsDataMT c ON a.RowID = c.IDInArticles INNER JOIN Suppliers s ON c.RowID = s.RowIDinColumnsDataMT WHERE a.RowID = " &
                            Format(TheRowID, "0") & " AND c.SetOfFields = " & DataUtility.SQLString(setOfFields))
                    Else
                        ' UPPER on both sides makes the name match case-insensitive; the aliases
                        ' rename Currency and PricePerUnit to the hard column names that the
                        ' material fields use, so they line up with ForeignFields.
                        reader = GetReader("SELECT s.RebateCode, s.Unit, s.Currency AS CurrencyMT, s.PricePerUnit AS CostPerUnitMT, s.Rebate, s.ArticleDate, s.AlterDate, s.LastUserInformation FROM Articles a INNER JOIN ColumnsDataMT c ON a.RowID = c.IDInArticles INNER JOIN Suppliers s ON c.RowID = s.RowIDinColumnsDataMT WHERE a.RowID = " &
                            Format(TheRowID, "0") & " AND c.SetOfFields = " & DataUtility.SQLString(setOfFields) & " AND UPPER(SupplierName) = " & DataUtility.SQLString(UCase(Supplier)))
                    End If
                    If reader.HasRows Then
                        Dim bestPrice As Double = 0
                        Dim bestSupplier As String = ""
                        ' Net price = PricePerUnit * (1 - Rebate / 100): 100 with 10 % gives 90
                        ' and beats 95 with 0 %. The comparison is strict, so on a tie the first
                        ' row read wins.
                        If CommonFunctions.CaseTrim(Supplier) = "#LOWEST#" Then
                            bestPrice = 1.0E+18
                            While reader.Read()
                                If reader.GetDouble(reader.GetOrdinal("PricePerUnit")) * (1 - reader.GetDouble(reader.GetOrdinal("Rebate")) / 100) < bestPrice Then
                                    bestPrice = reader.GetDouble(reader.GetOrdinal("PricePerUnit")) * (1 - reader.GetDouble(reader.GetOrdinal("Rebate")) / 100)
                                    bestSupplier = reader.GetString(reader.GetOrdinal("SupplierName"))
                                End If
                            End While
                        ElseIf CommonFunctions.CaseTrim(Supplier) = "#HIGHEST#" Then
                            bestPrice = -1.0E+18
                            While reader.Read()
                                If reader.GetDouble(reader.GetOrdinal("PricePerUnit")) * (1 - reader.GetDouble(reader.GetOrdinal("Rebate")) / 100) > bestPrice Then
                                    bestPrice = reader.GetDouble(reader.GetOrdinal("PricePerUnit")) * (1 - reader.GetDouble(reader.GetOrdinal("Rebate")) / 100)
                                    bestSupplier = reader.GetString(reader.GetOrdinal("SupplierName"))
                                End If
                            End While
                        Else
                            reader.Read()
                            supplierFound = True
                        End If
                        ' Once the best supplier is known, its full row is read by name so it can
                        ' be copied like a named supplier.
                        If (CommonFunctions.CaseTrim(Supplier) = "#LOWEST#" Or CommonFunctions.CaseTrim(Supplier) = "#HIGHEST#") AndAlso bestSupplier <> "" Then
                            reader.Close()
                            reader = GetReader("SELECT s.RebateCode, s.Unit, s.Currency AS CurrencyMT, s.PricePerUnit AS CostPerUnitMT, s.Rebate, s.ArticleDate, s.AlterDate, s.LastUserInformation FROM Articles a INNER JOIN ColumnsDataMT c ON a.RowID = c.IDInArticles INNER JOIN Suppliers s ON c.RowID = s.RowIDinColumnsDataMT WHERE a.RowID = " &
                                Format(TheRowID, "0") & " AND c.SetOfFields = " & DataUtility.SQLString(setOfFields) & " AND UPPER(SupplierName) = " & DataUtility.SQLString(UCase(bestSupplier)))
                            reader.Read()
                            supplierFound = True
                        End If
                        ' When no supplier row was found, the article's own values are left in
                        ' place.
                        If supplierFound Then
                            Dim hardNames As Dictionary(Of String, String) = ForeignFields(setOfFields)
                            For Each hardName As String In hardNames.Keys
                                Dim fieldName As String = hardNames(hardName)
                                Dim coldef As ColumnDefiner = ColumnDefiner.FindColumn(VarCols, fieldName)
                                ' The supplier's row holds price, currency, rebate, rebate code and dates under
                                ' the article's hard column names; the other columns keep the article's values.
                                If coldef.ColumnId IsNot Nothing AndAlso Enumerable.Range(0, reader.FieldCount).Any(Function(i) reader.GetName(i) = hardName) Then
                                    Select Case coldef.FieldFormat
                                        Case FieldFormat.DateTime
                                            ' Dates are stored as numbers and converted back to
                                            ' DateTime.
                                            Fields(fieldName) = _conMgr.ToDateTime(reader.GetDouble(reader.GetOrdinal(hardName)))
                                        Case FieldFormat.Numeric2
                                            Fields(fieldName) = reader.GetDouble(reader.GetOrdinal(hardName))
                                        Case FieldFormat.TextField
                                            Fields(fieldName) = reader.GetString(reader.GetOrdinal(hardName))
                                    End Select
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Finally
            ' Closes whichever reader was opened last, also when an exception leaves the loop.
            DataUtility.CloseReader(reader)
        End Try

        ' Let the custom articles module customize the fields
        If Not QdvApi.PreventFromConnectingToContextAgain AndAlso QueryForeignProgram AndAlso Not IsNothing(Common.CustomArticlesImageObject) AndAlso
                Not IsNothing(CallingEstimateContext) Then
            ' CustomizeArticles may change Fields in place; its return value 0 to 3 becomes
            ' ReturnedStatus, and any other value leaves the status as the caller passed it. After
            ' an error the result stays 0, i.e. OK.
            Dim customResult As Integer = 0
            Try
                customResult = CInt(Common.CustomArticlesImageObject.CustomizeArticles(FullPathToDb, Fields, CallingEstimateContext))
            Catch ex As Exception
                Common.MyMsgBoxForAPI("Unhandled error in 'CustomizeArticles' in Custom_Articles.dll!" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "")
            End Try
            ' The module-only fields added at the start are removed again, so the caller only sees
            ' the fields it asked for.
            If Not IsNothing(MoreFields) AndAlso Not IsNothing(FieldsToRemove) Then
                For Each kvp As KeyValuePair(Of String, Integer) In FieldsToRemove
                    If kvp.Key <> "" AndAlso Fields.ContainsKey(kvp.Key) Then
                        Fields.Remove(kvp.Key)
                    End If
                Next
            End If
            Select Case customResult
                Case 0
                    ReturnedStatus = ArticleInfoStatus.OK
                Case 1
                    ReturnedStatus = ArticleInfoStatus.ErrorCanContinue
                Case 2
                    ReturnedStatus = ArticleInfoStatus.ErrorCannotContinuePrompt
                Case 3
                    ReturnedStatus = ArticleInfoStatus.ErrorCanotContinueDontPrompt
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The order matters: the base class opens the connection, then VarCols is loaded, then the
    ''' view is built from VarCols, and only then is encryption checked.
    ''' </summary>
    Friend Overrides Sub Open()
        MyBase.Open()
        VarCols = GetColumnDefinitionMap()
        CreateArticleView()
        CheckEncryption()
    End Sub

    ''' <summary>
    ''' Deletes material, workforce and extended rows whose set of fields or ColumnID no longer
    ''' appears in the field definitions. When no column of a kind is defined, the list for it stays
    ''' empty and every row of that table is deleted.
    ''' </summary>
    Public Sub CleanUp()
        Dim QueryAllID As New List(Of String)
        Dim querySetOfFields As New List(Of String)
        Dim QuerySetOfFieldsW As New List(Of String)
        Dim Query As String = ""
        Dim Query1 As String = ""
        Dim Query2 As String = ""
        ' GetColumnDefinitionMap rereads FieldNames only when VarCols is Nothing; otherwise it
        ' returns a copy of the cached map.
        VarCols = GetColumnDefinitionMap()

        ' Collects the distinct sets and extended ColumnIDs as quoted SQL literals, e.g.
        ' 'MATERIAL','MAT2', for the NOT IN lists.
        For Each coldef As ColumnDefiner In VarCols.Values
            Select Case coldef.FromWhichTable
                Case FromWhichTableEnum.DataMinutesMT
                    ' Material Tables
                    If Not querySetOfFields.Contains(coldef.SetOfFields) Then
                        querySetOfFields.Add(coldef.SetOfFields)
                        Query1 &= DataUtility.SQLString(coldef.SetOfFields) & ","
                    End If
                Case FromWhichTableEnum.DataMinutesWF
                    ' Workforce Tables
                    If Not QuerySetOfFieldsW.Contains(coldef.SetOfFields) Then
                        QuerySetOfFieldsW.Add(coldef.SetOfFields)
                        Query2 &= DataUtility.SQLString(coldef.SetOfFields) & ","
                    End If
                Case FromWhichTableEnum.DataMinutesExtended
                    If Not QueryAllID.Contains(coldef.ColumnId) Then
                        QueryAllID.Add(coldef.ColumnId)
                        Query &= DataUtility.SQLString(coldef.ColumnId) & ","
                    End If
            End Select
        Next
        ' Drops the trailing comma left by the loop.
        Query1 = Query1.TrimEnd(","c)
        Query2 = Query2.TrimEnd(","c)
        Query = Query.TrimEnd(","c)
        Using cmd As DbCommand = _conMgr.CreateCommand("")

            ' Without a NOT IN list the DELETE has no WHERE clause and empties the table.
            cmd.CommandText = String.Format("Delete from ColumnsDataMT{0}", If(Query1 <> "", " where SetOfFields NOT IN (" & Query1 & ")", ""))
            cmd.ExecuteNonQuery()
            cmd.CommandText = String.Format("Delete from ColumnsDataWF{0}", If(Query2 <> "", " where SetOfFields NOT IN (" & Query2 & ")", ""))
            cmd.ExecuteNonQuery()
            cmd.CommandText = String.Format("Delete from xTendedFieldData{0}", If(Query <> "", " where ColumnID NOT IN (" & Query & ")", ""))
            cmd.ExecuteNonQuery()
        End Using 'cmd
    End Sub

    ''' <summary>
    ''' Hides positioned fields that are not allowed (position -1) and renumbers the positioned
    ''' allowed fields to 1..n in their current order: positions 2, 5 and 9 become 1, 2 and 3. Two
    ''' allowed fields with the same position make SortedList.Add throw.
    ''' </summary>
    Public Sub AdaptPositionOfFields()
        ' Reads FieldNames without renumbering, so the stored positions are worked on.
        Dim Cols As Dictionary(Of String, ColumnDefiner) = GetColumnDefinitionMap(False)
        Dim listitems As New SortedList(Of Integer, String)

        ' from 1 to 65 (or no limit for server dbs)

        'Get columns with PositionOfField > 0 and Allowed = 0
        For Each colDef As ColumnDefiner In Cols.Values
            ' ColumnDefiner is a structure, so colDef is a copy; the change only reaches the
            ' database through SetColumnDefinition, which also reloads VarCols and recreates the
            ' view on each call.
            If colDef.PositionOfField > 0 And colDef.Allowed = 0 Then
                ' Set it to -1
                colDef.PositionOfField = -1
                SetColumnDefinition(colDef, True)
            End If
        Next

        For Each colDef As ColumnDefiner In Cols.Values
            ' The SortedList orders the allowed fields by their stored position.
            If colDef.PositionOfField > 0 And colDef.Allowed = 1 Then
                listitems.Add(colDef.PositionOfField, colDef.ColumnId)
            End If
        Next

        ' Only fields whose position differs from the expected one are saved again.
        Dim nextpos = 1
        For Each kvp As Integer In listitems.Keys
            Dim col As ColumnDefiner = Cols(listitems(kvp))
            If col.PositionOfField <> nextpos Then
                ' Update position and save column definition
                col.PositionOfField = nextpos
                SetColumnDefinition(col, True)

            End If
            nextpos += 1
        Next

    End Sub

    ''' <summary>
    ''' Deletes the given extended fields, their stored values and their definitions, then reloads
    ''' VarCols and rebuilds the view so the columns leave it. The names are quoted and joined into
    ''' an IN list.
    ''' </summary>
    Public Sub FieldsRemove(ByVal columns As List(Of String))
        Dim query As String = ""

        For Each fieldname As String In columns
            If query = "" Then
                query = DataUtility.SQLString(fieldname)
            Else
                query &= ", " & DataUtility.SQLString(fieldname)
            End If
        Next

        ' The same command object is reused for both deletes by changing its text.
        Dim cmd As DbCommand = _conMgr.CreateCommand()
        ' Not necessary to delete all minutes because cleanup();any articles using deleted fields will no longer be accessible

        'Delete extended field data
        cmd.CommandText = "Delete from xTendedFieldData where ColumnID IN (" & query & ")"
        cmd.ExecuteNonQuery()

        'Delete in columnsdefinitions
        cmd.CommandText = "Delete from FieldNames where ColumnID IN (" & query & ")"
        cmd.ExecuteNonQuery()

        ' Load fields def
        VarCols = LoadColumnDefinitionMap()
        ' Recreate view
        CreateArticleView()
    End Sub


    ''' <summary>
    ''' Renames fields: each key is an old ColumnID and its value the new one, e.g. "OLD" -&gt;
    ''' "NEW" is applied to the stored extended values and to the definition row. VarCols and the
    ''' view are then rebuilt.
    ''' </summary>
    Public Sub FieldsChange(ByVal columns As Dictionary(Of String, String))

        Dim cmd As DbCommand = _conMgr.CreateCommand()
        For Each kvp As String In columns.Keys
            ' Extended values are stored under the ColumnID, so they are renamed together with the
            ' definition.
            cmd.CommandText = "Update xTendedFieldData set ColumnID = " & DataUtility.SQLString(columns(kvp)) & " Where ColumnID = " & DataUtility.SQLString(kvp)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "Update FieldNames set ColumnID = " & DataUtility.SQLString(columns(kvp)) & " Where ColumnID = " & DataUtility.SQLString(kvp)
            cmd.ExecuteNonQuery()
        Next

        ' Load fields def
        VarCols = LoadColumnDefinitionMap()
        ' Recreate view
        CreateArticleView()

    End Sub

    ''' <summary>
    ''' Saves each definition without rebuilding the view, then reloads VarCols and rebuilds the
    ''' view once for the whole batch.
    ''' </summary>
    Public Sub FieldsAdd(ByVal ArticleFields As Dictionary(Of String, ColumnDefiner))
        Dim cmd As DbCommand = _conMgr.CreateCommand()

        For Each field As String In ArticleFields.Keys
            SetColumnDefinition(ArticleFields(field), False)
        Next
        ' Load fields def
        VarCols = LoadColumnDefinitionMap()
        ' Recreate view
        CreateArticleView()

    End Sub

    ''' <summary>
    ''' Deletes whole sets of fields: their material and workforce rows and all their definitions,
    ''' then reloads VarCols and rebuilds the view.
    ''' </summary>
    Public Sub SetOfFieldsRemove(ByVal SetOfFields As List(Of String))
        Dim List As String = ""
        For Each SetOfFields2Remove As String In SetOfFields
            If List = "" Then
                List = DataUtility.SQLString(SetOfFields2Remove)
            Else
                List &= ", " & DataUtility.SQLString(SetOfFields2Remove)
            End If
        Next
        Dim cmd As DbCommand = _conMgr.CreateCommand()
        cmd.CommandText = "Delete from ColumnsDataMT where SetOfFields IN (" & List & ")"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "Delete from ColumnsDataWF where SetOfFields IN (" & List & ")"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "Delete from FieldNames where SetOFFields IN (" & List & ")"
        cmd.ExecuteNonQuery()

        ' Load fields def
        VarCols = LoadColumnDefinitionMap()
        ' Recreate view
        CreateArticleView()
    End Sub


    ''' <summary>
    ''' Renames sets of fields (old name -&gt; new name). Data rows and definitions move to the new
    ''' set name, and ColumnIDs prefixed "old_" become "new_": set MAT2 -&gt; MAT3 turns MAT2_Rebate
    ''' into MAT3_Rebate.
    ''' </summary>
    Public Sub SetOfFieldsChange(ByVal SetOfFields As Dictionary(Of String, String))
        Dim cmd As DbCommand = _conMgr.CreateCommand()
        Dim newFields As New Dictionary(Of String, String)

        For Each kvp As String In SetOfFields.Keys
            cmd.CommandText = "Update ColumnsDataMT set SetOfFields = " & DataUtility.SQLString(SetOfFields(kvp)) & " Where SetOfFields = " & DataUtility.SQLString(kvp)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "Update ColumnsDataWF set SetOfFields = " & DataUtility.SQLString(SetOfFields(kvp)) & " Where SetOfFields = " & DataUtility.SQLString(kvp)
            cmd.ExecuteNonQuery()
            ' Replace works on the whole ColumnID, so every occurrence of "old_" inside an id is
            ' replaced, not only the prefix.
            cmd.CommandText = "Update FieldNames set ColumnID = Replace(ColumnID," & DataUtility.SQLString(kvp & "_") & "," & DataUtility.SQLString(SetOfFields(kvp) & "_") & ")" &
                " Where SetOfFields = " & DataUtility.SQLString(kvp)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "Update FieldNames set SetOfFields = " & DataUtility.SQLString(SetOfFields(kvp)) &
                " Where SetOfFields = " & DataUtility.SQLString(kvp)
            cmd.ExecuteNonQuery()
            ' VarCols still holds the old definitions here, because it is reloaded only at the
            ' end, so the old-to-new ColumnID pairs can still be built from it.
            For Each coldef As ColumnDefiner In VarCols.Values
                If coldef.SetOfFields = kvp Then
                    newFields.Add(coldef.ColumnId, coldef.ColumnId.Replace(kvp & "_", SetOfFields(kvp) & "_"))
                End If
            Next
        Next
        ' FieldNames has already been renamed above, so this call mainly moves the extended values
        ' to the new ColumnIDs; it also reloads VarCols and rebuilds the view, which happens once
        ' more below.
        FieldsChange(newFields)

        ' Load fields def
        VarCols = LoadColumnDefinitionMap()
        ' Recreate view
        CreateArticleView()

    End Sub

    ''' <summary>
    ''' Adds a new set of fields by copying the default article columns of a MATERIAL or WORKFORCE
    ''' set under a new set name; any other type does nothing. Each copy gets a ColumnID with the
    ''' new prefix, e.g. MATERIAL_Rebate -&gt; MAT2_Rebate, and position 0.
    ''' </summary>
    Public Sub SetOfFieldAdd(ByVal SetOfField As String, ByVal Name As String, ByVal type As String)
        ' Check if it is an existing set of field
        If type <> "MATERIAL" And type <> "WORKFORCE" Then Exit Sub
        ' Reserved names of the fields
        Dim reservednames As New Dictionary(Of String, String)

        ' Shown names of the standard material, workforce and planner columns come from resources;
        ' a default column list with the same ColumnID twice would make Add throw.
        For Each colDef As ColumnDefiner In Common.DefaultColumnsSettings
            If colDef.SetOfFields = "MATERIAL" Or colDef.SetOfFields = "WORKFORCE" Or colDef.SetOfFields.StartsWith("PLANNER") Then
                Dim name2add As String = My.Resources.ResourceManager.GetString("Field_" & colDef.ColumnId, My.Resources.Culture)
                reservednames.Add(colDef.ColumnId, name2add)
            End If
        Next
        ' For each column in articles set settings, if set of fields = type then add it with 
        ' a new columnid, setoffields and add it to the SetOfFields
        For Each coldef As ColumnDefiner In Common.DefaultColumnsArticlesSettings
            ' ColumnDefiner is a structure, so coldef is a copy and the default settings list
            ' keeps its original values.
            If coldef.SetOfFields = type Then
                ' Get name for the field
                If reservednames IsNot Nothing AndAlso reservednames.ContainsKey(coldef.ColumnId) Then
                    coldef.ShownFieldName = reservednames(coldef.ColumnId)
                End If
                coldef.ColumnId = coldef.ColumnId.Replace(type & "_", SetOfField & "_")
                coldef.SetOfFields = SetOfField
                coldef.SetOfFieldName = Name
                coldef.ParentName = Name
                ' Position 0 is not greater than 0, so the new fields are not among the positioned
                ' (visible) fields until a position is set.
                coldef.PositionOfField = 0

                ' Saved without rebuilding the view; the reload and rebuild below cover all new
                ' fields at once.
                SetColumnDefinition(coldef, False)
            End If
        Next

        VarCols = LoadColumnDefinitionMap()
        CreateArticleView()

    End Sub

    ''' <summary>
    ''' Returns a copy of the cached definitions, reading FieldNames and renumbering positions only
    ''' when the cache is empty.
    ''' </summary>
    Public Function GetColumnDefinitionMap() As Dictionary(Of String, ColumnDefiner)
        Return GetColumnDefinitionMap(True)
    End Function

    ''' <summary>
    ''' adaptPositions True uses and fills the VarCols cache and renumbers the positive positions;
    ''' False always reads FieldNames afresh, keeps the stored positions and leaves the cache
    ''' untouched.
    ''' </summary>
    Private Function GetColumnDefinitionMap(ByVal adaptPositions As Boolean) As Dictionary(Of String, ColumnDefiner)
        Dim extendedCount As Integer
        ' Rereads when positions must stay raw or when nothing is cached yet.
        If Not adaptPositions OrElse VarCols Is Nothing Then
            Dim cols As New Dictionary(Of String, ColumnDefiner)
            Dim nextPosition As Integer = 1
            ' File databases keep at most 61 extended fields; further extended rows in FieldNames
            ' are skipped. Server databases have practically no limit.
            Dim maxExtended As Integer = If(_conMgr.IsFileDatabase, 61, 2147483646)
            ' Ordered by position and then id, so renumbering keeps the current order and fields
            ' with equal positions follow their creation order.
            Using reader As DbDataReader = _conMgr.ExecuteReader("SELECT * FROM FieldNames ORDER BY PositionOfField, " & _conMgr.IDColName)
                Dim hasFormula As Boolean = _conMgr.ColumnExists(reader, "ColumnXLFormula")
                While reader.Read()
                    Dim fromTable As FromWhichTableEnum = CType(reader.GetInt32(reader.GetOrdinal("FromWhichTable")), FromWhichTableEnum)
                    If fromTable = FromWhichTableEnum.DataMinutesExtended Then
                        extendedCount += 1
                    End If
                    ' extendedCount was already incremented for this row, so "< maxExtended + 1"
                    ' keeps extended rows 1 to 61: with 63 extended rows, the last two are
                    ' skipped.
                    If extendedCount < maxExtended + 1 OrElse fromTable <> FromWhichTableEnum.DataMinutesExtended Then
                        Dim colId As String = reader.GetString(reader.GetOrdinal("ColumnID"))
                        Dim coldef As ColumnDefiner
                        coldef = Nothing
                        ' ColumnDefiner is a structure; it is reset to Nothing and initialised
                        ' before its values are set.
                        coldef.Init(QdvApi)
                        coldef.ColumnId = colId
                        coldef.HardColumnName = DbDataReaderExtensions.GetDbString(reader, reader.GetOrdinal("HardColumnName"))
                        coldef.FromWhichTable = fromTable
                        coldef.SetOfFields = DbDataReaderExtensions.GetDbString(reader, reader.GetOrdinal("SetOfFields"))
                        coldef.SetOfFieldName = DbDataReaderExtensions.GetDbString(reader, reader.GetOrdinal("SetOfFieldName"))
                        coldef.FieldBehavior = DbDataReaderExtensions.GetDbString(reader, reader.GetOrdinal("FieldBehavior"))
                        coldef.UseWhat = CType(reader.GetInt32(reader.GetOrdinal("UseWhat")), UseWhatEnum)
                        coldef.ShownFieldName = DbDataReaderExtensions.GetDbString(reader, reader.GetOrdinal("ShownFieldName"))
                        coldef.ParentName = DbDataReaderExtensions.GetDbString(reader, reader.GetOrdinal("ParentName"))
                        coldef.Comment = ""
                        coldef.DefaultValueTextField = DbDataReaderExtensions.GetDbString(reader, reader.GetOrdinal("DefaultValueTextField"))
                        coldef.DefaultValueNumericField = reader.GetDouble(reader.GetOrdinal("DefaultValueNumericField"))
                        coldef.FieldFormat = CType(reader.GetInt32(reader.GetOrdinal("FieldFormat")), FieldFormat)
                        coldef.FieldSize = reader.GetInt32(reader.GetOrdinal("FieldSize"))
                        coldef.PositionOfField = reader.GetInt32(reader.GetOrdinal("PositionOfField"))
                        ' Positive positions become consecutive: stored 0, 3, 7, 7 become 0, 1, 2,
                        ' 3, since non-positive positions keep their value and sort first.
                        If adaptPositions AndAlso coldef.PositionOfField > 0 Then
                            coldef.PositionOfField = nextPosition
                            nextPosition += 1
                        End If
                        coldef.NumberFormat = DbDataReaderExtensions.GetDbString(reader, reader.GetOrdinal("NumberFormat"))
                        coldef.HAlign = CType(CByte(reader.GetInt32(reader.GetOrdinal("HAlign"))), ColumnHalign)
                        coldef.VAlign = CType(CByte(reader.GetInt32(reader.GetOrdinal("VAlign"))), ColumnValign)
                        coldef.Width = reader.GetInt32(reader.GetOrdinal("Width"))
                        coldef.BackColor = ColorTranslator.FromWin32(reader.GetInt32(reader.GetOrdinal("BackColor")))
                        coldef.ForeColor = ColorTranslator.FromWin32(reader.GetInt32(reader.GetOrdinal("ForeColor")))
                        coldef._AllowEntry = reader.GetInt32(reader.GetOrdinal("AllowEntry"))
                        coldef.DoNotWordWrap = reader.GetInt32(reader.GetOrdinal("DoNotWordWrap"))
                        coldef.FontShape = reader.GetInt32(reader.GetOrdinal("FontShape"))
                        coldef.FontSize = reader.GetInt32(reader.GetOrdinal("FontSize"))
                        coldef.FontName = reader.GetString(reader.GetOrdinal("FontName"))
                        coldef.Allowed = reader.GetInt32(reader.GetOrdinal("Allowed"))
                        coldef.Visible = reader.GetInt32(reader.GetOrdinal("Visible"))
                        If hasFormula Then
                            ' The formula column is read only when FieldNames has it; see
                            ' IsFormulaFieldSupported and AddFormulaFieldsSupport.
                            coldef.ColumnXLFormula = CStr(reader("ColumnXLFormula"))
                        End If
                        ' A ColumnID stored twice in FieldNames makes Add throw.
                        cols.Add(colId, coldef)
                    End If
                End While
            End Using
            ' Raw reads return here without touching the cache.
            If Not adaptPositions Then
                Return cols
            End If
            VarCols = cols
        End If
        ' A new dictionary is returned, so callers can add or remove entries without altering
        ' VarCols.
        Return New Dictionary(Of String, ColumnDefiner)(VarCols)
    End Function

    ''' <summary>
    ''' Clearing the cache forces a fresh read from FieldNames with positions renumbered.
    ''' </summary>
    Public Function LoadColumnDefinitionMap() As Dictionary(Of String, ColumnDefiner)
        VarCols = Nothing
        Return GetColumnDefinitionMap(True)
    End Function

    ''' <summary>
    ''' Reads one definition directly from FieldNames, ignoring case and the cache. When no row
    ''' matches, the definer is returned as Init left it, and an empty ColumnID raises 30131.
    ''' </summary>
    Public Function GetColumnDefinition(ByVal ColumnID As String) As ColumnDefiner
        Dim coldef As ColumnDefiner = Nothing
        If Trim(ColumnID) = "" Then
            Throw New QDAPIException(30131)
        End If
        coldef.Init(QdvApi)
        ' UPPER on both sides makes "reference" find "Reference".
        Dim query As String = "SELECT * FROM FieldNames WHERE UPPER(ColumnID) = " & DataUtility.SQLString(UCase(ColumnID))
        Using reader As DbDataReader = _conMgr.GetDataReader(query)
            If reader.HasRows Then
                Dim hasFormula As Boolean = _conMgr.ColumnExists(reader, "ColumnXLFormula")
                reader.Read()
                coldef.HardColumnName = reader.GetString(reader.GetOrdinal("HardColumnName"))
                coldef.ColumnId = reader.GetString(reader.GetOrdinal("ColumnID"))
                coldef.FromWhichTable = CType(reader.GetInt32(reader.GetOrdinal("FromWhichTable")), FromWhichTableEnum)
                coldef.SetOfFields = reader.GetString(reader.GetOrdinal("SetOfFields"))
                coldef.SetOfFieldName = reader.GetString(reader.GetOrdinal("SetOfFieldName"))
                coldef.FieldBehavior = reader.GetString(reader.GetOrdinal("FieldBehavior"))
                coldef.UseWhat = CType(reader.GetInt32(reader.GetOrdinal("UseWhat")), UseWhatEnum)
                coldef.ShownFieldName = reader.GetString(reader.GetOrdinal("ShownFieldName"))
                coldef.ParentName = reader.GetString(reader.GetOrdinal("ParentName"))
                coldef.Comment = ""
                coldef.DefaultValueTextField = reader.GetString(reader.GetOrdinal("DefaultValueTextField"))
                coldef.DefaultValueNumericField = reader.GetDouble(reader.GetOrdinal("DefaultValueNumericField"))
                coldef.FieldFormat = CType(reader.GetInt32(reader.GetOrdinal("FieldFormat")), FieldFormat)
                coldef.FieldSize = reader.GetInt32(reader.GetOrdinal("FieldSize"))
                coldef.PositionOfField = reader.GetInt32(reader.GetOrdinal("PositionOfField"))
                coldef.NumberFormat = reader.GetString(reader.GetOrdinal("NumberFormat"))
                coldef.HAlign = CType(CByte(reader.GetInt32(reader.GetOrdinal("HAlign"))), ColumnHalign)
                coldef.VAlign = CType(CByte(reader.GetInt32(reader.GetOrdinal("VAlign"))), ColumnValign)
                coldef.Width = reader.GetInt32(reader.GetOrdinal("Width"))
                coldef.BackColor = ColorTranslator.FromWin32(reader.GetInt32(reader.GetOrdinal("BackColor")))
                coldef.ForeColor = ColorTranslator.FromWin32(reader.GetInt32(reader.GetOrdinal("ForeColor")))
                coldef._AllowEntry = reader.GetInt32(reader.GetOrdinal("AllowEntry"))
                coldef.DoNotWordWrap = reader.GetInt32(reader.GetOrdinal("DoNotWordWrap"))
                coldef.FontShape = reader.GetInt32(reader.GetOrdinal("FontShape"))
                coldef.FontSize = reader.GetInt32(reader.GetOrdinal("FontSize"))
                coldef.FontName = reader.GetString(reader.GetOrdinal("FontName"))
                coldef.Allowed = reader.GetInt32(reader.GetOrdinal("Allowed"))
                coldef.Visible = reader.GetInt32(reader.GetOrdinal("Visible"))
                If hasFormula Then
                    coldef.ColumnXLFormula = CStr(reader("ColumnXLFormula"))
                End If
            End If
        End Using
        ' Positions are returned as stored, unlike the renumbered positions in VarCols.
        Return coldef
    End Function

    ''' <summary>
    ''' Overload for the article view.
    ''' </summary>
    Public Sub SetColumnDefinition(ByVal ColumnsDefinition As ColumnDefiner, Optional ByVal recreateView As Boolean = True, Optional ByVal setPosition As Boolean = True)
        SetColumnDefinition(Estimate.View.Minutes, ColumnsDefinition, recreateView, setPosition)
    End Sub

    ''' <summary>
    ''' Inserts or updates one FieldNames row, updates the cache and, with recreateView, reloads
    ''' VarCols and rebuilds the view. With setPosition False the stored position is kept, and a new
    ''' row gets -1. Any failure is reported as 30166.
    ''' </summary>
    Public Sub SetColumnDefinition(ByVal view As Estimate.View, ByVal ColumnsDefinition As ColumnDefiner, Optional ByVal recreateView As Boolean = True, Optional ByVal setPosition As Boolean = True)
        If Trim(ColumnsDefinition.ColumnId) = "" Then
            Throw New QDAPIException(30131)
        End If
        Try
            ' The adapter is first created on an unfiltered query so the command builder can
            ' derive INSERT and UPDATE from the table; only then is the select narrowed to the one
            ' ColumnID.
            Using adapter As DbDataAdapter = _conMgr.CreateDataAdapter2(_conMgr.CreateSelectQuery("*", "FieldNames", ""))
                Using cmdBuilder = _conMgr.CreateCommandBuilder(adapter)
                    ' The id is trimmed and upper-cased, so " reference " updates the row stored
                    ' as "Reference".
                    adapter.SelectCommand.CommandText = _conMgr.CreateSelectQuery("*", "FieldNames", "WHERE UPPER(ColumnId) = " & DataUtility.SQLString(UCase(Trim(ColumnsDefinition.ColumnId))))
                    Using table As New DataTable
                        adapter.Fill(table)
                        Dim hasFormula As Boolean = table.Columns.Contains("ColumnXLFormula")
                        ' No row yet means a new field; AllowFormat and ReservedForSystem are only
                        ' set here because the definer does not carry them.
                        If table.Rows.Count <= 0 Then
                            ' New field
                            table.Rows.Add()
                            table.Rows(0)("PositionOfField") = -1
                            table.Rows(0)("AllowFormat") = 1
                            table.Rows(0)("ReservedForSystem") = 0
                        End If
                        table.Rows(0)("HardColumnName") = ColumnsDefinition.HardColumnName
                        table.Rows(0)("ColumnId") = ColumnsDefinition.ColumnId
                        table.Rows(0)("FromWhichTable") = ColumnsDefinition.FromWhichTable
                        table.Rows(0)("SetOfFields") = _conMgr.ParameterStringValue(ColumnsDefinition.SetOfFields)
                        table.Rows(0)("SetOfFieldName") = _conMgr.ParameterStringValue(ColumnsDefinition.SetOfFieldName)
                        table.Rows(0)("FieldBehavior") = _conMgr.ParameterStringValue(ColumnsDefinition.FieldBehavior)
                        table.Rows(0)("UseWhat") = ColumnsDefinition.UseWhat
                        table.Rows(0)("ShownFieldName") = ColumnsDefinition.ShownFieldName
                        table.Rows(0)("ParentName") = _conMgr.ParameterStringValue(ColumnsDefinition.ParentName)
                        table.Rows(0)("DefaultValueTextField") = _conMgr.ParameterStringValue(ColumnsDefinition.DefaultValueTextField)
                        table.Rows(0)("DefaultValueNumericField") = ColumnsDefinition.DefaultValueNumericField
                        table.Rows(0)("FieldFormat") = ColumnsDefinition.FieldFormat
                        table.Rows(0)("FieldSize") = ColumnsDefinition.FieldSize
                        If setPosition Then
                            table.Rows(0)("PositionOfField") = ColumnsDefinition.PositionOfField
                        End If
                        table.Rows(0)("NumberFormat") = _conMgr.ParameterStringValue(ColumnsDefinition.NumberFormat)
                        table.Rows(0)("HAlign") = ColumnsDefinition.HAlign
                        table.Rows(0)("VAlign") = ColumnsDefinition.VAlign
                        table.Rows(0)("Width") = ColumnsDefinition.Width
                        table.Rows(0)("BackColor") = ColorTranslator.ToWin32(ColumnsDefinition.BackColor)
                        table.Rows(0)("ForeColor") = ColorTranslator.ToWin32(ColumnsDefinition.ForeColor)
                        table.Rows(0)("AllowEntry") = ColumnsDefinition._AllowEntry
                        table.Rows(0)("DoNotWordWrap") = ColumnsDefinition.DoNotWordWrap
                        table.Rows(0)("FontShape") = ColumnsDefinition.FontShape
                        table.Rows(0)("FontSize") = ColumnsDefinition.FontSize
                        table.Rows(0)("FontName") = ColumnsDefinition.FontName
                        table.Rows(0)("Allowed") = ColumnsDefinition.Allowed
                        table.Rows(0)("Visible") = ColumnsDefinition.Visible
                        If hasFormula Then
                            ' A Nothing formula is stored as an empty string.
                            table.Rows(0)("ColumnXLFormula") = If(ColumnsDefinition.ColumnXLFormula, "")
                        End If
                        ' The command builder turns the added or changed row into an INSERT or
                        ' UPDATE.
                        adapter.Update(table)
                    End Using
                End Using
            End Using

            ' The cache is updated in place, under the spelling it already uses, so it matches the
            ' database even when the view is not rebuilt.
            If VarCols IsNot Nothing Then
                Dim existing As ColumnDefiner = ColumnDefiner.FindColumn(VarCols, ColumnsDefinition.ColumnId)
                If existing.ColumnId IsNot Nothing Then
                    VarCols(existing.ColumnId) = ColumnsDefinition
                Else
                    VarCols.Add(ColumnsDefinition.ColumnId, ColumnsDefinition)
                End If
            End If

            ' Callers that save many definitions pass False and rebuild once at the end, as
            ' FieldsAdd and LocalizeArticleDB do.
            If recreateView Then
                VarCols = LoadColumnDefinitionMap()
                CreateArticleView()
            End If
        Catch ex As Exception
            Throw New QDAPIException(30166, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces all field definitions with the localized defaults and deletes data of sets and
    ''' extended fields that are no longer defined, all in one transaction scope; failures are
    ''' reported as 30166.
    ''' </summary>
    Public Sub SetColumnDefinitionToDefault(ByVal view As Estimate.View)
        Try
            Using tscope As TransactionScope = _conMgr.BeginTranScope()
                ' VarCols is cleared together with the table so no stale definitions are used
                ' while the defaults are written.
                _conMgr.ExecuteNonQuery("DELETE FROM FieldNames")
                VarCols = Nothing
                LocalizeArticleDB(True)
                ' Runs after the defaults are written, so only data of fields missing from the
                ' defaults is deleted.
                CleanUp()
                tscope.Complete()
            End Using
        Catch ex As Exception
            Throw New QDAPIException(30166, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base class updates the shown names in the given languages; GetColumnDefinitionMap
    ''' rereads FieldNames only when VarCols is Nothing.
    ''' </summary>
    Public Overloads Sub UpdateShownNames(ByVal languages As List(Of String), ByVal overwrite As Boolean)
        UpdateShownNames(languages, overwrite, VarCols)
        VarCols = GetColumnDefinitionMap()
    End Sub

    ''' <summary>
    ''' Reads the settings into the Friend fields. Defaults when a setting is missing:
    ''' identification by reference, no foreign program, no coefficient mapping, no search prefix
    ''' and no centralized storage.
    ''' </summary>
    Friend Sub ReadDataWhenLoading()
        ReferenceRecognitionFlag = GetInformationValue("#ReferenceRecognitionFlag#", True)
        QueryForeignProgram = GetInformationValue("#QueryForeignProgram#", False)
        UseKMaterial = GetInformationValue("#MAPNEGOTIATIONONMATERIAL#", False)
        UseKWorkforce = GetInformationValue("#MAPEFFICIENCYONWORKFORCE#", False)
        TreeStructureBoundOn = CType(GetInformationValue("#TreeStructureBoundOn#", 2), QDVDatabase.IndexFields)
        ManufacturerCode = GetInformationText("#ManufacturerCode#", String.Empty)
        SearchPrefix = GetInformationText("#SearchPrefix#", String.Empty)
        CentralizedStorage = GetInformationValue("#CentralizedStorage#", False)
    End Sub

    ''' <summary>
    ''' Snapshot of the general information members; later changes to the returned object have no
    ''' effect until it is passed to WriteGeneralInformation.
    ''' </summary>
    Public Function GetGeneralInformation() As GeneralInfoArticlesDB
        Dim result As New GeneralInfoArticlesDB With {
            .Origin = Origin,
            .ManufacturerName = ManufacturerName,
            .Comment = Comment,
            .DateOfIssue = DateOfIssue,
            .IsPublic = IsPublic,
            .DatabaseName = DatabaseName,
            .NumTariff = NumTariff,
            .NumCatalog = NumCatalog,
            .ExpiryDate = ExpiryDate,
            .ManufacturerTelephone = ManufacturerTelephone,
            .ManufacturerAddress = ManufacturerAddress,
            .TransferDate = TransferDate,
            .FileName = FileName}
        Return result
    End Function

    ''' <summary>
    ''' Snapshot of the technical settings, including values that only live in memory.
    ''' </summary>
    Public Function GetTechnicalInformation() As TechnicalInfoArticlesDB
        Dim result As New TechnicalInfoArticlesDB With {
            .ReferenceRecognitionFlag = ReferenceRecognitionFlag,
            .QueryForeignProgram = QueryForeignProgram,
            .SearchPrefix = SearchPrefix,
            .RebatesAreExternalFlag = RebatesAreExternalFlag,
            .HandleSuppliersFlag = HandleSuppliersFlag,
            .UseKMaterial = UseKMaterial,
            .UseKWorkforce = UseKWorkforce,
            .DatabaseIsLocked = DataBaseIsLocked,
            .DatabaseIsVirtual = DatabaseIsVirtual,
            .TreeStructureBoundOn = TreeStructureBoundOn,
            .Encrypted = Encrypted,
            .Key = Key,
            .ManufacturerCode = ManufacturerCode,
            .CentralizedStorage = CentralizedStorage}
        Return result
    End Function

    ''' <summary>
    ''' Copies the object into the members and writes each value to the settings table.
    ''' ManufacturerName is not taken from the object and is written from this instance's current
    ''' name. Booleans go through CInt, so True is stored as -1.
    ''' </summary>
    Public Sub WriteGeneralInformation(ByRef GeneralArticleObject As GeneralInfoArticlesDB)
        With GeneralArticleObject
            Origin = .Origin
            Comment = .Comment
            DateOfIssue = .DateOfIssue
            IsPublic = .IsPublic
            DatabaseName = .DatabaseName
            NumTariff = .NumTariff
            NumCatalog = .NumCatalog
            ExpiryDate = .ExpiryDate
            ManufacturerTelephone = .ManufacturerTelephone
            ManufacturerAddress = .ManufacturerAddress
            TransferDate = .TransferDate
            FileName = .FileName
        End With

        ' SetInformation only writes these private settings while this flag is True, so it is
        ' raised for the writes and lowered afterwards.
        AllowWritingPrivateVariables = True
        SetInformation("#Origin#", 0, Origin, Nothing)
        SetInformation("#ManufacturerName#", 0, ManufacturerName, Nothing)
        SetInformation("#Comment#", 0, Comment, Nothing)
        SetInformation("#DateOfIssue#", 0, CStr(CommonFunctions.Date2SQL(DateOfIssue)), Nothing)
        ' IsPublic is stored in the numeric slot with an empty text.
        SetInformation("#IsPublic#", CInt(IsPublic), "", Nothing)
        SetInformation("#DatabaseName#", 0, DatabaseName, Nothing)
        SetInformation("#NumTariff#", 0, NumTariff, Nothing)
        SetInformation("#NumCatalog#", 0, NumCatalog, Nothing)
        SetInformation("#ExpiryDate#", 0, CStr(CommonFunctions.Date2SQL(ExpiryDate)), Nothing)
        SetInformation("#ManufacturerTelephone#", 0, ManufacturerTelephone, Nothing)
        SetInformation("#ManufacturerAddress#", 0, ManufacturerAddress, Nothing)
        SetInformation("#TransferDate#", 0, CStr(CommonFunctions.Date2SQL(TransferDate)), Nothing)
        SetInformation("#FileName#", 0, FileName, Nothing)
        AllowWritingPrivateVariables = False
    End Sub

    ''' <summary>
    ''' Copies every technical setting into memory but persists only identification mode, foreign
    ''' program, both coefficient mappings, tree binding, manufacturer code, search prefix and
    ''' centralized storage; the other values change in memory only.
    ''' </summary>
    Public Sub WriteTechnicalInformation(ByRef TechnicalArticlObject As TechnicalInfoArticlesDB, Optional ByVal tran As IDbTransaction = Nothing)
        With TechnicalArticlObject
            ReferenceRecognitionFlag = .ReferenceRecognitionFlag
            QueryForeignProgram = .QueryForeignProgram
            RebatesAreExternalFlag = .RebatesAreExternalFlag
            HandleSuppliersFlag = .HandleSuppliersFlag
            UseKMaterial = .UseKMaterial
            UseKWorkforce = .UseKWorkforce
            DataBaseIsLocked = .DatabaseIsLocked
            DatabaseIsVirtual = .DatabaseIsVirtual
            TreeStructureBoundOn = .TreeStructureBoundOn
            ManufacturerCode = .ManufacturerCode
            Encrypted = .Encrypted
            Key = .Key
            SearchPrefix = .SearchPrefix
            CentralizedStorage = .CentralizedStorage
        End With

        ' Booleans are stored with CInt, so True becomes -1 and False 0.
        AllowWritingPrivateVariables = True
        SetInformation("#ReferenceRecognitionFlag#", CInt(ReferenceRecognitionFlag), "", Nothing)
        SetInformation("#QueryForeignProgram#", CInt(QueryForeignProgram), "", Nothing)
        SetInformation("#MAPNEGOTIATIONONMATERIAL#", CInt(UseKMaterial), "", Nothing)
        SetInformation("#MAPEFFICIENCYONWORKFORCE#", CInt(UseKWorkforce), "", Nothing)
        SetInformation("#TreeStructureBoundOn#", CInt(TreeStructureBoundOn), "", Nothing)
        SetInformation("#ManufacturerCode#", 0, ManufacturerCode, Nothing)
        SetInformation("#SearchPrefix#", 0, SearchPrefix, Nothing)
        SetInformation("#CentralizedStorage#", CInt(CentralizedStorage), "", Nothing)
        AllowWritingPrivateVariables = False
    End Sub

    ''' <summary>
    ''' Status of GetArticleInfo: the values 0 to 3 are taken as they come from the custom module's
    ''' CustomizeArticles result.
    ''' </summary>
    Public Enum ArticleInfoStatus As Integer
        OK = 0
        ErrorCanContinue = 1
        ErrorCannotContinuePrompt = 2
        ErrorCanotContinueDontPrompt = 3
    End Enum

    'Default types
    Public Enum FormatInXtendedFieldNames As Integer
        ''' <summary>
        ''' Numeric codes for the kinds of data an extended field can hold.
        ''' </summary>
        numeric = 0
        text = 1
        excel = 2
        word = 3
        anyfile = 4
    End Enum

    ''' <summary>
    ''' Type for handling data
    ''' in xtended fields
    ''' </summary>
    ''' <remarks></remarks>
    Structure ImageOfFreeFields
        ''' <summary>
        ''' InternalNameOfField identifies the field; the other members hold its value as a number,
        ''' text or blob.
        ''' </summary>
        Dim InternalNameOfField As String
        Dim NumericValue As Double
        Dim TextValue As String
        Dim BlobImage As Byte()
    End Structure

    ''' <summary>
    ''' Runs the article's embedded workbook. Global-variable names and IN_ names are filled, the
    ''' workbook is calculated, and every RET_ name that maps to a known field is read back into a
    ''' dictionary keyed by field. Returns Nothing when the article has no embedded workbook;
    ''' ErrorText stands in for unusable numeric results.
    ''' </summary>
    Public Function CalculateEmbeddedWorkbook(ByVal RowID As Long, ByVal GlobalVars As DataTable,
                                              ByVal ErrorText As String, Optional ByRef ReturnBlob As Byte() = Nothing) As Dictionary(Of String, Object)
        ' The workbook bytes come from the blob column EmbeddedExcel of the article.
        Dim bc As Byte() = GetArticleInfoBlob(RowID, "EmbeddedExcel")

        If bc IsNot Nothing Then
            ' The workbook set uses the application's culture, which governs how numbers and dates
            ' are parsed and shown during calculation.
            Dim objEstimate As IWorkbookSet = SpreadsheetGear.Factory.GetWorkbookSet(New System.Globalization.CultureInfo(My.Application.Culture.Name))
            Dim objWorkbook As IWorkbook = objEstimate.Workbooks.OpenFromMemory(bc)
            Dim names As INames = objWorkbook.Names
            Dim inputfields As New Dictionary(Of String, Object)

            For Each nm As IName In names
                Dim name As String = nm.Name
                ' Names with these four prefixes receive global variables looked up by their full
                ' name.
                If name.StartsWith("GLV_") OrElse name.StartsWith("PMP_") OrElse name.StartsWith("MGT_") OrElse name.StartsWith("SYS_") Then
                    ' Global variable
                    If Not GlobalVars Is Nothing Then
                        ' Rows.Find needs GlobalVars to have a primary key on the name; an unknown
                        ' name, or a missing table, gets #N/A.
                        Dim glvRow As DataRow = GlobalVars.Rows.Find(name)
                        If glvRow IsNot Nothing Then
                            If glvRow("Type") = Estimate.EGlobalVarType.TypeString Then
                                Common.WriteNameWithString(names(name), CStr(glvRow("StringValue")))
                            Else
                                Common.WriteNameWithValue(names(name), CDbl(glvRow("DoubleValue")), False)
                            End If
                        Else
                            Common.WriteNameWithNA(names(name))
                        End If
                    Else
                        Common.WriteNameWithNA(names(name))
                    End If
                ElseIf name.StartsWith("IN_") Then
                    ' The part after IN_ is a ColumnID: known columns are filled from the article
                    ' below; IN_Quantity without a Quantity column gets 1; any other name gets
                    ' #N/A.
                    Dim ColID As String = name.Substring(3)
                    If Me.VarCols.ContainsKey(ColID) Then
                        inputfields.Add(ColID, Nothing)
                    ElseIf ColID = "Quantity" Then
                        Common.WriteNameWithValue(names(name), 1, False)
                    Else
                        Common.WriteNameWithNA(names(name))
                    End If
                End If
            Next

            If inputfields.Count > 0 Then
                ' One RowID lookup fetches all input fields; no supplier is given, so no supplier
                ' values are overlaid, and hidden fields are included.
                GetArticleInfo(RowID, inputfields, True, "", False)

                For Each colwIdx As String In inputfields.Keys
                    Dim colname As String = "IN_" & colwIdx
                    ' GetArticleInfo can remove coefficient fields from inputfields, so only the
                    ' fields still present are written to the workbook.
                    Dim coldef As ColumnDefiner = VarCols(colwIdx)
                    If inputfields(colwIdx) Is Nothing Then
                        ' Field is null
                        If coldef.ColumnId = "Quantity" Then
                            Common.WriteNameWithValue(names(colname), 1, False)
                        Else
                            Common.WriteNameWithNA(names(colname))
                        End If
                    Else
                        ' A Nothing value becomes 1 for Quantity and #N/A for every other field;
                        ' all other values are written in the field's own format.
                        Common.WriteName(names(colname), inputfields(colwIdx), coldef.FieldFormat)
                    End If
                Next
            End If

            ' Calculates the whole workbook set before the results are read.
            objEstimate.Calculate()

            ' retrieve variables
            inputfields.Clear()
            For Each vrb As IName In names
                ' Names whose RefersTo is exactly "=0" are skipped; inputfields is reused to hold
                ' the results.
                If vrb.Name.StartsWith("RET_") AndAlso vrb.RefersTo <> "=0" Then
                    ' A returned variable
                    Dim col As String = vrb.Name.Substring(4)
                    Dim col_coldef As ColumnDefiner = ColumnDefiner.FindColumn(VarCols, col)
                    If col_coldef.ColumnId IsNot Nothing Then
                        Select Case col_coldef.FieldFormat
                            ' Integer fields: a name without a range gives 0, a number is rounded
                            ' with CInt (2.5 gives 2, 3.5 gives 4), an empty cell gives 0, and any
                            ' other content adds no entry.
                            Case FieldFormat.Numeric
                                If vrb.RefersToRange Is Nothing Then
                                    inputfields.Add(col, 0)
                                Else
                                    If vrb.RefersToRange.ValueType = SpreadsheetGear.ValueType.Number AndAlso IsNumeric(vrb.RefersToRange.Value) Then
                                        inputfields.Add(col, CInt(vrb.RefersToRange.Value))
                                    ElseIf vrb.RefersToRange.Text = "" Then
                                        inputfields.Add(col, 0)
                                    End If
                                End If
                            ' Decimal fields: a name without a range gives 1.0E+70, a number above
                            ' 1E40 in magnitude (e.g. 1E50) gives ErrorText, an empty cell gives
                            ' 0, and text or errors give ErrorText.
                            Case FieldFormat.Numeric2
                                If vrb.RefersToRange Is Nothing Then
                                    inputfields.Add(col, 1.0E+70)
                                Else
                                    If vrb.RefersToRange.ValueType = SpreadsheetGear.ValueType.Number AndAlso IsNumeric(vrb.RefersToRange.Value) Then
                                        If Math.Abs(vrb.RefersToRange.Value) > 1.0E+40 Then
                                            inputfields.Add(col, ErrorText)
                                        Else
                                            inputfields.Add(col, CDbl(vrb.RefersToRange.Value))
                                        End If
                                    ElseIf vrb.RefersToRange.Text = "" Then
                                        inputfields.Add(col, 0)
                                    Else
                                        inputfields.Add(col, ErrorText)
                                    End If
                                End If
                            ' Text fields take the cell's displayed text; a name without a range
                            ' gives ErrorText.
                            Case FieldFormat.TextField
                                If vrb.RefersToRange Is Nothing Then
                                    inputfields.Add(col, ErrorText)
                                Else
                                    inputfields.Add(col, vrb.RefersToRange.Text)
                                End If
                        End Select
                    End If
                End If
            Next

            ' The recalculated workbook is only returned when the caller passes a non-Nothing
            ' array, e.g. New Byte() {}; the default Nothing skips saving.
            If Not ReturnBlob Is Nothing Then
                ReturnBlob = objWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbook)
            End If

            ' The dictionary maps field ColumnIDs (without RET_) to the computed values.
            Return inputfields
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes the localized shown names of the default article fields into the database.
    ''' </summary>
    ''' <param name="recreateView">When set to true the database view is recreated</param>
    ''' <remarks></remarks>
    Public Sub LocalizeArticleDB(ByVal recreateView As Boolean)

        ' Writing shown names (using new language)
        For Each defCol As ColumnDefiner In Common.DefaultColumnsArticlesSettings
            ' Only allowed, non-system default columns get a localized shown name, but every
            ' default column is written back below.
            If defCol.Allowed = 1 And Not defCol._ReservedForSystem Then
                ' Passing Nothing as culture makes the resource manager use the current UI
                ' culture; the key is "Field_" plus the ColumnID.
                Dim name2add As String = My.Resources.ResourceManager.GetString("Field_" & defCol.ColumnId, Nothing)
                ' A missing resource is reported in a message box and the column keeps its default
                ' shown name.
                If name2add Is Nothing Then
                    Common.MyMsgBoxForAPI(My.Resources.ResNameField & defCol.ColumnId & My.Resources.DoesNotEx,
                        MsgBoxStyle.Critical, My.Resources.ErrorSimple)
                Else
                    defCol.ShownFieldName = name2add
                End If
            End If
            ' Redefine the database specific information
            SetColumnDefinition(Estimate.View.Minutes, defCol, False)
        Next
        ' Definitions are saved without rebuilding the view, so the single reload and rebuild here
        ' cover all of them.
        If recreateView Then
            VarCols = LoadColumnDefinitionMap()
            ' #---- RE-OPEN
            CreateArticleView()
        End If
    End Sub

    ''' <summary>
    ''' Checks the file version when settings are loaded. Version 0 marks a fresh file and is
    ''' stamped 23; older files go through UpgradeTheFile; newer files are closed and rejected with
    ''' 30105. Writable file databases get two fixes on every load, whose errors are ignored, and
    ''' upgradeable databases get the Environ table if it is missing.
    ''' </summary>
    Protected Overrides Sub LoadSettings()

        ' Find the file version
        Dim FileVersion As Integer = CInt(GetInformationValue("#FILEVERSION#", 0))

        ' A fresh empty file is stamped with version 23 and then treated as current.
        If FileVersion = 0 Then
            AllowWritingPrivateVariables = True
            ' We are dealing with very first empty file
            SetInformation("#FILEVERSION#", 23, "", Nothing)
            AllowWritingPrivateVariables = False
            ' Define the correct version for the program
            FileVersion = 23
        End If

        ' Sets FieldSize 10 on the currency columns in writable file databases at version 23 or
        ' below; the condition on FieldSize limits the update to rows that still differ.
        If FileVersion <= 23 AndAlso Not _conMgr.IsReadOnly() AndAlso _conMgr.IsFileDatabase Then
            Try
                _conMgr.ExecuteNonQuery("update FieldNames set FieldSize = 10 where HardColumnName in " &
                                       "('CurrencyOfForcedPrice', 'CurrencyMT', " &
                                       "'CurrencyOfForcedPriceMT', 'CurrencyOfForcedPriceWF') and FieldSize <> 10")
            Catch
            End Try
        End If

        If Not _conMgr.IsReadOnly() Then
            Try
                ' Removes definitions whose source table code is 16 on every writable load; errors
                ' are ignored.
                _conMgr.ExecuteNonQuery("Delete From FieldNames where Fromwhichtable = " & CStr(16))
            Catch
            End Try
        End If

        ' Compatibility test

        If 23 > FileVersion Then
            ' We enter an old file version
            ' Check if we can update it and propose the action
            UpgradeTheFile(FileVersion)
        ElseIf 23 < FileVersion Then
            ' The application is too old. Close the file
            Me.Close()
            ' The connection is closed first, so a rejected newer file does not stay open.
            Throw New QDAPIException(30105)
        End If

        ' Macro storage needs the Environ table, which is created here when the database can be
        ' changed.
        If _conMgr.IsUpgradeable() Then
            AddMacroSupportIfNeeded()
        End If

    End Sub

    ''' <summary>
    ''' Starts the process to upgrade a database
    ''' </summary>
    ''' <param name="localFileVersion">Local version of the file</param>
    ''' <remarks></remarks>
    Private Sub UpgradeTheFile(ByVal localFileVersion As Integer)
        ' Files below version 16 cannot be upgraded and raise 30102.
        If localFileVersion < 16 Then
            Throw New QDAPIException(30102)
        End If

        ' Stops any running progress display before a dialog can appear.
        QdvApi.MainWaitingBar.StopAllProcesses()

        Dim qr As DialogResult = DialogResult.No

        ' Silent mode upgrades without asking. A database that cannot be upgraded only gets a
        ' warning, qr stays No, and the file is closed with 30111.
        If _conMgr.IsUpgradeable() Then
            If Not Common.MustBeSilent Then
                qr = MessageBox.Show(My.Resources.UPGRADE_Warning, My.Resources.UPGRADE_Warning_Title,
                       MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            Else
                qr = DialogResult.Yes
            End If
        Else
            If Not Common.MustBeSilent Then
                MessageBox.Show(My.Resources.UPGRADE_Warning_ReadOnlyDatabase, My.Resources.UPGRADE_Warning_Title,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

        ' Progress for the whole upgrade is shown in the main waiting bar and stopped in the
        ' Finally block.
        If qr = DialogResult.Yes Then

            Try
                QdvApi.MainWaitingBar.StartProcess(String.Format(My.Resources.STATUS_UpgradeDatabase,
                        _dbInfo.Name), 100, True, False, 5000)

                ' Runs all version steps; see UpgradeArticleDatabaseToLatestVersion.
                Dim r = Me.UpgradeArticleDatabaseToLatestVersion(localFileVersion, QdvApi.MainWaitingBar)

                If r Then
                    ' We need to execute the statistics update and vacuum in separate connections
                    Try
                        ' Compaction only applies to file databases; statistics are updated for
                        ' all providers, and a failure in either step is only shown as a warning
                        ' because the upgrade is already committed.
                        If _conMgr.IsFileDatabase Then
                            QdvApi.MainWaitingBar.StartProcess("Compact/Rebuild the database", 100, True, False, 5000)
                            _conMgr.VacuumDatabase()
                        End If

                        QdvApi.MainWaitingBar.StartProcess("Update statistics about tables and indices", 100, True, False, 5000)
                        _conMgr.AnalyzeDatabase()
                    Catch ex As Exception
                        If Not Common.MustBeSilent Then
                            MessageBox.Show(ex.Message, "Compact database and update statistics", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    End Try
                Else
                    ' When the upgrade reports False, the database is closed and the method
                    ' returns without an exception.
                    Me.Close()
                    Exit Sub
                End If
            Finally
                QdvApi.MainWaitingBar.StopAllProcesses()
            End Try
        Else
            ' A declined or impossible upgrade closes the database and raises 30111.
            Me.Close()
            Throw New QDAPIException(30111)
        End If
    End Sub

    ''' <summary>
    ''' Upgrades an article DB to the latest version available with current program
    ''' </summary>
    ''' <param name="CurrentVersion">Current file version</param>
    ''' <param name="notifyProgress"></param>
    ''' <returns>True or False depending on the result of the operation</returns>
    ''' <remarks></remarks>
    Friend Function UpgradeArticleDatabaseToLatestVersion(ByVal CurrentVersion As Integer, ByVal notifyProgress As INotifyProgress) As Boolean

        ' Applies every upgrade step after CurrentVersion up to 23 inside one transaction scope
        ' and stamps version 23. From 20, steps 21 and 22 run (step 23 has no case). Returns False
        ' below 16; at 23 or above nothing is done and True is returned. Any failure rolls back
        ' and raises 30182.
        If CurrentVersion < 16 Then
            Return False
        End If


        Try
            ' All schema changes and data updates commit together in tscope.Complete; an exception
            ' before it leaves the file unchanged.
            Using tscope As TransactionScope = ConMgr.BeginTranScope()

                Using Command As DbCommand = ConMgr.CreateCommand("")

                    ' A long timeout because the UPDATE and index steps touch every article row.
                    Command.CommandTimeout = 300

                    Dim fields_to_add As New List(Of String)

                    Dim i As Integer
                    If CurrentVersion < 23 Then
                        ' Steps run in ascending order, each building on the previous one.
                        For i = CurrentVersion + 1 To 23

                            Select Case i
                                Case 17
                                    'Update V17
                                Case 18
                                    'Update V18
                                Case 19
                                    'Update V19
                                    ConMgr.DropIndexIfExists("IndexOnReference", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnDescription", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnFamily", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnManufacturer", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnUserDefinedKey", "Articles", Command)
                                Case 20
                                    'Update V20
                                    'Moving rebates to a database table
                                    If Not ConMgr.IsFileDatabase Then
                                        ' Step 20, for server databases only: the rebates indexes
                                        ' are replaced, a Date column is added to Rebates and
                                        ' Rebates_Header, and unique indexes including Date are
                                        ' created.
                                        ConMgr.DropIndexIfExists("MainRebatesIndex", "Rebates", Command)
                                        ConMgr.DropIndexIfExists("MainHeaderIndex", "Rebates_Header", Command)
                                        ConMgr.DropIndexIfExists("ManufacturerCodeIndex", "Rebates_Header", Command)
                                        ConMgr.DropIndexIfExists("ManufacturerNameIndex", "Rebates_Header", Command)

                                        ' Cannot add a column with a non-empty default value
                                        ConMgr.ExecuteNonQuery(
                                            "ALTER TABLE dbo.Rebates ADD [Date] float NOT NULL CONSTRAINT DF_Rebates_Date DEFAULT 2415020.5")
                                        ConMgr.ExecuteNonQuery(
                                            "ALTER TABLE dbo.Rebates_Header ADD [Date] float NOT NULL CONSTRAINT DF_Rebates_Header_Date DEFAULT 2415020.5")

                                        ' Existing headers get their Date from DateOfIssue.
                                        ConMgr.ExecuteNonQuery("update dbo.Rebates_Header set [Date] = DateOfIssue")

                                        ' The unique index allows one rebate per manufacturer,
                                        ' code, date and version, so rebates of several dates can
                                        ' coexist.
                                        ConMgr.CreateIndex("IX_Rebates", "Rebates",
                                            "ManufacturerCode, RebateCode, Date, Version", True, Command)

                                        ConMgr.CreateIndex("IX_Rebates_Header", "Rebates_Header",
                                            "ManufacturerCode, Date, Version", True, Command)
                                    End If
                                Case 21
                                    'Update V21
                                    'Adding LReference and LDescription columns to the Articles table in file DBs,
                                    'dropping indices on Reference and Description in file DBs
                                    If ConMgr.IsFileDatabase Then
                                        notifyProgress.StartProcess("Add LReference and LDescription columns to Articles table",
                                            100, True, False, 5000)


                                        ' Step 21: the existence checks let a rerun skip columns
                                        ' that are already there.
                                        If Not ConMgr.ColumnExists("Articles", "LReference") Then
                                            ConMgr.ExecuteNonQuery(
                                                "alter table Articles add column LReference nvarchar(100) not null default ''")
                                        End If

                                        If Not ConMgr.ColumnExists("Articles", "LDescription") Then
                                            ConMgr.ExecuteNonQuery(
                                                "alter table Articles add column LDescription nvarchar(1000) not null default ''")
                                        End If

                                        notifyProgress.StartProcess("Update new LReference and LDescription columns in Articles table",
                                            100, True, False, 5000)

                                        ' The backfill is needed because duplicate checks and
                                        ' lookups in file databases compare against these
                                        ' lowercase columns.
                                        ConMgr.ExecuteNonQuery(
                                            "update Articles set LReference = lower(Reference), LDescription = lower(Description)")

                                        notifyProgress.StartProcess("Drop indexes on Reference and Description columns",
                                            100, True, False, 5000)
                                        ' The old indexes on Reference and Description are dropped
                                        ' because file databases now search on the lowercase
                                        ' columns.
                                        ConMgr.DropIndexIfExists("IndexOnReference", "Articles", Command)
                                        ConMgr.DropIndexIfExists("IndexOnDescription", "Articles", Command)
                                    End If
                                Case 22
                                    'Update V22
                                    'Identification of an article by only Reference throughout all families/manufacturers/
                                    'userdefinedkeys/databases or a combination of any fields
                                    'Fields which handle criteria of identification: FamilyIdentificationInIE,
                                    'ManufacturerIdentificationInIE, UserFieldIdentificationInIE

                                    notifyProgress.StartProcess("Drop all Articles indexes", 100, True, False, 5000)
                                    ' Step 22 drops every article index, including the lowercase
                                    ' ones, and recreates the set that fits the provider.
                                    ConMgr.DropIndexIfExists("IndexOnReference", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnDescription", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnFamily", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnManufacturer", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnUserDefinedKey", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnLReference", "Articles", Command)
                                    ConMgr.DropIndexIfExists("IndexOnLDescription", "Articles", Command)


                                    notifyProgress.StartProcess("Create indexes on Reference and Description columns",
                                        100, True, False, 5000)

                                    ' Indexes are only created when the Articles table exists.
                                    If ConMgr.TableExists("Articles") Then
                                        If ConMgr.IsFileDatabase Then
                                            ConMgr.CreateIndex("IndexOnLReference", "Articles", "LReference", False, Command)
                                            ConMgr.CreateIndex("IndexOnLDescription", "Articles", "LDescription", False, Command)

                                            ' File databases also get the triggers from the
                                            ' embedded SQL script.
                                            ConMgr.ExecuteSQLFile(Common.GetEmbeddedFile("CreateSQLiteArticlesTriggers.sql"))
                                        Else
                                            ConMgr.CreateIndex("IndexOnReference", "Articles", "Reference", False, Command)
                                            ConMgr.CreateIndex("IndexOnDescription", "Articles", "Description", False, Command)
                                        End If

                                        notifyProgress.StartProcess("Create indexes on Family, Manufacturer, UserDefinedField columns",
                                            100, True, False, 5000)
                                        ' These three indexes are non-unique and shared by all
                                        ' providers.
                                        ConMgr.CreateIndex("IndexOnFamily", "Articles", "Family", False, Command)
                                        ConMgr.CreateIndex("IndexOnManufacturer", "Articles", "Manufacturer", False, Command)
                                        ConMgr.CreateIndex("IndexOnUserDefinedKey", "Articles", "UserDefinedField", False, Command)
                                    End If

                                    ' Rewrites the setting's name to the exact "#FILEVERSION#"
                                    ' spelling; lower() on both sides finds any variant such as
                                    ' "#fileversion#".
                                    ConMgr.ExecuteNonQuery("update SettingsTable set VariableName = " &
                                        DataUtility.SQLString("#FILEVERSION#") & " where lower(VariableName) = lower(" &
                                        DataUtility.SQLString("#FILEVERSION#") & ")")
                            End Select

                        Next

                        ' Each listed ColumnID gets its default definition through
                        ' UpgradeInsertNewField.
                        For Each item As String In fields_to_add
                            UpgradeInsertNewField(item)
                        Next

                        ' Update the current db version
                        Me.AllowWritingPrivateVariables = True
                        ' The new version is stamped inside the same transaction, so it is only
                        ' committed together with the steps.
                        Me.SetInformation("#FILEVERSION#", 23, "", Nothing)
                        Me.AllowWritingPrivateVariables = False

                        notifyProgress.StartProcess("Commit changes", 100, True, False, 5000)
                        ' Commits all steps; leaving the Using without this call rolls them back.
                        tscope.Complete()
                        notifyProgress.StopProcess()

                    End If
                End Using
            End Using
        Catch ex As Exception
            Throw New QDAPIException(30182, ex)
        End Try

        ' Also reached when CurrentVersion was already 23 or higher, without any change.
        Return True

    End Function

    ''' <summary>
    ''' Writes the default definition of one ColumnID with position -1 and, when a resource exists,
    ''' its localized shown name; the view is not rebuilt here.
    ''' </summary>
    Private Sub UpgradeInsertNewField(ByVal field As String)

        For Each defCol As ColumnDefiner In Common.DefaultColumnsArticlesSettings
            If defCol.ColumnId = field Then
                ' defCol is a copy of a structure, so the default settings list itself is not
                ' changed.
                defCol.PositionOfField = -1 'New fields are not located as default

                Dim name2add As String = My.Resources.ResourceManager.GetString("Field_" & defCol.ColumnId, Nothing)
                If Not (name2add Is Nothing) Then
                    defCol.ShownFieldName = name2add
                End If
                SetColumnDefinition(Estimate.View.Minutes, defCol, False)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Deletes every row of the article, material, workforce, tree, extended-field and supplier
    ''' tables, keeping the field definitions and settings; no transaction is used.
    ''' </summary>
    Public Sub ClearArticleDatabase()
        Const sClearArticleDB As String = "DELETE FROM Articles; DELETE FROM ColumnsDataMT; DELETE FROM ColumnsDataWF; DELETE FROM TreeTable; DELETE FROM xTendedFieldData; DELETE FROM Suppliers"

        ' The SOOracle provider gets one statement per call, so the batch is split on semicolons.
        If _conMgr.Provider = EProvider.SOOracle Then
            ' We should execute each command separately
            Dim sqlcommands = sClearArticleDB.Split(";"c)
            For Each sqlc As String In sqlcommands
                ' Skips empty pieces, e.g. after a trailing semicolon.
                If sqlc <> "" Then
                    _conMgr.ExecuteNonQuery2(sqlc)
                End If
            Next
        Else
            ' A 120-second timeout gives large tables time to be emptied.
            Using cmd As IDbCommand = _conMgr.CreateCommand(sClearArticleDB)
                cmd.CommandTimeout = 120 ' take care of cloud hosted servers!
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Gives callers a command on this database's connection.
    ''' </summary>
    Public Function CreateCommand(ByVal cmdText As String) As DbCommand

        Return _conMgr.CreateCommand(cmdText)

    End Function

    ''' <summary>
    ''' Reads the rebates header from the rebates file through a separate connection and, when
    ''' asked, attaches that file to this connection. The manufacturer name is taken from the header
    ''' whenever one is found, even if nothing is attached.
    ''' </summary>
    Private Sub LoadRebates(ByVal rebatesVersion As Integer, ByVal rebateDate As Date, ByVal rebatesManufacturerCode As String, ByVal attachRebases As Boolean)
        ' The file name is derived from the database's full path.
        Dim rebatesFile As String = Rebates.GetRebatesFileName(_dbInfo.FullName)
        Using rebatesConMgr As ConnectionManager = Common.GetConnectionManager(rebatesFile, "")
            rebatesConMgr.OpenConnection()
            ' The header is looked up by manufacturer code, date and version, as stored in the
            ' database's settings.
            Dim header As RebatesHeader = Rebates.GetRebatesHeader(rebatesConMgr, rebatesManufacturerCode, rebateDate, rebatesVersion, True)
            If header IsNot Nothing Then
                _manufacturerName = header.ManufacturerName
                If attachRebases Then
                    ' Attaching only happens once per open connection (_useExternalRebates is
                    ' still False), only for file databases and only when the header says the
                    ' rebates are external.
                    If Not _useExternalRebates AndAlso header.HasExternalRebates AndAlso _conMgr.IsFileDatabase Then
                        Try
                            ' Local Rebates and Rebates_Header tables are dropped before
                            ' attaching, with errors ignored; the view then reads
                            ' RebatesFile.Rebates instead.
                            _conMgr.ExecuteNonQuery("DROP TABLE IF EXISTS Rebates")
                            _conMgr.ExecuteNonQuery("DROP TABLE IF EXISTS Rebates_Header")
                        Catch ex As Exception
                        End Try
                        ' The rebates file is attached under the name RebatesFile, which the view
                        ' joins as RebatesFile.Rebates.
                        _conMgr.ExecuteNonQuery("ATTACH " & DataUtility.SQLString(rebatesFile) & " AS RebatesFile")
                    End If
                    ' The flag follows the header, so a header without external rebates leaves the
                    ' view using the article's own rebates.
                    _useExternalRebates = header.HasExternalRebates
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The getter recomputes from the stored settings whether they match the code, date and version
    ''' derived from the database file name, as CreateArticleView does before attaching; it does not
    ''' read _useExternalRebates. The setter stores those derived values, or clears them to "", -1
    ''' and 0.0; the view only follows on its next rebuild.
    ''' </summary>
    Public Property UseExternalRebates As Boolean
        Get
            ' Same defaults as in CreateArticleView: -1 version, 0 date and an empty code mean no
            ' rebates.
            Dim rebatesVersion As Integer = CInt(GetInformationValue("#REBATESVERSION#", -1.0))
            Dim rebatesDate As Double = GetInformationValue("#REBATESDATE#", 0.0)
            Dim rebatesManufacturerCode As String = GetInformationText("#MANUFACTURERCODE#", "")
            Return Not String.IsNullOrEmpty(rebatesManufacturerCode) AndAlso rebatesVersion >= -1 AndAlso
                rebatesManufacturerCode = _dbInfo.QdvDbPath.ShortName AndAlso
                rebatesDate = _conMgr.ToDbDateAsNumber(_dbInfo.QdvDbPath.DateFromFileName) AndAlso
                rebatesVersion = _dbInfo.QdvDbPath.VersionFromFileName
        End Get
        Set(ByVal value As Boolean)
            AllowWritingPrivateVariables = True
            Try
                ' Writing all three values together keeps the getter's comparison consistent.
                SetInformation("#MANUFACTURERCODE#", 0, If(value, _dbInfo.QdvDbPath.ShortName, ""), Nothing)
                SetInformation("#REBATESVERSION#", If(value, _dbInfo.QdvDbPath.VersionFromFileName, -1), "", Nothing)
                SetInformation("#REBATESDATE#", If(value, _conMgr.ToDbDateAsNumber(_dbInfo.QdvDbPath.DateFromFileName), 0.0), "", Nothing)
            Finally
                AllowWritingPrivateVariables = False
            End Try
        End Set
    End Property

    ''' <summary>
    ''' WHERE clause that identifies an article in the current identification mode, with parameter
    ''' names for the current provider.
    ''' </summary>
    Public ReadOnly Property SQLArticleIdentification As String
        Get
            Return GetSQLArticleIdentification(_conMgr.Provider, ReferenceRecognitionFlag)
        End Get
    End Property

    Public ReadOnly Property MapNegotiationOnMaterial As Boolean
        Get
            Return UseKMaterial
        End Get
    End Property

    Public ReadOnly Property MapEfficiencyOnWorkforce As Boolean
        Get
            Return UseKWorkforce
        End Get
    End Property

    ''' <summary>
    ''' Builds the identification clause for a provider and mode. SOSQLLite compares the lowercase
    ''' columns; other providers compare raw values. SOOracle then uses ":" for parameters, giving
    ''' "Reference = :Reference".
    ''' </summary>
    Public Shared Function GetSQLArticleIdentification(ByVal provider As EProvider, ByVal identifyByReference As Boolean) As String
        Dim result As String
        If identifyByReference Then
            ' Reference-only mode needs just the Reference parameter.
            result = If(provider = EProvider.SOSQLLite, "LReference = lower(@Reference)", "Reference = @Reference")
        ElseIf provider = EProvider.SOSQLLite Then
            result = "LReference = lower(@Reference) AND LDescription = lower(@Description) AND lower(Family) = lower(@Family) AND lower(Manufacturer) = lower(@Manufacturer) AND lower(UserDefinedField) = lower(@UserDefinedField)"
        Else
            result = "Reference = @Reference AND Description = @Description AND Family = @Family AND Manufacturer = @Manufacturer AND UserDefinedField = @UserDefinedField"
        End If
        ' Every "@" in the clause is replaced, which only touches parameter markers since the
        ' clause contains no other "@".
        If provider = EProvider.SOOracle Then
            result = result.Replace("@", ":")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Exports the positioned fields of source codes below 4, in position order, to an "Articles"
    ''' sheet. Headers are shown names with widths, and rows come from the view sorted by reference.
    ''' A "TreeTable" sheet with the family tree follows, and the file format is chosen from the
    ''' extension.
    ''' </summary>
    Public Sub ExportToExcel(ByVal FullPahToExcelFile As String)
        Dim workbook As IWorkbook = LorsaTro.Common.CommonUtility.OpenWorkbook("")
        Dim worksheet As IWorksheet = workbook.ActiveWorksheet
        Dim headerRow As Integer = 0
        Dim firstDataRow As Integer = 1
        Dim firstColumn As Integer = 0
        Dim selectList As String = ""
        Dim idColumns As New List(Of String)
        idColumns.Add(_conMgr.IDColName)

        ' Positions 3, 1, 2 become columns 1, 2, 3 in the sheet; the header cell index follows
        ' this order.
        Dim columns As ColumnDefiner() = GetColumnDefinitionMap().Values.Where(Function(c) c.PositionOfField > 0 AndAlso CInt(c.FromWhichTable) < 4).OrderBy(Function(c) c.PositionOfField).ToArray()
        Dim query As String
        Dim table As DataTable

        ' For DateTime columns the empty-date value becomes NULL instead of a date: in file
        ' databases the value equal to julianday('1900-01-01'), on servers the value 0.
        For colIdx As Integer = 0 To columns.Length - 1
            Dim coldef As ColumnDefiner = columns(colIdx)
            If coldef.PositionOfField > 0 Then
                selectList = String.Concat(selectList, ", ",
                    If(coldef.FieldFormat = FieldFormat.DateTime,
                       If(_conMgr.IsFileDatabase,
                          String.Format("case when {0} = julianday('1900-01-01') then null else datetime({0}) end as {0}", coldef.ColumnId),
                          String.Format("case when {0} = 0 then null else convert(datetime,{0}) end as {0}", coldef.ColumnId)),
                       coldef.ColumnId))
                Dim targetColumn As Integer = colIdx + firstColumn
                ' The localized shown name is used as header, or the hard column name when there
                ' is none.
                worksheet.Cells(headerRow, targetColumn).Value = If(coldef.ShownNameCurNoSlash(""), coldef.HardColumnName)
                worksheet.Cells(headerRow, targetColumn).ColumnWidth = coldef.Width
            End If
        Next
        ' Removes the leading ", "; with no qualifying column the list is empty and Substring(2)
        ' throws ArgumentOutOfRangeException.
        selectList = selectList.Substring(2)

        worksheet.Name = "Articles"
        With worksheet
            .Range("1:1").EntireRow.AutoFit()
            .Range("1:1").EntireRow.WrapText = True
            .Range("1:1").EntireRow.Font.Bold = True
        End With

        ' File databases sort on LReference, so the order ignores case there.
        query = String.Format("select {0} from {1} order by {2}", selectList, _dbInfo.ViewName, If(_conMgr.IsFileDatabase, "LReference", "Reference"))
        table = _conMgr.GetDataTable(query, Nothing)
        If table.Rows.Count > 0 Then
            ' Data starts below the header row and is written without column headers.
            worksheet.Cells(firstDataRow, firstColumn, firstDataRow + table.Rows.Count - 1, firstDataRow + table.Columns.Count - 1).CopyFromDataTable(table, SpreadsheetGear.Data.SetDataFlags.NoColumnHeaders)
        End If

        ' The tree sheet is added second, and the article sheet is selected again so it is active
        ' in the saved file.
        ExportToExcelTree(workbook.Worksheets.Add())
        worksheet.Select()
        ' The SpreadsheetGear file format is picked from the target file's extension.
        workbook.SaveAs(FullPahToExcelFile, LorsaTro.Common.CommonUtility.GetSpreadsheetGearFileFormat(System.IO.Path.GetExtension(FullPahToExcelFile)))
        workbook.Close()
    End Sub

    ''' <summary>
    ''' Writes the family tree codes and texts, sorted by code, from row 1 and puts the headers Code
    ''' and Description in row 0.
    ''' </summary>
    Private Sub ExportToExcelTree(ByVal ws As IWorksheet)
        ' A TreeID of -1 or less exports the rows of every tree.
        Dim query As String = String.Format("select FamilyValue, FamilyText from TreeTable {0} order by FamilyValue",
            If(_dbInfo.TreeID > -1, "WHERE TreeID = " & _dbInfo.TreeID.ToString(), ""))
        Dim table As DataTable = _conMgr.GetDataTable(query, Nothing)
        Dim firstRow As Integer = 1
        Dim firstColumn As Integer = 0
        If table.Rows.Count > 0 Then
            ws.Cells(firstRow, firstColumn, firstRow + table.Rows.Count - 1, firstRow + table.Columns.Count - 1).CopyFromDataTable(table, SpreadsheetGear.Data.SetDataFlags.NoColumnHeaders)
        End If
        ' Names the sheet and formats columns A and B left-aligned with fixed widths.
        ws.Name = "TreeTable"
        With ws
            .Cells("A1:B1").Font.Bold = True
            .Cells(0, 0).Value = "Code"
            .Cells(0, 1).Value = "Description"
            .Cells("A:B").HorizontalAlignment = SpreadsheetGear.HAlign.Left
            .Cells(0, 0).EntireColumn.ColumnWidth = 25
            .Cells(0, 1).EntireColumn.ColumnWidth = 50
        End With
    End Sub

    ''' <summary>
    ''' Stores new field positions in one transaction scope and clears VarCols, so the next
    ''' GetColumnDefinitionMap reads the new order; the view is not rebuilt here.
    ''' </summary>
    Public Sub SetColumnPositions(ByVal view As Estimate.View, ByVal colPositions As Dictionary(Of String, Integer))
        Using tscope As TransactionScope = _conMgr.BeginTranScope()
            CommonFunctions.SetColumnPositions(colPositions, _conMgr, "FieldNames", "")
            tscope.Complete()
        End Using
        VarCols = Nothing
    End Sub

    ''' <summary>
    ''' Loads every article id into memory through a DataTable.
    ''' </summary>
    Public Function GetAllArticleRowIDs() As IList(Of Long)
        Dim result As New List(Of Long)
        Using cmd As DbCommand = _conMgr.CreateCommand("SELECT RowID FROM Articles")
            Using adap As DbDataAdapter = _conMgr.CreateDataAdapter(cmd)
                Using tbl As New DataTable
                    adap.Fill(tbl)
                    For Each row As DataRow In tbl.Rows
                        result.Add(CLng(row("RowID")))
                    Next
                End Using 'tbl
            End Using 'adap
        End Using 'cmd
        Return result
    End Function

    ''' <summary>
    ''' Lists the field names written in square brackets in a formula, without duplicates and in
    ''' order of first use: "[A]*[B]+[A]" gives A, B. With OnlyValidRefs only names present in
    ''' VarCols are kept, compared with case. Scanning stops when no pair remains or a "]" precedes
    ''' the next "[", so "x]y[z]" gives nothing.
    ''' </summary>
    Public Function GetReferencedFields(ByVal formula As String, ByVal OnlyValidRefs As Boolean) As List(Of String)
        Dim result As New List(Of String)
        Do
            Dim openPos As Integer = formula.IndexOf("[")
            Dim closePos As Integer = formula.IndexOf("]")
            If openPos = -1 Or closePos = -1 Or closePos < openPos Then
                Exit Do
            End If
            Dim fieldName As String = formula.Substring(openPos + 1, closePos - openPos - 1)
            If Not result.Contains(fieldName) Then
                ' With OnlyValidRefs, VarCols must be loaded, because its keys are used as the
                ' list of valid names.
                If Not OnlyValidRefs OrElse VarCols.ContainsKey(fieldName) Then
                    result.Add(fieldName)
                End If
            End If
            ' Continues after the closing bracket, so each bracket pair is read once.
            formula = formula.Substring(closePos + 1)
        Loop
        Return result
    End Function

    ''' <summary>
    ''' True when FieldNames has the ColumnXLFormula column that formula fields need.
    ''' </summary>
    Public Function IsFormulaFieldSupported() As Boolean
        Return _conMgr.ColumnExists("FieldNames", "ColumnXLFormula")
    End Function

    ''' <summary>
    ''' Adds the formula column with an empty default; the ALTER fails when the column already
    ''' exists, so IsFormulaFieldSupported is checked first.
    ''' </summary>
    Public Sub AddFormulaFieldsSupport()
        _conMgr.ExecuteNonQuery("alter table FieldNames add ColumnXLFormula nvarchar(2000) DEFAULT '' NOT NULL")
    End Sub

    ''' <summary>
    ''' Inserts a fixed FieldNames row for one of five known special ColumnIDs, only when no row
    ''' with that exact id exists; other ids do nothing. VarCols and the view are not refreshed
    ''' here.
    ''' </summary>
    Public Sub AddSpecialColumn(ByVal columnId As String)
        ' The count compares the ColumnID as written; the comparison's case sensitivity is left to
        ' the database.
        If _conMgr.ExecuteScalar(String.Format("select count(*) from FieldNames where ColumnId = {0}", DataUtility.SQLString(columnId)), Nothing) = 0 Then
            Select Case columnId
                Case "SET_IMAGE"
                    _conMgr.ExecuteNonQuery("INSERT INTO FieldNames (HardColumnName, ColumnId, FromWhichTable, SetOfFields, SetOfFieldName, FieldBehavior, UseWhat, ShownFieldName, ParentName, DefaultValueTextField, DefaultValueNumericField, FieldFormat, FieldSize, PositionOfField, NumberFormat, HAlign, VAlign, Width, BackColor, ForeColor, AllowEntry, DoNotWordWrap, FontShape, FontSize, FontName, Allowed, AllowFormat, Visible, ReservedForSystem) VALUES ('Anydocument', 'SET_IMAGE', 3, '', '', '', 2, 'Set Image{EN}Set Image', '{EN}', '', 0, 6, 0, 0, 'General', 2, 0, 15, 16777215, 0, 1, 0, 0, 11, 'Calibri', 1, 1, 1, 0)")
                Case "FORCED_DATABASE_PATH"
                    _conMgr.ExecuteNonQuery("INSERT INTO FieldNames (HardColumnName, ColumnId, FromWhichTable, SetOfFields, SetOfFieldName, FieldBehavior, UseWhat, ShownFieldName, ParentName, DefaultValueTextField, DefaultValueNumericField, FieldFormat, FieldSize, PositionOfField, NumberFormat, HAlign, VAlign, Width, BackColor, ForeColor, AllowEntry, DoNotWordWrap, FontShape, FontSize, FontName, Allowed, AllowFormat, Visible, ReservedForSystem) VALUES ('NumericValues', 'FORCED_DATABASE_PATH', 3, '', '', '', 0, 'Forced Database Path{EN}Forced Database Path', '{EN}', '', 0, 2, 0, 0, '#,##0.00', 3, 0, 15, 16777215, 0, 1, 0, 0, 11, 'Calibri', 1, 1, 1, 0)")
                Case "FORCED_DATABASE_SOURCE"
                    _conMgr.ExecuteNonQuery("INSERT INTO FieldNames (HardColumnName, ColumnId, FromWhichTable, SetOfFields, SetOfFieldName, FieldBehavior, UseWhat, ShownFieldName, ParentName, DefaultValueTextField, DefaultValueNumericField, FieldFormat, FieldSize, PositionOfField, NumberFormat, HAlign, VAlign, Width, BackColor, ForeColor, AllowEntry, DoNotWordWrap, FontShape, FontSize, FontName, Allowed, AllowFormat, Visible, ReservedForSystem) VALUES ('TextValue', 'FORCED_DATABASE_SOURCE', 3, '', '', '', 1, 'Forced Database Source name{EN}Forced Database Source name', '{EN}', '', 0, 3, 0, 0, '@', 1, 0, 15, 16777215, 0, 1, 0, 0, 11, 'Calibri', 1, 1, 1, 0)")
                Case "FORCED_ROWTYPE"
                    _conMgr.ExecuteNonQuery("INSERT INTO FieldNames (HardColumnName, ColumnId, FromWhichTable, SetOfFields, SetOfFieldName, FieldBehavior, UseWhat, ShownFieldName, ParentName, DefaultValueTextField, DefaultValueNumericField, FieldFormat, FieldSize, PositionOfField, NumberFormat, HAlign, VAlign, Width, BackColor, ForeColor, AllowEntry, DoNotWordWrap, FontShape, FontSize, FontName, Allowed, AllowFormat, Visible, ReservedForSystem) VALUES ('NumericValues', 'FORCED_ROWTYPE', 3, '', '', '', 0, 'Forced RowType{EN}Forced RowType', '{EN}', '', 0, 2, 0, 0, '#,##0.00', 3, 0, 15, 16777215, 0, 1, 0, 0, 11, 'Calibri', 1, 1, 1, 0)")
                Case "FORCED_REFERENCE"
                    _conMgr.ExecuteNonQuery("INSERT INTO FieldNames (HardColumnName, ColumnId, FromWhichTable, SetOfFields, SetOfFieldName, FieldBehavior, UseWhat, ShownFieldName, ParentName, DefaultValueTextField, DefaultValueNumericField, FieldFormat, FieldSize, PositionOfField, NumberFormat, HAlign, VAlign, Width, BackColor, ForeColor, AllowEntry, DoNotWordWrap, FontShape, FontSize, FontName, Allowed, AllowFormat, Visible, ReservedForSystem) VALUES ('TextValue', 'FORCED_REFERENCE', 3, '', '', '', 1, 'Forced Reference{EN}Forced Reference', '{EN}', '', 0, 3, 0, 0, '@', 1, 0, 15, 16777215, 0, 1, 0, 0, 11, 'Calibri', 1, 1, 1, 0)")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Stores the flag and its setting, resetting the write permission in Finally even when the
    ''' write fails. Turning the mapping off resets CoefficientMT to 1 on every material row, so the
    ''' earlier coefficients are lost.
    ''' </summary>
    Public Sub SetMapNegotiationOnMaterial(ByVal value As Boolean)
        AllowWritingPrivateVariables = True
        Try
            UseKMaterial = value
            SetInformation("#MAPNEGOTIATIONONMATERIAL#", CInt(value), "", Nothing)
        Finally
            AllowWritingPrivateVariables = False
        End Try
        If Not value Then
            _conMgr.ExecuteNonQuery2("update ColumnsDataMT Set CoefficientMT = 1")
        End If
    End Sub

    ''' <summary>
    ''' Same as the material setting, for CoefficientWF on every workforce row.
    ''' </summary>
    Public Sub SetMapEfficiencyOnWorkforce(ByVal value As Boolean)
        AllowWritingPrivateVariables = True
        Try
            UseKWorkforce = value
            SetInformation("#MAPEFFICIENCYONWORKFORCE#", CInt(value), "", Nothing)
        Finally
            AllowWritingPrivateVariables = False
        End Try
        If Not value Then
            _conMgr.ExecuteNonQuery2("update ColumnsDataWF Set CoefficientWF = 1")
        End If
    End Sub

    Private Function GetUpdateString(ByVal field As String, ByVal Fields As Dictionary(Of String, Object), ByRef params As DbParameter(), ByVal cmd As DbCommand,
                                     ByVal coldef As ColumnDefiner) As String
        ' A field missing from the dictionary would throw here; callers only pass keys taken from
        ' the same dictionary.
        Dim Value As Object = Fields(field)
        Dim param As DbParameter = Nothing

        Select Case coldef.FieldFormat ' To check based on fields type
            Case FieldFormat.Boolean
                'Check if it is true or false
                If Value Is Nothing Then
                    'Nothing to change here
                    Return ""
                End If

                ' Booleans are stored as Int32 through Bool2SQLValue.
                param = _conMgr.CreateParameter("@" & coldef.HardColumnName, Common.Bool2SQLValue(CBool(Value)))
                param.DbType = DbType.Int32
                param.Size = 4 ' binary 4
                params(0) = param

            Case FieldFormat.DateTime
                If Value Is Nothing Then Return ""
                ' Dates are stored as the numeric database form from ToDbDateAsNumber; this
                ' parameter name has no "@" prefix.
                param = _conMgr.CreateParameter(coldef.HardColumnName, _conMgr.ToDbDateAsNumber(Value))
                param.DbType = DbType.Double
                params(0) = param

            Case FieldFormat.Numeric2
                'Find the value of the given field
                If Value Is Nothing Then
                    'Nothing to change here
                    Return ""
                End If

                param = _conMgr.CreateParameter("@" & coldef.HardColumnName, Value)
                param.DbType = DbType.Double
                param.Size = 8
                params(0) = param

            Case FieldFormat.Numeric
                'Find the value of the given field
                If Value Is Nothing Then
                    'Nothing to change here
                    Return ""
                End If

                param = _conMgr.CreateParameter("@" & coldef.HardColumnName, Value)
                param.DbType = DbType.Int64
                param.Size = 8
                params(0) = param

            Case FieldFormat.Blob
                ' Unlike the other formats, blobs are always written: Nothing or any value that is
                ' not a Byte() clears the column with DBNull. The size 2^31 - 1 is 2147483647
                ' bytes.
                param = _conMgr.CreateParameter("@" & coldef.HardColumnName, If(Value Is Nothing OrElse Value.GetType().Name <> "Byte[]",
                    DBNull.Value, Value))
                param.DbType = DbType.Binary
                param.Size = CInt(2 ^ 31 - 1)
                params(0) = param
            Case FieldFormat.TextField
                If Value Is Nothing Then
                    'Nothing to change here
                    Return ""
                End If
                param = _conMgr.CreateParameter("@" & coldef.HardColumnName, _conMgr.ParameterStringValue(CStr(Value)))
                param.DbType = DbType.String
                param.Size = 1000
                params(0) = param
        End Select

        ' The parameter's own name is used in the SQL, so the text and the parameter stay in step.
        Return coldef.HardColumnName & " = " & param.ParameterName
    End Function

    ''' <summary>
    ''' One UPDATE being built together with the names of the fields it sets.
    ''' </summary>
    Private Structure querylist
        Dim Command As DbCommand
        Dim FieldNames As List(Of String)
    End Structure

    ''' <summary>
    ''' Groups the writable fields into UPDATE commands: one for Articles, one per material set, one
    ''' per workforce set and one per extended field, each limited to this article. The dictionary
    ''' value tells WriteArticleInfo how to create a missing row: "" for Articles, the set name for
    ''' material and workforce, the ColumnID for extended fields.
    ''' </summary>
    Private Function GetUpdateCommands(ByVal Fields As Dictionary(Of String, Object), ByVal TheRowID As Integer) As Dictionary(Of DbCommand, String)

        Dim result As New Dictionary(Of DbCommand, String)

        'Initialisation des commandes
        Dim ArticleQuery As New querylist
        ' Resets the structure before its members are set.
        ArticleQuery = Nothing

        ArticleQuery.Command = _conMgr.CreateCommand()
        ArticleQuery.FieldNames = New List(Of String)

        ' SortedList keeps the material and workforce commands ordered by set name.
        Dim M As New SortedList(Of String, querylist)
        Dim W As New SortedList(Of String, querylist)

        Dim MinuteVariable As ColumnDefiner
        For Each FieldName As String In Fields.Keys
            MinuteVariable = ColumnDefiner.FindColumn(VarCols, FieldName)
            Dim whereString As String = "" 'Initialise empty to check if string is built

            ' Unknown names and RowID are never written.
            If MinuteVariable.ColumnId Is Nothing Then
                Continue For
            End If

            'New way of checking if the field is present in Minutes
            If MinuteVariable.ColumnId = "RowID" Then
                Continue For
            End If

            'Build the state of the command parameters
            Dim params(0) As DbParameter
            ' Each SET fragment is built before knowing which table it belongs to; fields with
            ' nothing to write return "".
            whereString = GetUpdateString(FieldName, Fields, params, ArticleQuery.Command, MinuteVariable)

            If whereString = "" Then
                Continue For
            End If

            'Build command according to position of field
            Select Case MinuteVariable.FromWhichTable
                Case FromWhichTableEnum.Minutes
                    'Table Articles
                    ArticleQuery.Command.CommandText &= ", " & whereString

                    ' The fragments start with ", " and are wrapped into the full UPDATE after the
                    ' loop.
                    ArticleQuery.Command.Parameters.AddRange(params)
                    ArticleQuery.FieldNames.Add(MinuteVariable.HardColumnName)

                    ' File databases update the lowercase shadow column in the same statement,
                    ' reusing the parameter: writing Reference "AB-1" also sets LReference =
                    ' lower(@Reference), i.e. "ab-1".
                    If _conMgr.IsFileDatabase AndAlso (MinuteVariable.HardColumnName = "Reference" OrElse
                     MinuteVariable.HardColumnName = "Description") Then
                        ArticleQuery.Command.CommandText &= String.Format(", L{0} = lower(@{0})", MinuteVariable.HardColumnName)
                    End If


                Case FromWhichTableEnum.DataMinutesMT
                    'Table ColumnsDataMT
                    If M.ContainsKey(MinuteVariable.SetOfFields) Then
                        ' querylist is a structure, so Cmd is a copy, but Command and FieldNames
                        ' are references; the copy is stored back to keep the entry current.
                        Dim Cmd = M(MinuteVariable.SetOfFields)
                        Cmd.Command.CommandText &= ", " & whereString
                        Cmd.FieldNames.Add(MinuteVariable.ColumnId)
                        M(MinuteVariable.SetOfFields) = Cmd
                    Else
                        Dim Cmd As New querylist
                        Cmd.Command = _conMgr.CreateCommand()
                        Cmd.Command.CommandText = whereString
                        Cmd.FieldNames = New List(Of String)
                        Cmd.FieldNames.Add(MinuteVariable.ColumnId)
                        M.Add(MinuteVariable.SetOfFields, Cmd)
                    End If

                    ' Parameters go into the set's shared command after its text has been
                    ' extended.
                    M(MinuteVariable.SetOfFields).Command.Parameters.AddRange(params)

                Case FromWhichTableEnum.DataMinutesWF
                    'Table ColumnsDataWF
                    If W.ContainsKey(MinuteVariable.SetOfFields) Then
                        Dim Cmd = W(MinuteVariable.SetOfFields)
                        Cmd.Command.CommandText &= ", " & whereString
                        Cmd.FieldNames.Add(MinuteVariable.ColumnId)
                        W(MinuteVariable.SetOfFields) = Cmd
                    Else
                        Dim Cmd As New querylist
                        Cmd.Command = _conMgr.CreateCommand()
                        Cmd.Command.CommandText = whereString
                        Cmd.FieldNames = New List(Of String)
                        Cmd.FieldNames.Add(MinuteVariable.ColumnId)
                        W.Add(MinuteVariable.SetOfFields, Cmd)
                    End If

                    W(MinuteVariable.SetOfFields).Command.Parameters.AddRange(params)

                Case FromWhichTableEnum.DataMinutesExtended
                    'Other cases should be processed in a different table
                    Dim Command As DbCommand
                    Command = _conMgr.CreateCommand()
                    ' Extended values live one row per article and ColumnID, so each field gets
                    ' its own UPDATE.
                    Command.CommandText = "Update xTendedFieldData SET " & whereString &
                        " WHERE IDInArticles = " & TheRowID & " AND ColumnID = " &
                        DataUtility.SQLString(MinuteVariable.ColumnId)
                    Command.Parameters.AddRange(params)

                    ' The ColumnID lets WriteArticleInfo insert the missing extended row.
                    result.Add(Command, MinuteVariable.ColumnId)
            End Select
        Next

        'Now add commands to the command list
        If ArticleQuery.Command.CommandText <> "" Then
            ' Removes the leading comma of the first fragment; the leading space that remains is
            ' harmless in SQL.
            ArticleQuery.Command.CommandText = ArticleQuery.Command.CommandText.TrimStart(","c)
            ArticleQuery.Command.CommandText = String.Format("Update Articles SET {0} WHERE {1} = {2}",
                    ArticleQuery.Command.CommandText, _conMgr.IDColName, TheRowID)
            result.Add(ArticleQuery.Command, "")
        End If

        ' The material fragments are wrapped with the article id and the set name, which
        ' WriteArticleInfo uses for the INSERT when the row is missing.
        For Each kvp As KeyValuePair(Of String, querylist) In M
            kvp.Value.Command.CommandText = "Update ColumnsDataMT SET " & kvp.Value.Command.CommandText &
                " Where IDInArticles = " & TheRowID & " AND SetOfFields = " & DataUtility.SQLString(kvp.Key)
            result.Add(kvp.Value.Command, kvp.Key)
        Next

        For Each kvp As KeyValuePair(Of String, querylist) In W
            kvp.Value.Command.CommandText = "Update ColumnsDataWF SET " & kvp.Value.Command.CommandText &
                " Where IDInArticles = " & TheRowID & " AND SetOfFields = " & DataUtility.SQLString(kvp.Key)
            result.Add(kvp.Value.Command, kvp.Key)
        Next

        Return result
    End Function

    ''' <summary>
    ''' To add a parameter in a given command
    ''' </summary>
    Private Sub AddParameter2Cmd(ByVal cmd As DbCommand, ByVal ParameterName As String, ByVal ParameterType As DbType, ByVal ParameterSize As Integer, ByRef Value As Object)

        ' Creates the parameter through the connection manager and sets its type and size; the
        ' DbType is set after creation, so it decides the type rather than the value's .NET type.
        Dim param As DbParameter
        param = _conMgr.CreateParameter(ParameterName, Value)
        param.DbType = ParameterType
        param.Size = ParameterSize
        cmd.Parameters.Add(param)

    End Sub

    ''' <summary>
    ''' Reuses the given command by replacing its text before executing it.
    ''' </summary>
    Friend Sub CommandExecNonQuery(ByVal SQLstring As String, ByRef Command As DbCommand)
        'Prepare the command
        Command.CommandText = SQLstring

        ' The caller owns the command and disposes it.
        Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' The caller must close the reader, as GetArticleInfo does with DataUtility.CloseReader.
    ''' </summary>
    Friend Function GetReader(ByVal SQLString As String) As DbDataReader
        Return _conMgr.GetDataReader(SQLString)
    End Function

    ''' <summary>
    ''' Writes a stored Environ file to disk and returns its stored FileName, or "" when no record
    ''' matches. An empty savingLocation means the stored FileName is used as target, and an
    ''' existing file is only overwritten when replace is True.
    ''' </summary>
    Private Function GetFileFromEnvironTable(ByVal recordName As String, ByVal savingLocation As String, ByVal replace As Boolean, ByVal progressStatement As Integer) As String
        ' The name is passed through String2SQL and upper-cased before it is placed between quotes
        ' in the query.
        recordName = UCase(CommonFunctions.String2SQL(recordName, True))

        ' Records are matched by progress statement and upper-case ID; SaveFileToEnvironTable
        ' stores IDs upper-cased, so case differences in the requested name do not matter.
        Using Command As DbCommand = _conMgr.CreateCommand("SELECT RowID, ID, FileName, BinaryData " &
            "FROM Environ " &
            "WHERE ProgressStatementItBelongs = " & CStr(progressStatement) & " AND " &
            "UPPER(ID) = '" & UCase(recordName) & "'")
            Using Adap As DbDataAdapter = _conMgr.CreateDataAdapter(Command)
                Using EnvironTable As New DataTable

                    Adap.Fill(EnvironTable)

                    If EnvironTable.Rows.Count = 0 Then
                        Return ""
                    End If

                    ' Without a target, a stored FileName is required; when it is empty the call
                    ' fails with 30036.
                    If savingLocation = "" Then
                        If EnvironTable.Rows(0)("FileName") <> "" Then
                            savingLocation = CStr(EnvironTable.Rows(0)("FileName"))
                        Else
                            Throw New QDAPIException(30036)
                        End If
                    End If

                    'Delete existing file
                    Try
                        ' Any failure in this block, including the 30004 and 30038 raised inside
                        ' it, reaches the caller as 30036 with the original as inner exception.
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

                    ' BinaryData is expected to be a byte array.
                    Dim fileByteArray As Byte() = DirectCast(EnvironTable.Rows(0)("BinaryData"), Byte())

                    ' Creates the target folder when it is missing, so the write does not fail on
                    ' a new path.
                    If Not Directory.Exists(CommonFunctions.GetPath(savingLocation)) Then
                        Directory.CreateDirectory(CommonFunctions.GetPath(savingLocation))
                    End If

                    Try
                        QdvApi.MyBlobManager.ByteArrayToFile(fileByteArray, savingLocation)
                    Catch ex As Exception
                        Throw New QDAPIException(30159, ex)
                    End Try


                    ' Returns the stored FileName, which can differ from the path the file was
                    ' written to.
                    Return CStr(EnvironTable.Rows(0)("FileName"))

                End Using 'EnvironTable
            End Using 'adap

        End Using 'cmd
    End Function


#Region "Macro management"

    ''' <summary>
    ''' Returns macro names and their displayname
    ''' </summary>
    ''' <returns>A dictionary containing all macros</returns>
    ''' <remarks>C# compatible function</remarks>
    Public Function GetAllMacros() As Dictionary(Of String, String)
        ' Lists the stored macros as name -> display name, in the order they were stored.
        Dim result As New Dictionary(Of String, String)
        ' In LIKE, "_" matches any single character, so the pattern selects IDs starting with
        ' "#MACRO#" followed by at least one more character.
        Using cmd As DbCommand = _conMgr.CreateCommand("Select ID, FileName from Environ Where ProgressStatementItBelongs = 0 AND ID Like '#MACRO#_%' ORDER BY RowID")
            Using adap As DbDataAdapter = _conMgr.CreateDataAdapter(cmd)
                Using tbl As New DataTable
                    adap.Fill(tbl)
                    For Each row As DataRow In tbl.Rows
                        ' Macro IDs are stored upper-case, so SaveMacro("Calc") appears here as
                        ' "CALC"; the value is the display name kept in FileName.
                        result.Add(CStr(row("ID").replace("#MACRO#_", "")), CStr(row("FileName")))
                    Next
                End Using 'tbl
            End Using 'adap
        End Using 'cmd

        Return result
    End Function

    ''' <summary>
    ''' Retrieves a macro into a specified file (e.g for execution purposes)
    ''' </summary>
    ''' <param name="macroID">Macro name</param>
    ''' <param name="savingLocation">Full path to macro file</param>
    ''' <param name="replace">True to replace if file already exists</param>
    ''' <remarks>C# compatible function</remarks>
    Public Sub GetMacro(ByVal macroID As String, ByVal savingLocation As String, ByVal replace As Boolean)
        ' Macros use progress statement 0; the returned file name is not passed on.
        GetFileFromEnvironTable("#MACRO#_" & macroID, savingLocation, replace, 0)
    End Sub

    ''' <summary>
    ''' Save a macro file
    ''' </summary>
    ''' <param name="macroID">Macro name</param>
    ''' <param name="sourceLocation">Macro file full path</param>
    ''' <param name="displayName">Display name</param>
    ''' <remarks>C# compatible function</remarks>
    Public Sub SaveMacro(ByVal macroID As String, ByVal sourceLocation As String, ByVal displayName As String)
        ' Inserts the macro or replaces an existing one with the same name, then marks the
        ' database as changed.
        SaveFileToEnvironTable("#MACRO#_" & macroID, sourceLocation, displayName, 0)
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Removes a macro
    ''' </summary>
    ''' <param name="macroID">Macro name</param>
    ''' <remarks>C# compatible function</remarks>
    Public Sub RemoveMacro(ByVal macroID As String)
        ' Does nothing when the macro is missing; the record removal itself also sets IsDirty.
        RemoveRecordFromEnvironTableIfExist("#MACRO#_" & macroID, 0)
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Returns true if supplied macro exist
    ''' </summary>
    ''' <param name="macroID">Macro name</param>
    ''' <returns>True if macro exists</returns>
    ''' <remarks>C# compatible function</remarks>
    Public Function MacroExists(ByVal macroID As String) As Boolean
        ' Builds the same upper-case ID that SaveFileToEnvironTable stores and counts matching
        ' rows.
        Dim recname As String = "#MACRO#_" & UCase(CommonFunctions.String2SQL(macroID, True))
        Dim Progress As Integer = 0

        If CInt(Me.GetCount("FROM Environ WHERE ProgressStatementItBelongs = " & CStr(Progress) &
            " AND UPPER(ID) = '" & UCase(recname) & "'")) <= 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Renames a macro
    ''' </summary>
    ''' <param name="macroID">Macro name</param>
    ''' <param name="newMacroName">New macro name</param>
    ''' <remarks></remarks>
    Public Sub RenameMacro(ByVal macroID As String, ByVal newMacroName As String)
        ' Only the display name stored in FileName changes; the ID, and with it the name used by
        ' GetMacro, stays the same.
        If MacroExists(macroID) Then
            Dim recname As String = "#MACRO#_" & UCase(CommonFunctions.String2SQL(macroID, True))
            Dim Progress As Integer = 0
            ' The ID is compared exactly; it is upper-cased the same way as when it was stored.
            Using cmd As DbCommand = _conMgr.CreateCommand("Update Environ Set FileName = @MyFileName WHERE ProgressStatementItBelongs = " &
                CStr(Progress) & " AND ID = '" & recname & "'")
                Common.AddParameter2Cmd(cmd, "@MyFileName", DbType.String, 8, newMacroName)
                cmd.ExecuteNonQuery()
            End Using
            Me.IsDirty = True
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Deletes a record only after a count confirms it exists, so IsDirty is only set when
    ''' something was actually removed.
    ''' </summary>
    Private Sub RemoveRecordFromEnvironTableIfExist(ByVal recordname As String, ByVal ProgressStatement As Integer)
        recordname = UCase(CommonFunctions.String2SQL(recordname, True))
        ' The count and the DELETE use the same upper-case comparison, so both find the same rows.
        If CInt(Me.GetCount("FROM Environ WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) &
            " AND UPPER(ID) = '" & UCase(recordname) & "'")) <= 0 Then
            Exit Sub
        Else
            'Record exists, so it will be deleted
            Using cmd As DbCommand = _conMgr.CreateCommand()
                cmd.CommandText = "DELETE FROM Environ WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) &
                    " AND UPPER(ID)= '" & UCase(recordname) & "'"
                cmd.ExecuteNonQuery()
            End Using
            Me.IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Stores a file's bytes under an upper-case ID and progress statement, updating the existing
    ''' record or adding a new one. The display name defaults to the source path when none is given.
    ''' </summary>
    Private Sub SaveFileToEnvironTable(ByVal recordName As String, ByVal sourceLocation As String, ByVal displayName As String, ByVal progressStatement As Integer)
        recordName = UCase(CommonFunctions.String2SQL(recordName, True))
        ' An empty source path or a missing file raises 30036; the bare Catch below also maps any
        ' failure of File.Exists to 30036.
        If sourceLocation = "" Then
            Throw New QDAPIException(30036)
        End If

        Dim Fbc As Byte()

        Try
            If Not System.IO.File.Exists(sourceLocation) Then
                Throw New QDAPIException(30036)
            End If
        Catch
            Throw New QDAPIException(30036)
        End Try

        'Look if record with given name already exists in the database
        Using cmd As DbCommand = _conMgr.CreateCommand("SELECT RowID, ProgressStatementItBelongs, ID, FileName, BinaryData " &
            "FROM Environ " &
            "WHERE ProgressStatementItBelongs = " & CStr(progressStatement) & " AND UPPER(ID) = '" & UCase(recordName) & "'")

            Using adp As DbDataAdapter = _conMgr.CreateDataAdapter(cmd)
                Using cmdbuilder = _conMgr.CreateCommandBuilder(adp)
                    Using ds As New DataSet
                        ' Filling the existing record first lets the command builder generate an
                        ' UPDATE for it, or an INSERT for a newly added row.
                        adp.Fill(ds, "Environ")

                        'Use a new file and save it into the data table
                        If ds.Tables("Environ").Rows.Count = 0 Then ds.Tables("Environ").Rows.Add()

                        'File byte array deposit
                        Try
                            Fbc = QdvApi.MyBlobManager.FileToByteArray(sourceLocation) 'Binary Content 
                        Catch ex As Exception
                            Throw New QDAPIException(30160, ex)
                        End Try

                        'Deposit fields for new module
                        ds.Tables("Environ").Rows(0)("ProgressStatementItBelongs") = progressStatement
                        ds.Tables("Environ").Rows(0)("BinaryData") = Fbc
                        ds.Tables("Environ").Rows(0)("ID") = recordName
                        ' An empty display name stores the full source path instead.
                        If displayName <> "" Then
                            ds.Tables("Environ").Rows(0)("FileName") = displayName
                        Else
                            ds.Tables("Environ").Rows(0)("FileName") = sourceLocation
                        End If

                        ' Writes the new or changed row through the commands generated by the
                        ' command builder.
                        adp.Update(ds, "Environ")
                        Me.IsDirty = True
                    End Using 'ds
                End Using 'cmdBuilder
            End Using 'adp
        End Using 'cmd
    End Sub

    ''' <summary>
    ''' Creates the Environ table for macros and other stored files when it is missing; LoadSettings
    ''' calls this for upgradeable databases.
    ''' </summary>
    Private Sub AddMacroSupportIfNeeded()
        '-----------------------------------------------------------------
        'Macro support introduced in V1.4.2
        '-----------------------------------------------------------------
        If Not ConMgr.TableExists("Environ") Then
            ' The unique index on (ProgressStatementItBelongs, ID) allows one record per name and
            ' statement, which the save and rename methods rely on; SQLDataType maps the generic
            ' type names to the provider's own types.
            ConMgr.ExecuteNonQuery(String.Format("CREATE TABLE Environ (" & vbCrLf &
                "                RowID {0} PRIMARY KEY," & vbCrLf &
                "                ID nchar(60) DEFAULT '' NOT NULL ," & vbCrLf &
                "                ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL ," & vbCrLf &
                "                FileName nvarchar(260) DEFAULT '' NOT NULL ," & vbCrLf &
                "                BinaryData {1}" & vbCrLf &
                "                );" & vbCrLf &
                "            CREATE UNIQUE INDEX IX_Environ_ID ON Environ (ProgressStatementItBelongs, ID);",
            _conMgr.SQLDataType("int primary key"),
            _conMgr.SQLDataType("blob")))
        End If
    End Sub

End Class 'ArticleDatabase
End Namespace
