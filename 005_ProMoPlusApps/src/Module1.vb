''' <summary>
''' Helpers for building SQL through the master connection manager held in PMGlobal.
''' PrepareFieldName rewrites a field expression so it fits the current provider and is qualified
''' with a table alias. The CommandAddParameter overloads swap each "?" placeholder for the
''' provider's parameter prefix and then add or update a named parameter. The members read
''' PMGlobal.MasterConMgr at call time, so it must be assigned before any of them runs.
''' </summary>
Module Module1

    Public Const C_FORMS_TREENODE = "System.Windows.Forms.TreeNode"
    Public Const C_FORMS_DATAGRID = "ColumnDragDataGrid.ColumnDragDataGrid"

    Friend Sub ConnectionClose()
        PMGlobal.MasterConMgr.CloseConnection(False)
    End Sub

    ''' <summary>
    ''' Pass-through accessors, so module code sees whatever PMGlobal currently holds.
    ''' </summary>
    Public ReadOnly Property PMDesc As PMDescriptor
        Get
            Return PMGlobal.PMDesc
        End Get
    End Property

    Public ReadOnly Property MasterConMgr As LorsaTro.Data.ConnectionManager
        Get
            Return PMGlobal.MasterConMgr
        End Get
    End Property


    Public Function PrepareFieldName(ByVal field As String, ByVal table As String, ByVal tblAlias As String) As String

        Dim res As String

        ' Work is done on a trimmed, lower-cased copy. The Like tests below still look at the
        ' original field text.
        res = field.Trim.ToLower
        If PMGlobal.MasterConMgr.Provider = LorsaTro.Data.EProvider.Access Then
            ' Manipulation spécifique pour ACCESS
            If field Like "concat(*,*)" Then
                ' With Access, "concat(a,b)" is cut to "a,b" (from index 7, length minus 8) and
                ' becomes "a + b".
                res = res.Substring(7, field.Length - 8).Replace(",", " + ")
            End If

        End If

        ' "&" turns into "+", double quotes turn into single quotes, and the table name is
        ' replaced by the alias. For example, "Client.Nom" with alias "c" gives "c.nom".
        res = res.Replace("&", " + ").Replace("""", "'").Replace(table.ToLower & ".", tblAlias & ".").Replace("[", "").Replace("]", "")

        ' -- * uniquement si contient pas concat
        If Not res.StartsWith(tblAlias & ".", StringComparison.OrdinalIgnoreCase) AndAlso Not field Like "concat(*,*)" Then
            res = tblAlias & "." & res
        End If


        Return res

    End Function

    Public Sub CommandAddParameter(ByVal cmd As System.Data.Common.DbCommand, ByVal key As String, ByVal value As Object)

        ' Ajout d'un paramètre basé uniquement sur la valeur 
        ' Rétro compatibilité sans le type associé

        ' Ajout des préfix de paramètrage
        cmd.CommandText = cmd.CommandText.Replace("?", MasterConMgr.ParameterPrefix)

        ' Ajout du paramètre
        Dim _key As String = MasterConMgr.ParameterPrefix & key.Replace("?", "")
        ' An enum goes as its number, as the SQL Server client sends it.
        If TypeOf value Is [Enum] Then value = Convert.ToInt32(value)
        ' Calling it again with the same key reuses the existing parameter and only changes its
        ' value.
        If Not cmd.Parameters.Contains(_key) Then
            Dim cp As System.Data.Common.DbParameter = cmd.CreateParameter
            cp.ParameterName = _key
            cp.Value = value
            cmd.Parameters.Add(cp)
        Else
            cmd.Parameters(_key).Value = value
        End If

    End Sub

    Public Sub CommandAddParameter(ByVal cmd As System.Data.Common.DbCommand, ByVal key As String, ByVal value As Object, ByVal type As DbType)

        ' Ajout du préfix de paramètrage
        cmd.CommandText = cmd.CommandText.Replace("?", MasterConMgr.ParameterPrefix)

        ' Ajout du paramètre
        Dim _key As String = MasterConMgr.ParameterPrefix & key.Replace("?", "")
        ' DbType is set only when the parameter is created. On a repeat call only the value is
        ' overwritten.
        If Not cmd.Parameters.Contains(_key) Then
            Dim cp As System.Data.Common.DbParameter = cmd.CreateParameter
            cp.ParameterName = _key
            cp.Value = value
            cp.DbType = type
            cmd.Parameters.Add(cp)
        Else
            cmd.Parameters(_key).Value = value
        End If

    End Sub

    Public Function SQLString(ByVal str As String) As String
        Return LorsaTro.Data.DataUtility.SQLString(str)
    End Function

    Public Function SQLString(ByVal num As Integer) As String
        Return LorsaTro.Data.DataUtility.SQLString(num)
    End Function

    Public Sub ReviewCommand(ByVal cmd As System.Data.Common.DbCommand)
        For Each p As System.Data.Common.DbParameter In cmd.Parameters
        Next
    End Sub

End Module
