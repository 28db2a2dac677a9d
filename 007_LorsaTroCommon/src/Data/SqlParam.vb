Namespace Global.LorsaTro.Data

    ''' <summary>
    ''' A column of a table as a parameter: its name, type, SQL type name, size, the value a new
    ''' row takes and whether it accepts NULL.
    ''' </summary>
    Public Class SqlParam
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As DbType
        Public ReadOnly Property SqlTypeName As String
        Public ReadOnly Property Size As Integer
        Public ReadOnly Property DefaultValue As Object
        Public ReadOnly Property IsNullable As Boolean

        Public Sub New(name As String, type As DbType, sqlTypeName As String, size As Integer, defaultValue As Object, isNullable As Boolean)
            Me.Name = name
            Me.Type = type
            Me.SqlTypeName = sqlTypeName
            Me.Size = size
            Me.DefaultValue = defaultValue
            Me.IsNullable = isNullable
        End Sub
    End Class

End Namespace
