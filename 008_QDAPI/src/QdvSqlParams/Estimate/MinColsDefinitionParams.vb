' Holds the shared SqlParam descriptors for a column-definition table. A row holds identifiers, a
' source selector, formulas, default values, visibility switches, list-box data and format
' settings. Text fields use "nchar" or "nvarchar" with lengths from 25 to 5000. Numeric fields are
' DbType.Int32 with "integer" and 8, except RowID, which is Int64, and DefaultValueNumericField,
' which is Double. Every default is an empty string or 0 except NrOfPositions and
' ReplaceWhenUpdating, which default to 1, and RowID, which passes Nothing. Every field passes
' False as the last flag.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
Public Class MinColsDefinitionParams
    Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    ''' <summary>
    ''' HardColumnName and ColumnId are both nchar 80. ReplacementColumnId and MinMaxID further down
    ''' use the same declaration.
    ''' </summary>
    Public Shared ReadOnly HardColumnName As SqlParam = New SqlParam("HardColumnName", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly ColumnId As SqlParam = New SqlParam("ColumnId", DbType.String, "nchar", 80, "", False)
    ''' <summary>
    ''' Each Int32 field here passes 8 as its fourth argument, even though Int32 is four bytes wide,
    ''' and GNomenViewParams passes 4 for its Int32 "int" fields.
    ''' </summary>
    Public Shared ReadOnly FromWhichTable As SqlParam = New SqlParam("FromWhichTable", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly SetOfFields As SqlParam = New SqlParam("SetOfFields", DbType.String, "nchar", 80, "", False)
    ''' <summary>
    ''' SetOfFieldName is nvarchar 150 while SetOfFields is nchar 80. ShownFieldName, ParentName and
    ''' Comment share the 150 length.
    ''' </summary>
    Public Shared ReadOnly SetOfFieldName As SqlParam = New SqlParam("SetOfFieldName", DbType.String, "nvarchar", 150, "", False)
    Public Shared ReadOnly FieldBehavior As SqlParam = New SqlParam("FieldBehavior", DbType.String, "nchar", 25, "", False)
    Public Shared ReadOnly UseWhat As SqlParam = New SqlParam("UseWhat", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ForNomsInsteadOfMins As SqlParam = New SqlParam("ForNomsInsteadOfMins", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly DontTakeWhileSortingNoms As SqlParam = New SqlParam("DontTakeWhileSortingNoms", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ShownFieldName As SqlParam = New SqlParam("ShownFieldName", DbType.String, "nvarchar", 150, "", False)
    Public Shared ReadOnly ParentName As SqlParam = New SqlParam("ParentName", DbType.String, "nvarchar", 150, "", False)
    ''' <summary>
    ''' ColumnXLFormula, FormulaOnGroups and ConditionalFormat each allow 2000 characters, the
    ''' second-largest length after ListBoxData.
    ''' </summary>
    Public Shared ReadOnly ColumnXLFormula As SqlParam = New SqlParam("ColumnXLFormula", DbType.String, "nvarchar", 2000, "", False)
    Public Shared ReadOnly FormulaOnGroups As SqlParam = New SqlParam("FormulaOnGroups", DbType.String, "nvarchar", 2000, "", False)
    ''' <summary>
    ''' The default value is split across a 50-character text field and a Double field, each with
    ''' its own empty or zero default.
    ''' </summary>
    Public Shared ReadOnly DefaultValueTextField As SqlParam = New SqlParam("DefaultValueTextField", DbType.String, "nvarchar", 50, "", False)
    Public Shared ReadOnly DefaultValueNumericField As SqlParam = New SqlParam("DefaultValueNumericField", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly IsPartOfCostPerUnit As SqlParam = New SqlParam("IsPartOfCostPerUnit", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly IsPartOfSellingPricePerUnit As SqlParam = New SqlParam("IsPartOfSellingPricePerUnit", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' The five Hide switches are Int32 and default to 0.
    ''' </summary>
    Public Shared ReadOnly HideInEstimate As SqlParam = New SqlParam("HideInEstimate", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly HideInProgress As SqlParam = New SqlParam("HideInProgress", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly HideInCore As SqlParam = New SqlParam("HideInCore", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly HideInDatabaseOfEstimate As SqlParam = New SqlParam("HideInDatabaseOfEstimate", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly HideInOverheadMinute As SqlParam = New SqlParam("HideInOverheadMinute", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ListBox As SqlParam = New SqlParam("ListBox", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' ListBoxData has the largest length in the class, at 5000, while its companion ListBox is a
    ''' plain Int32.
    ''' </summary>
    Public Shared ReadOnly ListBoxData As SqlParam = New SqlParam("ListBoxData", DbType.String, "nvarchar", 5000, "", False)
    Public Shared ReadOnly FieldFormat As SqlParam = New SqlParam("FieldFormat", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly FieldSize As SqlParam = New SqlParam("FieldSize", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ForArticles As SqlParam = New SqlParam("ForArticles", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ReservedForSystem As SqlParam = New SqlParam("ReservedForSystem", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly SumGroupsKind As SqlParam = New SqlParam("SumGroupsKind", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' ReplacementColumnId is declared exactly like ColumnId (nchar, 80, default ""), so a value
    ''' copied from one fits the other.
    ''' </summary>
    Public Shared ReadOnly ReplacementColumnId As SqlParam = New SqlParam("ReplacementColumnId", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly SharedField As SqlParam = New SqlParam("SharedField", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ShowDefaultValue As SqlParam = New SqlParam("ShowDefaultValue", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' NrOfPositions defaults to 1 rather than 0, one of only two fields here with a non-zero
    ''' default.
    ''' </summary>
    Public Shared ReadOnly NrOfPositions As SqlParam = New SqlParam("NrOfPositions", DbType.Int32, "integer", 8, 1, False)
    Public Shared ReadOnly TakeHostingRow As SqlParam = New SqlParam("TakeHostingRow", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' ReplaceWhenUpdating is the other field whose default is 1.
    ''' </summary>
    Public Shared ReadOnly ReplaceWhenUpdating As SqlParam = New SqlParam("ReplaceWhenUpdating", DbType.Int32, "integer", 8, 1, False)
    Public Shared ReadOnly UniqueField As SqlParam = New SqlParam("UniqueField", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly AllowEntry As SqlParam = New SqlParam("AllowEntry", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly Allowed As SqlParam = New SqlParam("Allowed", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly AllowFormat As SqlParam = New SqlParam("AllowFormat", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly Comment As SqlParam = New SqlParam("Comment", DbType.String, "nvarchar", 150, "", False)
    Public Shared ReadOnly ProgressField As SqlParam = New SqlParam("ProgressField", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly ProgressLevel As SqlParam = New SqlParam("ProgressLevel", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ConditionalFormat As SqlParam = New SqlParam("ConditionalFormat", DbType.String, "nvarchar", 2000, "", False)
    Public Shared ReadOnly MinMaxID As SqlParam = New SqlParam("MinMaxID", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly TreeStructure As SqlParam = New SqlParam("TreeStructure", DbType.Int32, "integer", 8, 0, False)
End Class
End Namespace
