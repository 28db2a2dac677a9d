Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
''' <summary>
''' Column descriptors for the column formatting table. ColumnId has the same type and size as in
''' MinColsDefinitionParams (nchar, 80), so values pass between the two tables unchanged in width.
''' </summary>
Public Class MinColsFormattingParams
    ''' <summary>
    ''' RowID is the only descriptor with an Int64 DbType and the only one whose default is Nothing
    ''' rather than a value, so inserts that omit it get no fallback.
    ''' </summary>
    Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    ''' <summary>
    ''' The Int32 integer columns keep the same size of 8 as the Int64 RowID, so the size does not
    ''' follow the DbType width.
    ''' </summary>
    Public Shared ReadOnly ViewedWhere As SqlParam = New SqlParam("ViewedWhere", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' Being nchar, ColumnId is fixed width, and its empty-string default still occupies the
    ''' declared 80.
    ''' </summary>
    Public Shared ReadOnly ColumnId As SqlParam = New SqlParam("ColumnId", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly PositionOfField As SqlParam = New SqlParam("PositionOfField", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' NumberFormat is variable-width nvarchar, capped at 50, and defaults to an empty string.
    ''' </summary>
    Public Shared ReadOnly NumberFormat As SqlParam = New SqlParam("NumberFormat", DbType.String, "nvarchar", 50, "", False)
    Public Shared ReadOnly HAlign As SqlParam = New SqlParam("HAlign", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly VAlign As SqlParam = New SqlParam("VAlign", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly Width As SqlParam = New SqlParam("Width", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' BackColor and ForeColor each hold a colour as a single Int32, defaulting to 0.
    ''' </summary>
    Public Shared ReadOnly BackColor As SqlParam = New SqlParam("BackColor", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ForeColor As SqlParam = New SqlParam("ForeColor", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' AllowEntry defaults to 0, unlike the similarly named Allowed and AllowFormat below.
    ''' </summary>
    Public Shared ReadOnly AllowEntry As SqlParam = New SqlParam("AllowEntry", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly DoNotWordWrap As SqlParam = New SqlParam("DoNotWordWrap", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly FontShape As SqlParam = New SqlParam("FontShape", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly FontSize As SqlParam = New SqlParam("FontSize", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' At 30, FontName is the narrowest string column here.
    ''' </summary>
    Public Shared ReadOnly FontName As SqlParam = New SqlParam("FontName", DbType.String, "nvarchar", 30, "", False)
    ''' <summary>
    ''' Allowed, AllowFormat and Visible default to 1, unlike the other integer columns here, which
    ''' default to 0.
    ''' </summary>
    Public Shared ReadOnly Allowed As SqlParam = New SqlParam("Allowed", DbType.Int32, "integer", 8, 1, False)
    Public Shared ReadOnly AllowFormat As SqlParam = New SqlParam("AllowFormat", DbType.Int32, "integer", 8, 1, False)
    Public Shared ReadOnly Visible As SqlParam = New SqlParam("Visible", DbType.Int32, "integer", 8, 1, False)
    ''' <summary>
    ''' User has the same nchar type, size 80 and empty default as ColumnId.
    ''' </summary>
    Public Shared ReadOnly User As SqlParam = New SqlParam("User", DbType.String, "nchar", 80, "", False)
    ''' <summary>
    ''' Collapsed follows the usual default of 0, not the 1 used by the three columns above it.
    ''' </summary>
    Public Shared ReadOnly Collapsed As SqlParam = New SqlParam("Collapsed", DbType.Int32, "integer", 8, 0, False)
End Class
End Namespace
