''' <summary>
''' Holds the SQL statement text and the table and column name strings used to read and write rules,
''' settings, upgrades, users, the list tree, list tables, embedded documents and Excel reports.
''' Statements use two kinds of slot: ?name markers, which are bound as named parameters, and {n}
''' markers, which callers fill with text before the statement runs. Where a {n} slot is not wrapped
''' in quotes in the template, the caller must supply quoted values. The column-name classes give
''' readers of the returned rows the same names the statements use.
''' </summary>
Friend Class SQL
    ''' <summary>
    ''' Only the row whose internalindex is 1 is read. The insert and update below use the same
    ''' twelve parameter names, so one parameter set can feed either statement.
    ''' </summary>
    Friend Const RULES = "SELECT * FROM rules WHERE internalindex = 1"
    Friend Const RULES_internalindex = "SELECT internalindex FROM rules WHERE internalindex = 1"
    Friend Const RULES_ins = "INSERT INTO rules (internalindex, prefix, firstnext, suffix, secondnext, number, longprefix, longfirstnext, longsuffix, longsecondnext, longnumber, fixedtext) VALUES (?internalindex,?prefix,?firstnext,?suffix,?secondnext,?number,?longprefix,?longfirstnext,?longsuffix,?longsecondnext,?longnumber,?fixedtext)"
    Friend Const RULES_upd = "UPDATE rules SET prefix = ?prefix, firstnext = ?firstnext, suffix = ?suffix, secondnext = ?secondnext, number=?number, longprefix = ?longprefix, longfirstnext = ?longfirstnext, longsuffix = ?longsuffix, longsecondnext = ?longsecondnext, longnumber = ?longnumber, fixedtext = ?fixedtext WHERE internalindex = ?internalindex"

    ''' <summary>
    ''' Uses an exact match. SETTINGS_variablename0 and SETTINGS_del use LIKE, so a pattern
    ''' containing % can select or delete several settings at once.
    ''' </summary>
    Friend Const SETTINGS_id_variablename0 = "SELECT id FROM settings WHERE variablename = {0}"
    Friend Const SETTINGS_variablename0 = "SELECT * FROM settings WHERE variablename LIKE {0}"
    Friend Const SETTINGS_variabletext = "SELECT variabletext FROM settings WHERE variablename = {0}"

    Friend Const SETTINGS_ins = "INSERT INTO settings (variablename, variablevalue, variabletext) VALUES (?variablename,?variablevalue,?variabletext)"
    ''' <summary>
    ''' This statement is keyed by variablename and takes the same three parameters as SETTINGS_ins.
    ''' </summary>
    Friend Const SETTINGS_upd = "UPDATE settings SET variablevalue = ?variablevalue, variabletext = ?variabletext WHERE variablename = ?variablename"
    Friend Const SETTINGS_del = "DELETE FROM settings WHERE variablename LIKE {0}"

    Friend Const UPGRADE_sel_top = "SELECT version FROM upgrade WHERE remotelink = {0} and id in (1,100000)"
    Friend Const UPGRADE_del = "DELETE FROM upgrade WHERE remotelink = {0}"

    ''' <summary>
    ''' Login is bound as a parameter here, while the statements that follow put login and username
    ''' in as text.
    ''' </summary>
    Friend Const USERS_login = "SELECT * FROM users WHERE login = ?login"
    Friend Const USERS_id_username0 = "SELECT id FROM users WHERE username = {0}"
    Friend Const USERS_id_login0 = "SELECT id FROM users WHERE login = {0} and user_type = {1}" '0: @login; 1: @user_type
    'Max number of Smart Users 0: Database Server... 1: last login
    Friend Const USERS_count = "SELECT COUNT(*) FROM users"
    ''' <summary>
    ''' {0} is a function name placed before its argument list. If it returns the minutes from
    ''' last_batch to {1}, then a last_batch of 10:00 with {1} at 10:02 gives 2 and is counted,
    ''' while 10:03 gives 3 and is not.
    ''' </summary>
    Friend Const USERS_count_sim = "SELECT COUNT(*) FROM users WHERE {0}(minute,last_batch,{1}) <= 2" '0: Database Server which can be Sqlite or MySql.  1:date column
    Friend Const USERS_count_login = "SELECT COUNT(*) FROM users WHERE {0}(minute,last_batch,{1}) <= 2 AND login = {2}" '0: Database Server which can be Sqlite or MySql.  1:date column 2:login name
    ''' <summary>
    ''' Together with USERS_count_login, this marks a user active by refreshing last_batch.
    ''' </summary>
    Friend Const USERS_upd_last_batch = "UPDATE users SET last_batch = {0} WHERE login = {1}" '0: current_timestamp  1:login
    Friend Const USERS_upd_psw = "UPDATE users SET password = {0} WHERE login = {1}" '0: password; 1: login

    ''' <summary>
    ''' {0} is already quoted in the template, so the source is passed bare. In SELECTTREE_id, {1}
    ''' is unquoted and matched with LIKE.
    ''' </summary>
    Friend Const SELECTTREE = "SELECT label, id FROM list_tree WHERE source = '{0}' AND id <> '' ORDER BY id"
    Friend Const SELECTTREE_id = "SELECT * FROM list_tree WHERE source = '{0}' AND id LIKE {1}  AND id <> '' ORDER BY id" 'returns the row for a source and an id
    Friend Const INSERTTREE = "INSERT INTO list_tree (id, source, label) VALUES(?id, ?source, ?label)" ' Insert a NEW row into the table "list_tree" for a source and an id
    ''' <summary>
    ''' The slots are out of order: the arguments are source, new label, id. The source is quoted
    ''' here but not in UPDATETREE_id.
    ''' </summary>
    Friend Const UPDATETREE_label = "UPDATE list_tree SET label = {1} WHERE source = '{0}' AND  id = {2}" 'modify the leaf label for a source and an id
    Friend Const UPDATETREE_id = "UPDATE list_tree SET id = {1} WHERE source = {0} AND id = {2}" 'modify the leaf id for a source and an id

    ''' <summary>
    ''' Table names cannot be bound as parameters, so {0} is inserted as text.
    ''' </summary>
    Friend Const SELECTLIST_id = "SELECT * FROM {0} WHERE id = {1}"  'Returns a row for a table and an id  0: table ,   1: id
    Friend Const UPDATELIST_whoown = "UPDATE {0} SET whoown = {1} WHERE id = {2}"
    Friend Const UPDATELIST = "UPDATE {0} SET whoown = {1} WHERE whoown LIKE {2}" 'change the ownership of Estimates && projects (0: source tablename, 1: target leaf  2: source leaf)
    Friend Const DELETELIST_id = "DELETE FROM {0} WHERE id = {1}" 'Delete a row from the table with {0} with a particular {1}
    ''' <summary>
    ''' Same text as UPDATELIST, so either constant gives the same result.
    ''' </summary>
    Friend Const UPDATEPROJECTS_whoown = "UPDATE {0} SET whoown = {1} WHERE whoown LIKE {2}" 'change the ownership of Estimates && projects (0: source tablename, 1: target leaf  2: source leaf)

    'tables "embededdocuments" "xlreports"
    Friend Const EMBDOCS_id0 = "SELECT * FROM embededdocuments WHERE id = {0}"
    ''' <summary>
    ''' Ordering by reportchunk returns a document's pieces in sequence, ready to be joined back
    ''' together.
    ''' </summary>
    Friend Const EMBDOCS = "SELECT * FROM embededdocuments WHERE estimatenumber =  {0} AND filename = {1} ORDER BY reportchunk ASC"
    ''' <summary>
    ''' The condition 1=2 is never true, so only the column layout comes back.
    ''' </summary>
    Friend Const EMBDOCS_empty = "SELECT * FROM embededdocuments WHERE 1=2"
    ''' <summary>
    ''' The date column is filled from the ?docdate parameter, whose name differs from the column's.
    ''' </summary>
    Friend Const EMBDOCS_ins = "INSERT INTO embededdocuments (estimatenumber, filename, filepath, reportchunk, iszipped, size, username, date, whoown, document_type, lastchguser) VALUES (?estimatenumber,?filename,?filepath,?reportchunk,?iszipped,?size,?username,?docdate, ?whoown, ?document_type, ?lastchguser)"
    Friend Const EMBDOCS_del = "DELETE FROM embededdocuments WHERE estimatenumber = {0} AND filename = {1}"

    Friend Const Xlreports = "SELECT * FROM xlreports WHERE reportname = {0} ORDER BY reportchunk ASC"
    Friend Const XLreports_reportname = "SELECT * FROM xlreports WHERE reportname = {0}"
    Friend Const XLreports_del = "DELETE FROM xlreports WHERE reportname = {0}"
    ''' <summary>
    ''' Despite the name, this returns every row of xlreports.
    ''' </summary>
    Friend Const XLreports_empty = "SELECT * FROM xlreports"

