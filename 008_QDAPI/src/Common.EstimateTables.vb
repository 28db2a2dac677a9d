' Builds the SQLite schema of an estimate one table at a time. CreateEstimateTable takes a table
' name, assembles a CREATE TABLE statement and then the CREATE INDEX statements for that table,
' and runs each one in turn on a command the caller supplies. The optional checkExists flag adds
' IF NOT EXISTS to every statement, so the same call can be repeated on a database that already
' holds the objects. Tables share key columns such as ProgressStatementItBelongs and IDInMinutes,
' which the indexes combine into composite keys, but no foreign keys are declared between tables.
' An unrecognised name creates nothing and only leads to a MyMsgBoxForAPI call.
Imports LorsaTro.QDV
Imports Dispatcher.DataHandler
Imports System.Data.SQLite
Imports QDAPI.Constants
Imports LorsaTro.Formulas
Imports LorsaTro.DataAccessLayer
Imports System.Runtime.CompilerServices
Imports DocumentFormat.OpenXml.Drawing
Imports System.Security.Cryptography
Imports Cryptography
Imports QDAPI.CSharpDevis
Imports GemBox.Document
Imports GemBox.Document.Tables
Imports SpreadsheetGear.Drawing
Imports LorsaTro.Data
Imports ControlsExt
Imports System.Xml
Imports LorsaTro.Settings

