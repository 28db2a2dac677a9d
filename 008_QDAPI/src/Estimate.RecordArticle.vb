Imports <xmlns:VS = "Visual_Studio">
Imports System.Data.Common
Imports System.Data
Imports System.ComponentModel
Imports DevExpress.Spreadsheet
Namespace QDAPI
Partial Public Class Estimate
        Implements IDisposable
        'Root class for the API. Decalared as friend so it can be accessed from other objects but
        'not exposed to the API user (ensuring all licensing checks are done wothin the Estimate class).
        'This will ensure that some methods are accessilble from other classes in the API but not to the API user.

#Region "API"

        ''' <summary>
        ''' Fills empty price currencies in Fields with MasterCurrency, one column definer at a
        ''' time. MT and WF columns use keys prefixed with SetOfFields, while the plain forced price
        ''' uses unprefixed keys.
        ''' </summary>
        Private Sub FillCurrenciesIfNotPresent(Fields As Dictionary(Of String, Object))
            'Si on a un prix à saisir (saisie via le XLS, les FM en VBA ou Add-in) et que la master currency n'est pas saisie, alors on met à par défaut.
            'Vu qu'on ne verrouille pas le solde du devis dans toutes occasions, il se peut bien qu'on se trouve pour la master currency avec un devis sur lequel 
            'on a saisi des déboursés sans currency. On affecte donc la saisie avec la currency par défaut.
            Dim _VarCol As ColumnDefiner
            For Each _VarCol In VarColsMinutes.Values
                Select Case _VarCol.HardColumnName
                    Case "CostPerUnitMT"
                        ' This only fills a currency key that is already present and holds an
                        ' empty string. An absent key is never added.
                        If Fields.ContainsKey(_VarCol.ColumnId) AndAlso CBool(Fields(_VarCol.ColumnId) <> 0) AndAlso Fields.ContainsKey(_VarCol.SetOfFields + "_Currency") AndAlso Fields(_VarCol.SetOfFields + "_Currency").ToString = "" Then
                            Fields(_VarCol.SetOfFields + "_Currency") = MasterCurrency
                        End If
                    Case "ForcedSellingPricePerUnit"
                        If Fields.ContainsKey("TakeForcedSellingPrice") AndAlso CBool(Fields("TakeForcedSellingPrice") = 1) AndAlso Fields.ContainsKey("CurrencyOfForcedPrice") AndAlso Fields("CurrencyOfForcedPrice").ToString = "" Then
                            Fields("CurrencyOfForcedPrice") = MasterCurrency
                        End If
                    Case "ForcedSellingPricePerUnitMT", "ForcedSellingPricePerUnitWF"
                        If Fields.ContainsKey(_VarCol.SetOfFields + "_TakeForcedSellingPrice") AndAlso CBool(Fields(_VarCol.SetOfFields + "_TakeForcedSellingPrice") = 1) AndAlso Fields.ContainsKey(_VarCol.SetOfFields + "_CurrencyOfForcedPrice") AndAlso Fields(_VarCol.SetOfFields + "_CurrencyOfForcedPrice").ToString = "" Then
                            Fields(_VarCol.SetOfFields + "_CurrencyOfForcedPrice") = MasterCurrency
                        End If
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Writes the estimate row as an article, creating it or replacing the matching one, then
        ''' stores the database link on the row. Row must be 1 to 9999. A Path outside 1 to 100 or
        ''' an empty DatabaseName falls back to the row's own database.
        ''' </summary>
        Public Sub RecordArticle(ByVal Task As String, ByVal Row As Integer, ByVal Path As Integer, ByVal DatabaseName As String, ByVal Replace As Boolean, ByVal SaveExcel As Boolean, _
                                   ByVal SaveWord As Boolean, ByVal OnlySupplier As Boolean, ByVal Fields As Dictionary(Of String, Object), ByVal Update As Boolean)
            'Records the article in Article database
            Dim DatabaseFullPath As String = ""
            Dim ArticledDB As ArticleDatabase = Nothing
            Dim DBAlreadyOpen As Boolean = False
            Dim RecordId As Long

            ' This check sits before the Try so that 30146 reaches the caller unchanged. Anything
            ' thrown inside the Try, including 30148, is rewrapped as 30150.
            If Row < 1 Or Row > 9999 Then
                Throw New QDAPIException(30146, "")
            End If

            'I don't replace the article at this stage. But if I use the supplier with code sent by dispatcher
            'I need to replace the article anyway otherwise I cannot change the supplier code.
            If OnlySupplier Then
                ' OnlySupplier overrides whatever Replace the caller passed.
                Replace = True
            End If

            Try

                ' Every key read later through the indexer must exist, or the lookup throws
                ' KeyNotFoundException. Nothing marks a value as not supplied.
                If Not Fields.ContainsKey("DatabaseSource") Then
                    Fields.Add("DatabaseSource", Nothing)
                End If
                If Not Fields.ContainsKey("DatabasePath") Then
                    Fields.Add("DatabasePath", Nothing)
                End If
                If Not Fields.ContainsKey("Reference") Then
                    Fields.Add("Reference", Nothing)
                End If
                If Not Fields.ContainsKey("Description") Then
                    Fields.Add("Description", Nothing)
                End If
                If Not Fields.ContainsKey("Family") Then
                    Fields.Add("Family", Nothing)
                End If
                If Not Fields.ContainsKey("Manufacturer") Then
                    Fields.Add("Manufacturer", Nothing)
                End If
                If Not Fields.ContainsKey("UserDefinedField") Then
                    Fields.Add("UserDefinedField", Nothing)
                End If
                If Not Fields.ContainsKey("Supplier") Then
                    Fields.Add("Supplier", Nothing)
                End If

                ReplaceFields(Fields, False)
                GetRowInfo(Task, Row, Estimate.GetRowInfoMode.Fields, Fields, False, 0, True, True, Estimate.KindAndNames.KindAndNames, False)
                ' This runs after GetRowInfo, so currencies read empty from the row get
                ' MasterCurrency. It also runs before the second ReplaceFields.
                FillCurrenciesIfNotPresent(Fields)
                ReplaceFields(Fields, True)

                ' Removing the key keeps the embedded document out of the written article.
                ' Otherwise the blob is read from the row.
                If Not SaveExcel Then
                    Fields.Remove("EmbeddedExcel")
                Else
                    Fields("EmbeddedExcel") = GetRowInfoBlob(Task, Row, "EmbeddedExcel", Common.RowType.Normal)
                End If
                If Not SaveWord Then
                    Fields.Remove("EmbeddedWord")
                Else
                    Fields("EmbeddedWord") = GetRowInfoBlob(Task, Row, "EmbeddedWord", Common.RowType.Normal)
                End If


                If Path < 1 Or Path > 100 Or DatabaseName = "" Then
                    ' If the row holds no database either, CInt(Nothing) gives 0 and CStr(Nothing)
                    ' gives Nothing, which VB treats as equal to "", so the next check exits.
                    Path = CInt(Fields("DatabasePath"))
                    DatabaseName = CStr(Fields("DatabaseSource"))
                End If
                If Path < 1 Or Path > 100 Or DatabaseName = "" Then
                    ' Exit Try leaves without writing anything and without raising an error.
                    ' Finally still runs.
                    Exit Try
                End If

                'taking care of servers & timers
                DBAlreadyOpen = False
                DatabaseFullPath = API.GetDatabasePath(Path, False, False) + DatabaseName
                For Each ArticledDB In API.ArticleDatabases
                    ' Both paths go through CaseTrim, so the same database is matched even when
                    ' the case or surrounding spaces differ.
                    If CommonFunctions.CaseTrim(ArticledDB.FullPathToDb) = CommonFunctions.CaseTrim(DatabaseFullPath) Then
                        DBAlreadyOpen = True
                        Exit For
                    End If
                Next
                ' Only a database opened by this call gets MustClose. One that was already open is
                ' left as it was for CloseRequestedDatabases in Finally.
                If Not DBAlreadyOpen Then
                    ArticledDB = API.OpenArticleDatabase(DatabaseFullPath, False, False)
                    ArticledDB.MustClose = True
                End If

                ' -1 means no matching article was found.
                RecordId = -1
                'Getting the ID of the article is it already exists
                'We use the set of fields that is used to pair an article when linking from database
                Using command As DbCommand = ArticledDB.CreateCommand("SELECT RowID FROM Articles WHERE " + ArticledDB.SQLArticleIdentification)
                    'Parameters should be added with the same order they appear in the SQL command
                    ArticledDB.ConMgr.AddParameter(command, "Reference", DbType.String, 100, Fields("Reference"))
                    ' When ReferenceRecognitionFlag is set, only Reference is bound, so
                    ' SQLArticleIdentification must then use that parameter alone.
                    If Not ArticledDB.ReferenceRecognitionFlag Then
                        ArticledDB.ConMgr.AddParameter(command, "Description", DbType.String, 1000, Fields("Description"))
                        ArticledDB.ConMgr.AddParameter(command, "Family", DbType.String, 50, Fields("Family"))
                        ArticledDB.ConMgr.AddParameter(command, "Manufacturer", DbType.String, 50, Fields("Manufacturer"))
                        ArticledDB.ConMgr.AddParameter(command, "UserDefinedField", DbType.String, 50, Fields("UserDefinedField"))
                    End If
                    ' ExecuteScalar returns Nothing when no row matches, which leaves RecordId at
                    ' -1.
                    Dim Res = command.ExecuteScalar()
                    'It is possible that the user has deleted the article and then the ID will not be found
                    If Not Res Is Nothing Then RecordId = CType(Res, Int64)
                End Using

                ' Without Replace, an existing match is an error. With Replace, the existing RowID
                ' is kept and WriteArticleInfo writes over that article.
                If Not Replace Then
                    If RecordId = -1 Then
                        RecordId = ArticledDB.CreateArticle(CType(Fields("Reference"), String), CType(Fields("Description"), String), CType(Fields("Family"), String), CType(Fields("Manufacturer"), String), CType(Fields("UserDefinedField"), String))
                    Else
                        Throw New QDAPIException(30148)
                    End If
                Else
                    If RecordId = -1 Then
                        RecordId = ArticledDB.CreateArticle(CType(Fields("Reference"), String), CType(Fields("Description"), String), CType(Fields("Family"), String), CType(Fields("Manufacturer"), String), CType(Fields("UserDefinedField"), String))
                    End If
                End If

                Fields("RowID") = RecordId
                Fields("AlterDate") = Now ' force the modification date to reset as a last modified field
                ArticledDB.WriteArticleInfo(Fields, Update)
                ' Fields is the caller's own dictionary. After success it holds only the three
                ' keys written back to the row, not the article values.
                Fields.Clear()
                Fields.Add("DatabasePath", Path)
                Fields.Add("DatabaseSource", DatabaseName)
                Fields.Add("ArticleDate", Now) 'force last modification date
                ' This links the estimate row to the article's database and refreshes its date.
                WriteRowInfo(Fields, Task, Row, True, False, False, False, False, False, False, False)

            Catch ex As Exception
                Throw New QDAPIException(30150, ex)
            Finally
                CloseRequestedDatabases()
            End Try
        End Sub


        ''' <summary>
        ''' Returns True to go on with the next article and False to stop.
        ''' </summary>
        Private Function ManageContextualDataError(ByVal ReturnedStatus As ArticleDatabase.ArticleInfoStatus, ByVal IsLastArticle As Boolean) As Boolean
            'Manages here what is to be done when the linking gets an error on the Context side.
            'This procedure is in charge of prompting the user if necessary and returns True if the procedure is to contine 
            'or False if we have to stop.
            ' Return value: False= STOP execution   True= Continue

            Select Case ReturnedStatus

                Case ArticleDatabase.ArticleInfoStatus.ErrorCanContinue
                    ' There is no prompt for the last article, since nothing remains to continue
                    ' with.
                    If IsLastArticle Then
                        Return True
                    Else
                        If Common.MyMsgBoxForAPI(My.Resources.ContinueWithOtherArticles, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, My.Resources.ContinueWithOthers, MsgBoxResult.Yes) = MsgBoxResult.Yes Then
                            Return True
                        Else
                            Return False
                        End If
                    End If

                Case ArticleDatabase.ArticleInfoStatus.ErrorCannotContinuePrompt
                    ' Both answers stop. Yes also sets PreventFromConnectingToContextAgain.
                    If Common.MyMsgBoxForAPI(String.Format(My.Resources.CannotConnectServer, "DB") + vbCrLf + vbCrLf + My.Resources.PreventFromConnecting, MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, My.Resources.CannotConnectServerContext, MsgBoxResult.Yes) = MsgBoxResult.Yes Then
                        'To prevent the system from retrying to connect which is long
                        MyAPI.PreventFromConnectingToContextAgain = True
                        Return False
                    Else
                        Return False
                    End If

                Case ArticleDatabase.ArticleInfoStatus.ErrorCanotContinueDontPrompt
                    Common.MyMsgBoxForAPI(String.Format(My.Resources.CannotConnectServer, "DB"), MsgBoxStyle.Critical, My.Resources.CannotConnectServerContext, Nothing)
                    'To prevent the system from retrying to connect which is long
                    MyAPI.PreventFromConnectingToContextAgain = True
                    Return False

                ' A status not listed here falls through and returns False, the Boolean default.
                Case ArticleDatabase.ArticleInfoStatus.OK
                    Return True

            End Select

        End Function


#End Region

    End Class
End Namespace