End Class
''' <summary>
''' These are bare table names, for code that needs the name rather than a statement.
''' </summary>
Friend Class Tables
    Friend Const Xlreports = "xlreports"
    Friend Const Users = "users"
End Class

Friend Class SettingsCols
    Friend Const variablename = "variablename"
    Friend Const variablevalue = "variablevalue"
    Friend Const variabletext = "variabletext"
End Class

Friend Class UpgradeCols
    Friend Const id = "id"
    Friend Const version = "version"
    Friend Const remotelink = "remotelink"
    Friend Const application = "application"
End Class

Friend Class UsersCols
    Friend Const username = "username"
End Class

Friend Class ListCols
    ''' <summary>
    ''' The constant's name and value differ; it yields "Lnumber".
    ''' </summary>
    Friend Const Nnumber = "Lnumber"
    Friend Const id = "id"
    Friend Const whoown = "whoown"
    Friend Const number = "number"
    Friend Const FieldsDisplayed = "FieldsDisplayed"
    ''' <summary>
    ''' These three are Shared fields, not constants, so code can reassign them at run time.
    ''' </summary>
    Friend Shared creationdate As String = "creationdate"
    Friend Shared lastchgdate As String = "lastchgdate"
    Friend Shared lastchguser As String = "lastchguser"
End Class
Friend Class ListTreeCols
    Friend Const label = "label"
    ''' <summary>
    ''' Nlabel yields "ltlabel", not "label".
    ''' </summary>
    Friend Const Nlabel = "ltlabel"
End Class
Friend Class XlReportsEmbDocsCols
    Friend Const ItemName = "ItemName"
    Friend Const id = "id"
    Friend Const whoown = "whoown"
    Friend Const number = "number"
    Friend Const reportchunk = "reportchunk"
    Friend Const typename = "typename"
    Friend Const document_type = "document_type"
End Class
Friend Class EmbeddedDocsCols
    Friend Const estimatenumber = "estimatenumber"
    Friend Const filename = "filename"
    Friend Const size = "size"
    Friend Const iszipped = "iszipped"
    Friend Const filepath = "filepath"
    Friend Const datareport = "datareport"
    Friend Const username = "username"
    ''' <summary>
    ''' Maps to the column named date that EMBDOCS_ins writes.
    ''' </summary>
    Friend Const dateCol = "date"
End Class
Friend Class XlreportsCols
    Friend Const reportname = "reportname"
    Friend Const datareport = "datareport"
End Class