Namespace QDAPI
Partial Public Class Common

    ''' <summary>
    ''' Runs the DDL for one named table. cmd must already have an open SQLiteConnection attached,
    ''' and any transaction the caller wants, because only CommandText is replaced before each
    ''' ExecuteNonQuery. The method never reassigns cmd despite ByRef, so the caller's variable
    ''' still refers to the same command, which now holds the last statement that ran. Any SQLite
    ''' error propagates out and skips the remaining statements of that Case. The table may then be
    ''' left without some of its indexes unless the caller rolls back.
    ''' </summary>
    Friend Shared Sub CreateEstimateTable(ByVal TableName As String, ByRef cmd As SQLite.SQLiteCommand, Optional ByVal checkExists As Boolean = False)

        ' The spaces are part of the SQL, because this fragment is spliced between the keyword and
        ' the object name. The single space turns "CREATE TABLE" & " " & "BoQ (" into "CREATE
        ' TABLE BoQ (", and the padded form gives "CREATE TABLE IF NOT EXISTS BoQ (". Dropping
        ' either space glues two words together and SQLite rejects the statement.
        Dim ifNotExists As String = " "
        ' With checkExists False, running against a database that already has the table or one of
        ' its indexes throws from ExecuteNonQuery. With True, existing objects are skipped
        ' silently. IF NOT EXISTS only compares names, though: an existing table with fewer
        ' columns is left as it is, and nothing here adds the missing columns.
        If checkExists Then
            ifNotExists = " IF NOT EXISTS "
        End If

        ' Dispatch is on the literal table name. Each Case stands alone and creates exactly one
        ' table plus its indexes, so building a full estimate schema takes one call per name. No
        ' Case declares a foreign key, so the calls can run in any order.
        Select Case TableName
            ' BoQ rows are unique per ProgressStatementItBelongs, BOQHexIndex and BOQPosOnScreen.
            ' Every index below except BOQGuidIdx2 and BoQProgressIdx1 leads with
            ' ProgressStatementItBelongs, so queries that filter on it first can use them.
            Case "BoQ"
                'BOQPosOnScreen renvoie vers MIN.RowId
                'BOQLinkedGuid is used to assess whether BOQCostDataFromMinute, BOQCoeff, BOQSellingDataFromMinute, Quantité interne et Lock Gantt come from  a minute
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "BoQ (RowID INTEGER PRIMARY KEY, " _
                                   & "BOQID INTEGER DEFAULT 0 NOT NULL , " _
                                   & "BOQGuid nvarchar(40) DEFAULT '' NOT NULL , " _
                                   & "BOQHexIndex Nchar(24) DEFAULT '000000000000000000000000' NOT NULL , " _
                                   & "ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL , " _
                                   & "BOQPosOnScreen integer DEFAULT 0 NOT NULL , " _
                                   & "BOQLabel nvarchar(25) DEFAULT '' NOT NULL , " _
                                   & "BOQUnit nvarchar(25) DEFAULT '' NOT NULL , " _
                                   & "BOQQuantity float DEFAULT 0 NOT NULL , " _
                                   & "BOQPricePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "BOQTotalPrice float DEFAULT 0 NOT NULL , " _
                                   & "BOQCoeff float DEFAULT 0 NOT NULL , " _
                                   & "BOQByTotal boolean DEFAULT 0 NOT NULL , " _
                                   & "BOQForcedMode tinyint DEFAULT 0 NOT NULL , " _
                                   & "BOQForcedPrice float DEFAULT 0 NOT NULL , " _
                                   & "BOQForcedCoeff float DEFAULT 0 NOT NULL , " _
                                   & "BOQDataIsWrong boolean DEFAULT 1 NOT NULL , " _
                                   & "BOQCostDataFromMinute float DEFAULT 0 NOT NULL , " _
                                   & "BOQIsAMinute boolean DEFAULT 0 NOT NULL , " _
                                   & "BOQSellingPricePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "BOQSellingTotalPrice float DEFAULT 0 NOT NULL , " _
                                   & "BOQForcedSellingPricePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "BOQForcedSellingTotalPrice float DEFAULT 0 NOT NULL , " _
                                   & "BOQInternalQuantity float DEFAULT 0 NOT NULL , " _
                                   & "BOQInternalQuantityWithOptions float DEFAULT 0 NOT NULL , " _
                                   & "BOQInternalQuantityTotal float DEFAULT 0 NOT NULL , " _
                                   & "BOQInternalQuantityWithOptionsTotal float DEFAULT 0 NOT NULL , " _
                                   & "BOQDataMemo blob , " _
                                   & "BOQSellingDataIsWrong boolean DEFAULT 1 NOT NULL , " _
                                   & "BOQSheetInExcel integer DEFAULT 0 NOT NULL , " _
                                   & "BOQLineInExcel integer DEFAULT 0 NOT NULL , " _
                                   & "BOQColumnInExcel integer DEFAULT 0 NOT NULL , " _
                                   & "BOQUUIDInExcel integer DEFAULT 0 NOT NULL , " _
                                   & "BOQIsAnOption tinyint DEFAULT 0 NOT NULL , " _
                                   & "BOQSellingDataFromMinute float DEFAULT 0 NOT NULL , " _
                                   & "BOQSPPerUnitAfterCoeffs float DEFAULT 0 NOT NULL , " _
                                   & "BOQSPTotalAfterCoeffs float DEFAULT 0 NOT NULL , " _
                                   & "BOQTheTaskOwner nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "BOQIsShared integer DEFAULT 0 NOT NULL , " _
                                   & "BOQLinkedToParent Nchar(24) DEFAULT '000000000000000000000000' NOT NULL, " _
                                   & "BOQTypeOfLink tinyint DEFAULT 0 NOT NULL , " _
                                   & "BOQLinkID integer DEFAULT 0 NOT NULL , " _
                                   & "BOQCoCText00 nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "BOQCoCValue00 float DEFAULT 1 NOT NULL , " _
                                   & "BOQCoCText01 nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "BOQCoCValue01 float DEFAULT 1 NOT NULL , " _
                                   & "BOQCoCText02 nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "BOQCoCValue02 float DEFAULT 1 NOT NULL , " _
                                   & "BOQCoCText03 nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "BOQCoCValue03 float DEFAULT 1 NOT NULL , " _
                                   & "BOQCoCText04 nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "BOQCoCValue04 float DEFAULT 1 NOT NULL , " _
                                   & "BOQAlternateQty00 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty01 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty02 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty03 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty04 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty05 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty06 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty07 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty08 float DEFAULT 0 NOT NULL , " _
                                   & "BOQAlternateQty09 float DEFAULT 0 NOT NULL , " _
                                   & "BOQKeyInGantt Nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "BOQGanttMode integer DEFAULT 0 NOT NULL , " _
                                   & "BOQLinkedGuid nvarchar(40) DEFAULT '' NOT NULL , " _
                                   & "BoQProgressPosOnScreen float DEFAULT 0 NOT NULL , " _
                                   & "BOQDescription nvarchar(100) Default '' NOT NULL" _
                                   & ")"
                ' The table comes first because every index statement below refers to BoQ, and
                ' SQLite rejects CREATE INDEX on a table that does not exist yet. RowID INTEGER
                ' PRIMARY KEY makes RowID the SQLite rowid, as in every table here: an insert that
                ' omits it gets the next integer, and it is unique without a separate index.
                cmd.ExecuteNonQuery()

                ' Unique over (ProgressStatementItBelongs, BOQHexIndex, BOQPosOnScreen). Example:
                ' two rows with ProgressStatementItBelongs 0, the same BOQHexIndex text and
                ' BOQPosOnScreen 5 collide, and the second insert fails with a constraint error.
                ' Changing any one of the three values lets it in. Creating this index on a table
                ' that already holds such duplicates also fails.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "HexKey ON BoQ (ProgressStatementItBelongs, BOQHexIndex, BOQPosOnScreen)"
                ' In SQLite, index names share one namespace with table names across the whole
                ' database, not per table. Any index name added to this method must therefore
                ' differ from every other table and index name created here.
                cmd.ExecuteNonQuery()

                ' ScreenKey holds the same three columns as HexKey, so it adds no new uniqueness
                ' rule. Its order lets a lookup that fixes ProgressStatementItBelongs and
                ' BOQPosOnScreen, without knowing BOQHexIndex, use a unique index.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "ScreenKey ON BoQ (ProgressStatementItBelongs, BOQPosOnScreen, BOQHexIndex)"
                cmd.ExecuteNonQuery()

                ' Non-unique, so many rows can share the same ProgressStatementItBelongs and
                ' BOQForcedMode pair. Queries filtering on both columns, or on the first alone,
                ' can use it.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "KeyOnForced ON BoQ (ProgressStatementItBelongs, BOQForcedMode)"
                cmd.ExecuteNonQuery()

                ' Same pattern for BOQByTotal. That column is declared boolean, a type name SQLite
                ' maps to numeric affinity, and its default is 0.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "KeyOnTotal ON BoQ (ProgressStatementItBelongs, BOQByTotal)"
                cmd.ExecuteNonQuery()

                ' Non-unique on (ProgressStatementItBelongs, BOQLinkedToParent, BOQPosOnScreen).
                ' Unlike HexKey, this allows repeated BOQLinkedToParent and position pairs within
                ' one progress statement.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "HexKey1 ON BoQ (ProgressStatementItBelongs, BOQLinkedToParent, BOQPosOnScreen)"
                cmd.ExecuteNonQuery()

                ' BOQGuid is not unique. This index and BOQGuidIdx2 speed up lookups, but several
                ' rows, even within one progress statement, may carry the same BOQGuid.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "BOQGuidIdx1 ON BoQ (ProgressStatementItBelongs, BOQGuid)"
                cmd.ExecuteNonQuery()

                ' The same two columns reversed, so a lookup by BOQGuid alone, across every
                ' ProgressStatementItBelongs value, can also use an index.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "BOQGuidIdx2 ON BoQ (BOQGuid, ProgressStatementItBelongs)"
                cmd.ExecuteNonQuery()

                ' Indexes BoQProgressPosOnScreen, a float column with default 0, within each
                ' progress statement. It is non-unique, so equal positions are accepted.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "BoQProgressIdx ON BoQ (ProgressStatementItBelongs, BoQProgressPosOnScreen)"
                cmd.ExecuteNonQuery()

                ' Reversed order again, for queries that constrain BoQProgressPosOnScreen without
                ' ProgressStatementItBelongs. This is the last BoQ statement, so an error in any
                ' earlier one leaves it unrun.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "BoQProgressIdx1 ON BoQ (BoQProgressPosOnScreen, ProgressStatementItBelongs)"
                cmd.ExecuteNonQuery()

            ' Stores one value per column identifier and BoQ row. UseWhat, NumericValues,
            ' TextValue and Anydocument sit side by side in the same row.
            Case "DataBoQFreeCols"
                ' IDInBoQ is a plain int64 column with no declared foreign key. The schema
                ' therefore does not check that it matches a BoQ row, and deleting a BoQ row
                ' leaves its rows here untouched. Anydocument has no NOT NULL, so it may be NULL,
                ' while the other value columns may not.
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "DataBoQFreeCols (RowID INTEGER PRIMARY KEY, " _
                                   & "ColumnID Nvarchar(100) DEFAULT '' NOT NULL, " _
                                   & "IDInBoQ int64 DEFAULT 0 NOT NULL, " _
                                   & "UseWhat integer DEFAULT 0 NOT NULL , " _
                                   & "NumericValues float DEFAULT 0 NOT NULL , " _
                                   & "TextValue nvarchar(1000) DEFAULT '' NOT NULL, " _
                                   & "Anydocument blob" _
                                   & ")"
                cmd.ExecuteNonQuery()

                ' Allows at most one row per (IDInBoQ, ColumnID). A second plain INSERT for the
                ' same pair fails, so writers must update the row or use INSERT OR REPLACE.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "BoQFreeColsIndex3 ON DataBoQFreeCols (IDInBoQ, ColumnID)"
                cmd.ExecuteNonQuery()

                ' The same uniqueness rule with ColumnID first, so lookups by ColumnID alone can
                ' use an index. If existing rows already duplicate a pair, the previous index
                ' creation throws and this one never runs.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "BoQFreeColsIndex4 ON DataBoQFreeCols (ColumnID, IDInBoQ)"
                cmd.ExecuteNonQuery()

            ' Minutes rows are identified within a progress statement by TaskIndex plus
            ' LineNumber. Every index below starts with ProgressStatementItBelongs.
            Case "Minutes"
                ' DataIsWrong and SellingDataIsWrong default to 1, so a row inserted without them
                ' starts flagged, while EmbeddedExcelNeedsCalc defaults to 0. ProgressLineNumber
                ' defaults to -1 rather than 0. EmbeddedExcel, EmbeddedWord and SetImage are blobs
                ' without NOT NULL, so they may be NULL.
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "Minutes (RowID INTEGER PRIMARY KEY, " _
                                   & "TaskIndex Nchar(24) DEFAULT '000000000000000000000000' NOT NULL, " _
                                   & "LineNumber integer DEFAULT 0 NOT NULL, " _
                                   & "ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL , " _
                                   & "ReferenceToInternalArticle nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "InternalArticleName nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "Description nvarchar(1000) DEFAULT '' NOT NULL , " _
                                   & "Unit nvarchar(25) DEFAULT '' NOT NULL , " _
                                   & "Quantity float DEFAULT 0 NOT NULL , " _
                                   & "QuantityInBase float DEFAULT 0 NOT NULL , " _
                                   & "QuantityInBaseOfOptions float DEFAULT 0 NOT NULL , " _
                                   & "QuantityInBaseFromHat float DEFAULT 0 NOT NULL , " _
                                   & "QuantityForSellingPrice float DEFAULT 0 NOT NULL , " _
                                   & "CostPerUnit float DEFAULT 0 NOT NULL , " _
                                   & "TotalCost float DEFAULT 0 NOT NULL , " _
                                   & "Manufacturer nvarchar(50) DEFAULT '' NOT NULL , " _
                                   & "Reference nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "Family nvarchar(50) DEFAULT '' NOT NULL , " _
                                   & "UserDefinedField nvarchar(50) DEFAULT '' NOT NULL , " _
                                   & "Supplier nvarchar(50) DEFAULT '' NOT NULL , " _
                                   & "ArticleDate float DEFAULT 2415020.5 NOT NULL , " _
                                   & "AlterDate float DEFAULT 2415020.5 NOT NULL , " _
                                   & "DatabasePath tinyint DEFAULT 0 NOT NULL , " _
                                   & "DatabaseSource nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "FreeField nvarchar(50) DEFAULT '' NOT NULL , " _
                                   & "CalculatedSellingPricePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "ForcedSellingPricePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "CurrencyOfForcedPrice Nchar(3) DEFAULT '' NOT NULL , " _
                                   & "TakeForcedSellingPrice tinyint DEFAULT 0 NOT NULL , " _
                                   & "LineSellingPricePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "LineSellingTotalPrice float DEFAULT 0 NOT NULL , " _
                                   & "EncodingFreeTextField Nchar(10) DEFAULT '' NOT NULL , " _
                                   & "EncodingFreeNumField float DEFAULT 0 NOT NULL , " _
                                   & "NewFreeTextField nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "DataIsWrong tinyint DEFAULT 1 NOT NULL , " _
                                   & "SellingDataIsWrong tinyint DEFAULT 1 NOT NULL , " _
                                   & "EmbeddedExcelNeedsCalc tinyint DEFAULT 0 NOT NULL , " _
                                   & "QuantityPerUnit float DEFAULT 0 NOT NULL , " _
                                   & "SetDepth tinyint DEFAULT 0 NOT NULL , " _
                                   & "IsGroupHeader tinyint DEFAULT 0 NOT NULL , " _
                                   & "LockedStatus int64 DEFAULT 0 NOT NULL , " _
                                   & "SetVisibility tinyint DEFAULT 0 NOT NULL , " _
                                   & "SetStatus Nchar(10) DEFAULT '' NOT NULL , " _
                                   & "TaskInGantt nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "TaskInWBS nvarchar(100) DEFAULT '' NOT NULL , " _
                                   & "IsSplittedIntoSeveralGantt tinyint DEFAULT 0 NOT NULL , " _
                                   & "FutureUse1 Nchar(10) DEFAULT '' NOT NULL , " _
                                   & "FutureUse2 Nchar(10) DEFAULT '' NOT NULL , " _
                                   & "FutureUse3 Int64 DEFAULT 0 NOT NULL , " _
                                   & "FutureUse4 Int64 DEFAULT 0 NOT NULL , " _
                                   & "FutureUse5 Float DEFAULT 0 NOT NULL , " _
                                   & "FutureUse6 Float DEFAULT 0 NOT NULL , " _
                                   & "GroupSellingPricePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "GroupSellingTotalPrice float DEFAULT 0 NOT NULL , " _
                                   & "RowType tinyint default 0 NOT NULL , " _
                                   & "EmbeddedExcel blob , " _
                                   & "EmbeddedWord blob , " _
                                   & "Guid nvarchar(40) DEFAULT '' NOT NULL , " _
                                   & "Gantt_SetStartDate float DEFAULT 2415020.5 NOT NULL , " _
                                   & "Gantt_SetDuration float DEFAULT 0 NOT NULL , " _
                                   & "SumGroupQuantities tinyint DEFAULT 0 NOT NULL , " _
                                   & "SetImage blob , " _
                                   & "WorkbookID nvarchar(40) DEFAULT '' NOT NULL , " _
                                   & "SumOfReferencesCore float DEFAULT 0 NOT NULL , " _
                                   & "SumOfReferencesAll float DEFAULT 0 NOT NULL , " _
                                   & "SYNCHRONIZEWHENUNIQUE tinyint DEFAULT 0 NOT NULL , " _
                                   & "SumForced float DEFAULT 0 NOT NULL , " _
                                   & "ProgressLineNumber float DEFAULT -1 NOT NULL" _
                                   & ")"
                ' SQLite does not enforce declared lengths such as nvarchar(1000) or Nchar(10).
                ' Any type name containing CHAR gives the column text affinity, and longer values
                ' are stored in full, so these sizes impose no limit at the database level.
                cmd.ExecuteNonQuery()

                ' Unique per (ProgressStatementItBelongs, TaskIndex, LineNumber). Example: rows
                ' (0, T, 3) and (1, T, 3) coexist because they belong to different progress
                ' statements, but a second (0, T, 3) is rejected.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "MINIndexOnTaskAndLine ON Minutes (ProgressStatementItBelongs, TaskIndex, LineNumber)"
                cmd.ExecuteNonQuery()

                ' Same uniqueness rule as the previous index. Its column order lets a query that
                ' fixes the progress statement and LineNumber, without TaskIndex, use a unique
                ' index.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "MINIndexOnLineAndTask ON Minutes (ProgressStatementItBelongs, LineNumber, TaskIndex)"
                cmd.ExecuteNonQuery()

                ' Non-unique and led by ReferenceToInternalArticle within a progress statement.
                ' TaskIndex and LineNumber follow, so rows found by reference can be read from the
                ' index in task and line order.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "MINIndexOnInternalArticle ON Minutes (ProgressStatementItBelongs, ReferenceToInternalArticle, TaskIndex, LineNumber)"
                cmd.ExecuteNonQuery()

                ' Led by DataIsWrong after the progress statement, so rows still carrying the
                ' default flag of 1 can be found without scanning the whole table. LineNumber and
                ' then TaskIndex follow.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "MINIndexOnWrong ON Minutes (ProgressStatementItBelongs, DataIsWrong, LineNumber, TaskIndex)"
                cmd.ExecuteNonQuery()

                ' Has only two columns, unlike MINIndexOnWrong, so lookups on the selling flag get
                ' no line or task ordering from this index.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "MINIndexOnSellingWrong ON Minutes (ProgressStatementItBelongs, SellingDataIsWrong)"
                cmd.ExecuteNonQuery()

                ' Non-unique on TaskInGantt, so many lines may carry the same TaskInGantt value.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "MINIndexOnGantt ON Minutes (ProgressStatementItBelongs, TaskInGantt)"
                cmd.ExecuteNonQuery()

                ' Same shape as MINIndexOnWrong, but on EmbeddedExcelNeedsCalc, whose default is
                ' 0.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "MINIndexOnEmbedded ON Minutes (ProgressStatementItBelongs, EmbeddedExcelNeedsCalc, LineNumber, TaskIndex)"
                cmd.ExecuteNonQuery()

                ' Non-unique on Reference. Reference is a different column from
                ' ReferenceToInternalArticle, which has its own index above.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "MINIndexOnReference ON Minutes (ProgressStatementItBelongs, Reference)"
                cmd.ExecuteNonQuery()

                ' Guid is not unique in Minutes, and this index allows repeats within one progress
                ' statement.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "GuidIdx ON Minutes (ProgressStatementItBelongs, Guid)"
                cmd.ExecuteNonQuery()

            ' A side table with at most one row per SetOfFields and IDInMinutes pair, so one
            ' Minutes line can carry several independent sets. DataMinutesWF and DataMinutesPL
            ' below use the same keying.
            Case "DataMinutesMT"
                ' CoefficientMT defaults to 1 rather than 0. MaterialDataIsWrong and
                ' MaterialSellingDataIsWrong also default to 1, so a row inserted with only its
                ' key starts flagged. As with the other side tables, IDInMinutes has no declared
                ' foreign key.
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "DataMinutesMT (RowID INTEGER PRIMARY KEY, " _
                                   & "SetOfFields Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "IDInMinutes int64 DEFAULT 0 NOT NULL, " _
                                   & "CostPerUnitMT float DEFAULT 0 NOT NULL , " _
                                   & "CurrencyMT Nchar(3) DEFAULT '' NOT NULL , " _
                                   & "MaterialKindID Nchar(15) DEFAULT '' NOT NULL , " _
                                   & "Rebate float DEFAULT 0 NOT NULL , " _
                                   & "RebateCode nvarchar(25) DEFAULT '' NOT NULL , " _
                                   & "CoefficientMT float DEFAULT 1 NOT NULL , " _
                                   & "RealCostPerUnitMT float DEFAULT 0 NOT NULL , " _
                                   & "TotalMaterial float DEFAULT 0 NOT NULL , " _
                                   & "CalculatedSellingPricePerUnitMT float DEFAULT 0 NOT NULL , " _
                                   & "ForcedSellingPricePerUnitMT float DEFAULT 0 NOT NULL , " _
                                   & "CurrencyOfForcedPriceMT Nchar(3) DEFAULT '' NOT NULL , " _
                                   & "TakeForcedSellingPriceMT tinyint DEFAULT 0 NOT NULL , " _
                                   & "RealSellingPricePerUnitMT float DEFAULT 0 NOT NULL , " _
                                   & "TotalSellingPriceMT float DEFAULT 0 NOT NULL , " _
                                   & "MaterialDataIsWrong tinyint DEFAULT 1 NOT NULL , " _
                                   & "MaterialSellingDataIsWrong tinyint DEFAULT 1 NOT NULL , " _
                                   & "PublicCost float DEFAULT 0 NOT NULL , " _
                                   & "CostAfterRebate float DEFAULT 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                ' Unique on (SetOfFields, IDInMinutes), so inserting the same pair twice fails.
                ' MTIndex2 repeats the rule reversed, so lookups by IDInMinutes alone also hit a
                ' unique index.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "MTIndex ON DataMinutesMT (SetOfFields, IDInMinutes)"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "MTIndex2 ON DataMinutesMT (IDInMinutes, SetOfFields)"
                cmd.ExecuteNonQuery()

                ' Non-unique single-column indexes on CurrencyMT and, next, MaterialKindID, for
                ' lookups across all minute lines.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "MTIndexOnCurrency ON DataMinutesMT (CurrencyMT)"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "MTIndexOnMaterial ON DataMinutesMT (MaterialKindID)"
                cmd.ExecuteNonQuery()

            ' Same keying as DataMinutesMT, with different value columns. CoefficientWF,
            ' SellingCoefficientWF and CurrencyRateOfForcedPriceWF all default to 1, and both
            ' WorkforceDataIsWrong flags also default to 1.
            Case "DataMinutesWF"
                ' Here the closing parenthesis sits inside the GrossTime fragment instead of on
                ' its own line. A new column must be inserted before that fragment, or its text
                ' will fall after the closing parenthesis and the statement will fail.
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "DataMinutesWF (RowID INTEGER PRIMARY KEY, " _
                                   & "SetOfFields Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "IDInMinutes int64 DEFAULT 0 NOT NULL, " _
                                   & "TimePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "TimeKindID Nchar(15) DEFAULT '' NOT NULL , " _
                                   & "CoefficientWF float DEFAULT 1 NOT NULL , " _
                                   & "RealTimePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "TotalTime float DEFAULT 0 NOT NULL , " _
                                   & "CostForTimePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "TotalCostForTime float DEFAULT 0 NOT NULL , " _
                                   & "SellingCoefficientWF float DEFAULT 1 NOT NULL , " _
                                   & "CalculatedSellingPricePerUnitWF float DEFAULT 0 NOT NULL , " _
                                   & "ForcedSellingPricePerUnitWF float DEFAULT 0 NOT NULL , " _
                                   & "CurrencyOfForcedPriceWF Nchar(3) DEFAULT '' NOT NULL , " _
                                   & "CurrencyRateOfForcedPriceWF float DEFAULT 1 NOT NULL , " _
                                   & "TakeForcedSellingPriceWF tinyint DEFAULT 0 NOT NULL , " _
                                   & "RealSellingPricePerUnitWF float DEFAULT 0 NOT NULL , " _
                                   & "TotalSellingPriceWF float DEFAULT 0 NOT NULL , " _
                                   & "WorkforceDataIsWrong tinyint DEFAULT 1 NOT NULL , " _
                                   & "WorkforceSellingDataIsWrong tinyint DEFAULT 1 NOT NULL , " _
                                   & "GrossTime float DEFAULT 0 NOT NULL)"

                cmd.ExecuteNonQuery()

                ' Unique (SetOfFields, IDInMinutes) pair in both column orders, as for the MT
                ' table.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "WFIndex ON DataMinutesWF (SetOfFields, IDInMinutes)"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "WFIndex2 ON DataMinutesWF (IDInMinutes, SetOfFields)"
                cmd.ExecuteNonQuery()

                ' Non-unique lookup on TimeKindID across all minute lines.
                cmd.CommandText = "CREATE INDEX" & ifNotExists _
                                   & "WFIndexOnTimeKind ON DataMinutesWF (TimeKindID)"
                cmd.ExecuteNonQuery()


            ' Holds per-column values for a Minutes line, at most one row per (IDInMinutes,
            ' ColumnId). Unlike the MT, WF and PL tables, it has no SetOfFields column.
            Case "DataMinutesExtended"


                ' NumericValues has a default but no NOT NULL, so an explicit NULL is stored,
                ' unlike the matching column in DataBoQFreeCols. This table also has no UseWhat
                ' column.
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "DataMinutesExtended (RowID INTEGER PRIMARY KEY, " _
                                   & "ColumnId Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "IDInMinutes int64 DEFAULT 0 NOT NULL, " _
                                   & "NumericValues float DEFAULT 0, " _
                                   & "TextValue nvarchar(1000) DEFAULT '' NOT NULL, " _
                                   & "Anydocument blob)"
                cmd.ExecuteNonQuery()

                ' The only index here, with IDInMinutes first, so lookups by ColumnId alone cannot
                ' use it.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "EXTIndexOnExtended ON DataMinutesExtended (IDInMinutes, ColumnId)"
                cmd.ExecuteNonQuery()

            ' Same keying as MT and WF. Here PlannerDataIsWrong defaults to 0, whereas the data
            ' flags of the MT and WF tables default to 1.
            Case "DataMinutesPL"


                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "DataMinutesPL (RowID INTEGER PRIMARY KEY, " _
                                   & "SetOfFields Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "IDInMinutes int64 DEFAULT 0 NOT NULL, " _
                                   & "PlannerKindID Nchar(15) DEFAULT '' NOT NULL , " _
                                   & "Instruction float DEFAULT 0 NOT NULL , " _
                                   & "Curve nvarchar(25) DEFAULT '' NOT NULL , " _
                                   & "StartPeriod float DEFAULT 0 NOT NULL , " _
                                   & "Duration float DEFAULT 0 NOT NULL , " _
                                   & "CurrencyPL Nchar(3) DEFAULT '' NOT NULL , " _
                                   & "TotalTimePL float DEFAULT 0 NOT NULL , " _
                                   & "TotalCostPL float DEFAULT 0 NOT NULL , " _
                                   & "TotalTimePerUnit float DEFAULT 0 NOT NULL , " _
                                   & "TotalCostPerUnit float DEFAULT 0 NOT NULL , " _
                                   & "TotalCostPerUnitEstCur float DEFAULT 0 NOT NULL , " _
                                   & "CostPerUnitPL float DEFAULT 0 NOT NULL , " _
                                   & "PlannerDataIsWrong tinyint DEFAULT 0 NOT NULL , " _
                                   & "TotalQuantityPerUnit float DEFAULT 0 NOT NULL , " _
                                   & "TotalQuantity float DEFAULT 0 NOT NULL , " _
                                   & "NoEscalation tinyint DEFAULT 0 NOT NULL" _
                                   & ")"

                cmd.ExecuteNonQuery()

                ' Unique (SetOfFields, IDInMinutes) pair in both column orders, as for the MT and
                ' WF tables.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "PLIndex ON DataMinutesPL (SetOfFields, IDInMinutes)"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "PLIndex2 ON DataMinutesPL (IDInMinutes, SetOfFields)"
                cmd.ExecuteNonQuery()

            ' Stores positioned numeric values under an IDInMinutes and ColumnId. SetOfFields is a
            ' column here but takes no part in either unique index.
            Case "DataMinutesPLDetail"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "DataMinutesPLDetail (RowID INTEGER PRIMARY KEY, " _
                                   & "SetOfFields Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "ColumnId Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "IDInMinutes int64 DEFAULT 0 NOT NULL, " _
                                   & "Position integer DEFAULT 0 NOT NULL , " _
                                   & "Value float DEFAULT 0 NOT NULL " _
                                   & ")"
                cmd.ExecuteNonQuery()

                ' Uniqueness covers only (ColumnId, Position, IDInMinutes), so two rows that
                ' differ only in SetOfFields conflict. Example: (C, 2, 7) with SetOfFields A and
                ' (C, 2, 7) with SetOfFields B cannot both exist.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "PL2Index ON DataMinutesPLDetail (ColumnId, Position, IDInMinutes)"
                cmd.ExecuteNonQuery()

                ' The same triple with IDInMinutes first, so all positions for one minute line and
                ' column can be read from the index in Position order.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "PL2Index2 ON DataMinutesPLDetail (IDInMinutes, ColumnId, Position)"
                cmd.ExecuteNonQuery()

            ' Links a Minutes line to Gantt keys. Percent defaults to 100 rather than 0.
            Case "DataMinutesGantt"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "DataMinutesGantt (RowID INTEGER PRIMARY KEY, " _
                                   & "IDInMinutes int64 DEFAULT 0 NOT NULL, " _
                                   & "KeyInGantt Nvarchar(100) DEFAULT '' NOT NULL, " _
                                   & "TextInGantt Nvarchar(1000) DEFAULT '' NOT NULL, " _
                                   & "Percent float DEFAULT 100 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                ' At most one row per (IDInMinutes, KeyInGantt). GanttIndex2 holds the same pair
                ' reversed, for lookups by KeyInGantt alone.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "GanttIndex1 ON DataMinutesGantt (IDInMinutes, KeyInGantt)"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "GanttIndex2 ON DataMinutesGantt (KeyInGantt, IDInMinutes )"
                cmd.ExecuteNonQuery()

            ' At most one row per variable name within each progress statement. Each row carries
            ' both a StringValue and a DoubleValue, with Type and Access stored alongside them as
            ' int64.
            Case "GlobalVars"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "GlobalVars (RowID INTEGER PRIMARY KEY, " _
                                   & "VarName Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL , " _
                                   & "Type int64 DEFAULT 0 NOT NULL, " _
                                   & "StringValue nvarchar(1000) DEFAULT '' NOT NULL, " _
                                   & "DoubleValue float DEFAULT 0 NOT NULL, " _
                                   & "Access int64 DEFAULT 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                ' A second insert with the same VarName in the same progress statement fails. The
                ' same VarName under a different ProgressStatementItBelongs is accepted.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "GlobalVarsIdx ON GlobalVars (ProgressStatementItBelongs, VarName)"
                cmd.ExecuteNonQuery()

            ' Scoped by IDInWBS instead of by progress statement, and has no Access column.
            Case "LocalVars"


                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "LocalVars (RowID INTEGER PRIMARY KEY, " _
                                   & "IDInWBS int64 DEFAULT 0 NOT NULL, " _
                                   & "VarName Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "Type int64 DEFAULT 0 NOT NULL, " _
                                   & "StringValue nvarchar(1000) DEFAULT '' NOT NULL, " _
                                   & "DoubleValue float DEFAULT 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                ' Unique per (IDInWBS, VarName), so each IDInWBS value holds at most one row per
                ' name.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "LocalVarsIdx ON LocalVars (IDInWBS, VarName)"
                cmd.ExecuteNonQuery()

            ' Keyed by HexIndexOfVariableTask, GuidOfWorkbookTask and VarName.
            ' HexIndexOfWorkbookTask, WrittenFrom and the value columns sit outside the key.
            Case "LocalVarsFromWorkbooks"


                ' Type is declared int32 here but int64 in GlobalVars and LocalVars. Both type
                ' names contain INT, so SQLite gives each column integer affinity and stores their
                ' values the same way.
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "LocalVarsFromWorkbooks (RowID INTEGER PRIMARY KEY, " _
                                   & "HexIndexOfVariableTask Nchar(24) DEFAULT '000000000000000000000000' NOT NULL, " _
                                   & "GuidOfWorkbookTask nvarchar(40) DEFAULT '' NOT NULL, " _
                                   & "HexIndexOfWorkbookTask Nchar(24) DEFAULT '000000000000000000000000' NOT NULL, " _
                                   & "VarName nvarchar(80) DEFAULT '' NOT NULL, " _
                                   & "WrittenFrom Nchar(200) DEFAULT '' NOT NULL, " _
                                   & "Type int32 DEFAULT 0 NOT NULL, " _
                                   & "StringValue nvarchar(1000) DEFAULT '' NOT NULL, " _
                                   & "DoubleValue float DEFAULT 0 NOT NULL, " _
                                   & "FlagForOperations DEFAULT 0 NOT NULL)"
                cmd.ExecuteNonQuery()

                ' Example: the same VarName under one HexIndexOfVariableTask but two different
                ' GuidOfWorkbookTask values gives two rows. Repeating all three values fails even
                ' when HexIndexOfWorkbookTask differs.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "LocalVarsFromWorkbookIdx ON LocalVarsFromWorkbooks (HexIndexOfVariableTask, GuidOfWorkbookTask, VarName)"
                cmd.ExecuteNonQuery()

            ' UserName and UpperUserName are separate columns, and only UpperUserName is unique.
            ' Whatever inserts rows must therefore fill UpperUserName: rows that leave it at its
            ' default all share one value, and only the first of them can be inserted.
            Case "UserNames"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "UserNames (RowID INTEGER PRIMARY KEY, " _
                                   & "UserName Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "UserPath Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "LastMerged float DEFAULT 2415020.5 NOT NULL, " _
                                   & "LastShared float DEFAULT 2415020.5 NOT NULL, " _
                                   & "Transparency Integer DEFAULT 0 NOT NULL, " _
                                   & "Protected Integer DEFAULT 0 NOT NULL, " _
                                   & "UpperUserName Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "MergingVersion Nchar(5) DEFAULT '' NOT NULL" _
                                   & ")"

                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists & "UserNamesIdx ON UserNames (UpperUserName)"
                cmd.ExecuteNonQuery()

            ' Two separate unique indexes: VersionID is unique on its own, and ProgressStatement
            ' is unique on its own. Each progress statement number therefore maps to at most one
            ' Versions row, and each VersionID to one row.
            Case "Versions"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "Versions (RowID INTEGER PRIMARY KEY, " _
                                   & "VersionID Nchar(10) DEFAULT '' NOT NULL, " _
                                   & "CreationDate float DEFAULT 2415020.5 NOT NULL, " _
                                   & "Type integer default 0 NOT NULL, " _
                                   & "Comment nvarchar(40) default '' NOT NULL, " _
                                   & "Comment2 nvarchar(40) default '' NOT NULL, " _
                                   & "ValidationName nvarchar(40) default '' NOT NULL, " _
                                   & "ValidationDate float DEFAULT 2415020.5 NOT NULL, " _
                                   & "CreatedWithVersion integer DEFAULT 0 NOT NULL, " _
                                   & "ProgressStatement Integer DEFAULT 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                ' Rows inserted without VersionID or ProgressStatement take the column defaults,
                ' so a second such row violates both indexes.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists & "VersionsIdx1 ON Versions (VersionID)"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists & "VersionsIdx2 ON Versions (ProgressStatement)"
                cmd.ExecuteNonQuery()

            ' At most one row per (ProgressStatement, Guid, ColumnDefiner).
            Case "VersionWBSInfo"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                & "VersionWBSInfo (RowID INTEGER PRIMARY KEY, " _
                                & "ProgressStatement Integer DEFAULT 0 NOT NULL, " _
                                & "Guid nvarchar(40) DEFAULT '' NOT NULL , " _
                                & "ColumnDefiner nvarchar(40) DEFAULT '' NOT NULL , " _
                                & "WBSValue DEFAULT '' Not NULL" _
                                & ")"
                cmd.ExecuteNonQuery()

                ' ProgressStatement here is Integer, while BoQ and Minutes use a tinyint
                ' ProgressStatementItBelongs. SQLite gives both integer affinity, so their values
                ' compare equal across tables.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists & "VersionsWBS1 ON VersionWBSInfo (ProgressStatement, Guid, ColumnDefiner)"
                cmd.ExecuteNonQuery()

            ' No index is created, so only RowID is unique. The same UserName and Guid pair can be
            ' stored many times, and lookups by either column scan the table.
            Case "SharedGuids"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "SharedGuids (RowID INTEGER PRIMARY KEY, " _
                                   & "UserName Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "Guid nvarchar(40) default '' NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

            ' Records name, value and column data per Minutes line, at most one row per
            ' (IDInMinutes, VarName).
            Case "VarsUsage"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "VarsUsage (RowID INTEGER PRIMARY KEY, " _
                                   & "VarName Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "IDInMinutes int64 DEFAULT 0 NOT NULL, " _
                                   & "StringValue nvarchar(80) DEFAULT '' NOT NULL, " _
                                   & "DoubleValue float DEFAULT 0 NOT NULL, " _
                                   & "ColumnID nvarchar(80) DEFAULT '' NOT NULL, " _
                                   & "WbookID nvarchar(80) DEFAULT '' NOT NULL, " _
                                   & "Type integer DEFAULT '' NOT NULL " _
                                   & ")"
                cmd.ExecuteNonQuery()

                ' Unique with IDInMinutes first, so a lookup by VarName alone cannot use this
                ' index.
                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "VarsUsageIdx ON VarsUsage (IDInMinutes,VarName)"
                cmd.ExecuteNonQuery()

            ' At most one row per (ProgressStatementItBelongs, ID). BinaryData has no NOT NULL and
            ' may be NULL, while FileName may not.
            Case "Environ"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "Environ (RowID INTEGER PRIMARY KEY, " _
                                   & "ID Nchar(40) DEFAULT '' NOT NULL , " _
                                   & "ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL , " _
                                   & "FileName nvarchar(80) DEFAULT '' NOT NULL , " _
                                   & "BinaryData blob" _
                                   & ")"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "IndexOnID ON Environ (ProgressStatementItBelongs, ID)"
                cmd.ExecuteNonQuery()

            ' At most one row per (Profile, OptionLabel). Each option has both a numeric slot and
            ' a text slot.
            Case "GlobalOptions"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "GlobalOptions (RowID INTEGER PRIMARY KEY, " _
                                   & "Profile Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "OptionLabel Nchar(40) DEFAULT '' NOT NULL , " _
                                   & "OptionNumber float DEFAULT 0 NOT NULL , " _
                                   & "OptionText nvarchar(4000) DEFAULT '' NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "OptionsKey ON GlobalOptions (Profile, OptionLabel)"
                cmd.ExecuteNonQuery()

            ' NumericId is the only unique column, and Mnemonic is not indexed.
            ' BreakdownMasterNumericId defaults to -1 rather than 0.
            Case "WbsFieldsDefinition"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "WbsFieldsDefinition (RowID INTEGER PRIMARY KEY, " _
                                   & "NumericId integer DEFAULT 0 NOT NULL, " _
                                   & "Mnemonic Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "FieldName nvarchar(2000) DEFAULT '' NOT NULL , " _
                                   & "SubHeader nvarchar(2000) DEFAULT '' NOT NULL , " _
                                   & "Formula nvarchar(2000) DEFAULT '' NOT NULL , " _
                                   & "HasFormula integer DEFAULT 0 NOT NULL , " _
                                   & "ReturnValueToQuantityEstimate integer DEFAULT 0 NOT NULL , " _
                                   & "ReturnValueToQuantityProgress integer DEFAULT 0 NOT NULL , " _
                                   & "HideInEstimate integer DEFAULT 0 NOT NULL , " _
                                   & "HideInProgress integer DEFAULT 0 NOT NULL , " _
                                   & "FieldKind integer DEFAULT 0 NOT NULL , " _
                                   & "AllowEntry integer DEFAULT 0 NOT NULL , " _
                                   & "AllowDisplay integer DEFAULT 0 NOT NULL , " _
                                   & "Comment nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "DataType integer DEFAULT 0 NOT NULL , " _
                                   & "ProgressField Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "ProgressLevel integer DEFAULT 0 NOT NULL , " _
                                   & "ConditionalFormat nvarchar(2000) DEFAULT '' NOT NULL , " _
                                   & "ShowInTotals integer DEFAULT 0 NOT NULL, " _
                                   & "BreakdownMasterNumericId integer DEFAULT -1 NOT NULL, " _
                                   & "BreakdownMainField Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "BreakdownMainUseUnit integer DEFAULT 0 NOT NULL, " _
                                   & "BreakdownMainShowTotals integer DEFAULT 0 NOT NULL, " _
                                   & "BreakdownByField Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "BreakdownByValue nvarchar(2000) DEFAULT '' NOT NULL , " _
                                   & "BreakdownByShowMultipleFields integer DEFAULT 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "WbsFieldsDefinitionIndex ON WbsFieldsDefinition (NumericId)"
                cmd.ExecuteNonQuery()

            ' Unique per (User, FieldNumericId, AffectedColumnSection). ColumnPosition is outside
            ' the key, so two fields can hold the same position. Hidden defaults to 1.
            Case "WbsFieldsFormatting"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "WbsFieldsFormatting (RowID INTEGER PRIMARY KEY, " _
                                   & "User Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "FieldNumericId integer DEFAULT 0 NOT NULL, " _
                                   & "AffectedColumnSection integer DEFAULT 0 NOT NULL, " _
                                   & "ColumnPosition integer DEFAULT 0 NOT NULL, " _
                                   & "NumberFormat nvarchar(50) DEFAULT '' NOT NULL , " _
                                   & "HAlign integer DEFAULT 0 NOT NULL , " _
                                   & "VAlign integer DEFAULT 0 NOT NULL , " _
                                   & "Width integer DEFAULT 0 NOT NULL , " _
                                   & "BackColor integer DEFAULT 0 NOT NULL , " _
                                   & "ForeColor integer DEFAULT 0 NOT NULL , " _
                                   & "PatternColor integer DEFAULT 0 NOT NULL , " _
                                   & "PatternStyle integer DEFAULT 0 NOT NULL , " _
                                   & "TextWrap integer DEFAULT 0 NOT NULL , " _
                                   & "ShrinkToFit integer DEFAULT 0 NOT NULL , " _
                                   & "MergeCells integer DEFAULT 0 NOT NULL , " _
                                   & "Orientation integer DEFAULT 0 NOT NULL , " _
                                   & "FontStyles integer DEFAULT 0 NOT NULL , " _
                                   & "FontSize integer DEFAULT 0 NOT NULL , " _
                                   & "FontName nvarchar(30) DEFAULT '' NOT NULL , " _
                                   & "FontUnderlineStyle integer DEFAULT 0 NOT NULL , " _
                                   & "Hidden integer DEFAULT 1 NOT NULL , " _
                                   & "Collapsed integer DEFAULT 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "WbsFieldsFormattingIndex ON WbsFieldsFormatting (User, FieldNumericId, AffectedColumnSection)"
                cmd.ExecuteNonQuery()

            ' ColumnId is the only unique column, and HardColumnName, ReplacementColumnId and
            ' MinMaxID are not indexed. ReplaceWhenUpdating, NrOfPositions, Allowed and
            ' AllowFormat default to 1, while every other integer column defaults to 0.
            Case "MinColsDefinition"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "MinColsDefinition (RowID INTEGER PRIMARY KEY, " _
                                   & "HardColumnName Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "ColumnId Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "FromWhichTable integer DEFAULT 0 NOT NULL , " _
                                   & "SetOfFields Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "SetOfFieldName nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "FieldBehavior Nchar(25) DEFAULT '' NOT NULL , " _
                                   & "UseWhat integer DEFAULT 0 NOT NULL , " _
                                   & "ForNomsInsteadOfMins integer DEFAULT 0 NOT NULL , " _
                                   & "DontTakeWhileSortingNoms integer DEFAULT 0 NOT NULL , " _
                                   & "SharedField integer DEFAULT 0 NOT NULL , " _
                                   & "ShownFieldName nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "ParentName nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "ColumnXLFormula nvarchar(2000) DEFAULT '' NOT NULL , " _
                                   & "ReplacementColumnId Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "FormulaOnGroups nvarchar(2000) DEFAULT '' NOT NULL , " _
                                   & "DefaultValueTextField nvarchar(50) DEFAULT '' NOT NULL , " _
                                   & "DefaultValueNumericField float DEFAULT 0 NOT NULL , " _
                                   & "ShowDefaultValue integer DEFAULT 0 NOT NULL , " _
                                   & "TakeHostingRow integer DEFAULT 0 NOT NULL , " _
                                   & "ReplaceWhenUpdating integer DEFAULT 1 NOT NULL , " _
                                   & "IsPartOfCostPerUnit integer DEFAULT 0 NOT NULL , " _
                                   & "IsPartOfSellingPricePerUnit integer DEFAULT 0 NOT NULL , " _
                                   & "HideInEstimate integer DEFAULT 0 NOT NULL , " _
                                   & "HideInProgress integer DEFAULT 0 NOT NULL , " _
                                   & "ListBox integer DEFAULT 0 NOT NULL , " _
                                   & "ListBoxData nvarchar(5000) DEFAULT '' NOT NULL , " _
                                   & "FieldFormat integer DEFAULT 0 NOT NULL , " _
                                   & "FieldSize integer DEFAULT 0 NOT NULL , " _
                                   & "ForArticles integer DEFAULT 0 NOT NULL , " _
                                   & "ReservedForSystem integer DEFAULT 0 NOT NULL , " _
                                   & "SumGroupsKind integer DEFAULT 0 NOT NULL , " _
                                   & "NrOfPositions integer DEFAULT 1 NOT NULL , " _
                                   & "AllowEntry integer DEFAULT 0 NOT NULL , " _
                                   & "Allowed integer DEFAULT 1 NOT NULL , " _
                                   & "AllowFormat integer DEFAULT 1 NOT NULL , " _
                                   & "UniqueField integer DEFAULT 0 NOT NULL , " _
                                   & "Comment nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "ProgressField Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "ProgressLevel integer DEFAULT 0 NOT NULL , " _
                                   & "ConditionalFormat nvarchar(2000) DEFAULT '' NOT NULL , " _
                                   & "MinMaxID Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "TreeStructure Integer DEFAULT 0 NOT NULL , " _
                                   & "HideInDatabaseOfEstimate integer DEFAULT 0 NOT NULL , " _
                                   & "HideInOverheadMinute integer DEFAULT 0 NOT NULL , " _
                                   & "HideInCore integer DEFAULT 0 NOT NULL" _
                                   & ")"

                ' ListBoxData is declared nvarchar(5000), but as elsewhere in this method SQLite
                ' does not enforce the length.
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "KeyColsDefinition ON MinColsDefinition (ColumnId)"
                cmd.ExecuteNonQuery()

            ' Unique per (User, ViewedWhere, ColumnId), with PositionOfField outside the key.
            ' Visible defaults to 1, whereas Visible in UserProfileCols defaults to 0.
            Case "MinColsFormatting"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "MinColsFormatting (RowID INTEGER PRIMARY KEY, " _
                                   & "ViewedWhere integer DEFAULT 0 NOT NULL , " _
                                   & "User Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "ColumnId Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "PositionOfField integer DEFAULT 0 NOT NULL, " _
                                   & "NumberFormat nvarchar(50) DEFAULT '' NOT NULL , " _
                                   & "HAlign integer DEFAULT 0 NOT NULL , " _
                                   & "VAlign integer DEFAULT 0 NOT NULL , " _
                                   & "Width integer DEFAULT 0 NOT NULL , " _
                                   & "BackColor integer DEFAULT 0 NOT NULL , " _
                                   & "ForeColor integer DEFAULT 0 NOT NULL , " _
                                   & "DoNotWordWrap integer DEFAULT 0 NOT NULL , " _
                                   & "FontShape integer DEFAULT 0 NOT NULL , " _
                                   & "FontSize integer DEFAULT 0 NOT NULL , " _
                                   & "FontName nvarchar(30) DEFAULT '' NOT NULL , " _
                                   & "Visible integer DEFAULT 1 NOT NULL , " _
                                   & "Collapsed integer DEFAULT 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "KeyDefinitions ON MinColsFormatting (User, ViewedWhere, ColumnId)"
                cmd.ExecuteNonQuery()

            ' At most one row per SetOfFields. MainPeriod and SubPeriod default to 6, and
            ' UnitOfTheList defaults to 3.
            Case "SetOfFieldInfo"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "SetOfFieldInfo (RowID INTEGER PRIMARY KEY, " _
                                   & "SetOfFields Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "SetOfFieldName nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "StartDate float DEFAULT 2415020.5 NOT NULL , " _
                                   & "DataType integer DEFAULT 0 NOT NULL , " _
                                   & "MainPeriod integer DEFAULT 6 NOT NULL , " _
                                   & "SubPeriod integer DEFAULT 6 NOT NULL , " _
                                   & "Curves integer DEFAULT 0 NOT NULL , " _
                                   & "StartDateFollowsPlanner integer DEFAULT 0 NOT NULL , " _
                                   & "TimeFrameFollowsPlanner integer DEFAULT 0 NOT NULL , " _
                                   & "Periods integer DEFAULT 0 NOT NULL , " _
                                   & "Show integer DEFAULT 0 NOT NULL , " _
                                   & "UnitOfTheList integer Default 3 Not Null , " _
                                   & "DefaultCurve nvarchar(50) DEFAULT '' NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()


                cmd.CommandText = "CREATE UNIQUE INDEX" & ifNotExists _
                                   & "SetOfFieldInfoIdx ON SetOfFieldInfo (SetOfFields)"
                cmd.ExecuteNonQuery()

            ' No index and no uniqueness beyond RowID, so duplicate profile, level and column rows
            ' are accepted.
            Case "UserProfileCols"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "UserProfileCols (RowID INTEGER PRIMARY KEY, " _
                                   & "ProfileId Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "Level integer DEFAULT 0 NOT NULL , " _
                                   & "TabID Nchar(2) DEFAULT '' NOT NULL , " _
                                   & "SheetId1 Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "SheetId2 Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "SheetId3 Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "ColumnId1 Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "ColumnId2 Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "ColumnId3 Nchar(80) DEFAULT '' NOT NULL, " _
                                   & "Visible integer DEFAULT 0 NOT NULL , " _
                                   & "Editable integer DEFAULT 0 NOT NULL , " _
                                   & "Formatting integer DEFAULT 0 NOT NULL , " _
                                   & "RowHandling integer DEFAULT 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

            ' No index is created, so ProfileId is not unique at the database level. Most integer
            ' columns default to 0, but ProjectData, TruePlanning, Macros, StorePassword and
            ' EditAnalyticalReportsAndDataSources default to 1.
            Case "UserProfileNames"

                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "UserProfileNames (RowID INTEGER PRIMARY KEY, " _
                                   & "ProfileId Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "FullName nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "Password nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "NTGroup nvarchar(150) DEFAULT '' NOT NULL , " _
                                   & "Model integer DEFAULT 0 NOT NULL , " _
                                   & "Breakdown integer DEFAULT 0 NOT NULL , " _
                                   & "Links integer DEFAULT 0 NOT NULL , " _
                                   & "Numbering integer DEFAULT 0 NOT NULL , " _
                                   & "Prefix integer DEFAULT 0 NOT NULL , " _
                                   & "Scenarios integer DEFAULT 0 NOT NULL , " _
                                   & "Sharing integer DEFAULT 0 NOT NULL , " _
                                   & "TechDoc integer DEFAULT 0 NOT NULL , " _
                                   & "TechDocEditing integer DEFAULT 0 NOT NULL , " _
                                   & "GlobalVars integer DEFAULT 0 NOT NULL , " _
                                   & "ForcedSellingWBS integer DEFAULT 0 NOT NULL , " _
                                   & "ForcedSellingMinutes integer DEFAULT 0 NOT NULL , " _
                                   & "Permissions integer DEFAULT 0 NOT NULL , " _
                                   & "SetAsOption integer DEFAULT 0 NOT NULL , " _
                                   & "SetByTotal integer DEFAULT 0 NOT NULL , " _
                                   & "ProjectData integer DEFAULT 1 NOT NULL , " _
                                   & "TruePlanning integer DEFAULT 1 NOT NULL , " _
                                   & "Macros integer DEFAULT 1 NOT NULL , " _
                                   & "ExportOverhead integer DEFAULT 0 NOT NULL , " _
                                   & "Roundings integer DEFAULT 0 NOT NULL , " _
                                   & "DbaseSettings integer DEFAULT 0 NOT NULL , " _
                                   & "EditingOptions integer DEFAULT 0 NOT NULL , " _
                                   & "DisplayOptions integer DEFAULT 0 NOT NULL , " _
                                   & "VAT integer DEFAULT 0 NOT NULL , " _
                                   & "Curves integer DEFAULT 0 NOT NULL , " _
                                   & "PageSettings integer DEFAULT 0 NOT NULL , " _
                                   & "ImportOverheadSheets integer DEFAULT 0 NOT NULL , " _
                                   & "StorePassword integer DEFAULT 1 NOT NULL , " _
                                   & "EditAnalyticalReportsAndDataSources integer DEFAULT 1 NOT NULL , " _
                                   & "Versions integer DEFAULT 0 NOT NULL" _
                                   & ")"

                cmd.ExecuteNonQuery()

            ' ColumnID here is an integer, while the other tables hold their ColumnId columns as
            ' text. There is no index, so duplicate (User, ColumnID) rows are allowed.
            Case "HiddenColumns"
                cmd.CommandText = "CREATE TABLE" & ifNotExists _
                                   & "HiddenColumns (RowID INTEGER PRIMARY KEY, " _
                                   & "User Nchar(80) DEFAULT '' NOT NULL , " _
                                   & "ColumnID integer default 0 NOT NULL, " _
                                   & "Expanded integer default 0 NOT NULL" _
                                   & ")"
                cmd.ExecuteNonQuery()

            ' Reached when TableName matches none of the names above. No SQL runs, and
            ' cmd.CommandText keeps whatever the caller left in it.
            Case Else
                ' The message passes the resource text with the unmatched TableName appended,
                ' exclamation style, and a MsgBoxResult of 0. This call is the only action taken
                ' for an unknown name.
                MyMsgBoxForAPI(My.Resources.INTERNALWRONGA & TableName, MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))

        End Select

    End Sub


End Class
End Namespace
