Imports ProMoPlus.Common

''' <summary>
''' This derives from Exception, not ApplicationException, so a Catch on ApplicationException does
''' not catch it.
''' </summary>
Public Class PMApplicationAlreadyExistsException : Inherits Exception
End Class

''' <summary>
''' Unlike PMApplicationAlreadyExistsException, this one derives from ApplicationException. Its only
''' constructor requires the application name, which it quotes in the message.
''' </summary>
Public Class PMApplicationNotExistsException : Inherits ApplicationException
  Public Sub New(ByVal PMappName As String)
    MyBase.New(String.Format("PM application '{0}' does not exist.", PMappName))
  End Sub
End Class

Public Class PMApplicationInvalidVersionException : Inherits ApplicationException
  ''' <summary>
  ''' Both versions are formatted with the current culture, so versions 3.2 and 3.1 appear as "3,2"
  ''' and "3,1" under a culture that uses a comma as decimal separator.
  ''' </summary>
  Public Sub New(ByVal PMappVersion As Double, ByVal PMdbVersion As Double)
    MyBase.New(String.Format("ProMo+ version {0} is different than version {1} of your database, please upgrade your ProMo+ application/database.", PMappVersion, PMdbVersion))
    ' Both versions are kept as fields so that callers can compare them after catching.
    Me.PMappVersion = PMappVersion : Me.PMdbVersion = PMdbVersion
  End Sub
  ''' <summary>
  ''' These are public writable fields rather than read-only properties, so any code holding the
  ''' instance can change them after construction.
  ''' </summary>
  Public PMappVersion As Double
  Public PMdbVersion As Double
End Class

''' <summary>
''' Base type for errors in the workbook model. Catching it covers every validation exception below.
''' </summary>
Public Class PMValidationException : Inherits ApplicationException
  ''' <summary>
  ''' Each subclass formats its text and passes it through this constructor, which hands it to
  ''' ApplicationException as Message.
  ''' </summary>
  Public Sub New(ByVal mes As String)
    MyBase.New(mes)
  End Sub
End Class

''' <summary>
''' This type derives from ApplicationException directly. A Catch on PMValidationException does not
''' catch it, unlike the types below that inherit PMValidationException.
''' </summary>
Public Class PMInvalidTemplateException : Inherits ApplicationException
  Public Sub New(ByVal invalidTemplateName As String)
    ' No message is passed to the base class, so Message is the default text. The name is
    ' available only through the field.
    Me.InvalidTemplateName = invalidTemplateName
  End Sub
  Public InvalidTemplateName As String
End Class

Public Class DatabaseReservedWordException : Inherits PMValidationException
  Public Sub New(ByVal identifer As String)
    ' The identifier is inserted unchanged between single quotes. The text covers both table and
    ' column names, so one type serves both cases.
    MyBase.New(String.Format("The identifier '{0}' is reserved database word and is not allowed for table or column names.", identifer))
  End Sub
End Class

Public Class PMTableNameReservedWordException : Inherits PMValidationException
  Public Sub New(ByVal tableName As String)
    ' The reserved names exist only in this message text. The check itself is done elsewhere.
    MyBase.New(String.Format("Table name '{0}' is a reserved table name, please rename it. You cannot use 'document_type', 'embededdocuments', 'list_permissions', 'list_relations', 'list_tree', 'list_values', 'rules', 'settings', 'upgrade', 'users', 'xlreports' as ProMo+ table names and you must have a table 'projects'.", tableName))
  End Sub
End Class

Public Class PMControlTableNameNotExistsException : Inherits PMValidationException
  ''' <summary>
  ''' The parameters come as control then table, but the message prints the table name first. Both
  ''' are strings, so swapped arguments still compile and would swap the names in the text.
  ''' </summary>
  Public Sub New(ByVal controlName As String, ByVal tableName As String)
    MyBase.New(String.Format("The table name '{0}' of control '{1}' does not exist.", tableName, controlName))
  End Sub
End Class

Public Class PMControlColumnNameNotExistsException : Inherits PMValidationException
  ''' <summary>
  ''' This follows the same order as the table variant: the control comes first, while the missing
  ''' column name is printed first.
  ''' </summary>
  Public Sub New(ByVal controlName As String, ByVal columnName As String)
    MyBase.New(String.Format("The column name '{0}' of control '{1}' does not exist.", columnName, controlName))
  End Sub
End Class

Public Class PMControlParentNotExistsException : Inherits PMValidationException
  ''' <summary>
  ''' The parent's name is printed before the child control's, the reverse of the parameter order.
  ''' </summary>
  Public Sub New(ByVal controlName As String, ByVal parentControlName As String)
    MyBase.New(String.Format("The parent control name '{0}' of control '{1}' does not exist.", parentControlName, controlName))
  End Sub
End Class

Public Class PMControlSeriesNotExistsException : Inherits PMValidationException
  ''' <summary>
  ''' Only the control name is known here, so the message cannot name the missing series.
  ''' </summary>
  Public Sub New(ByVal controlName As String)
    MyBase.New(String.Format("The series for control name '{0}' does not exist.", controlName))
  End Sub
End Class

Public Class PMControlCellNotFoundException : Inherits PMValidationException
  Public Sub New(ByVal controlName As String)
    ' The message names both the Projects and Filters sheets/views and does not say which of them
    ' was searched.
    MyBase.New(String.Format("The cell for control '{0}' does not exist in Projects or Filters sheet/view.", controlName))
  End Sub
End Class

Public Class PMControlAlreadyExistsException : Inherits PMValidationException
  Public Sub New(ByVal controlName As String)
    MyBase.New(String.Format("The control '{0}' already exists.", controlName))
  End Sub
End Class

Public Class PMColumnNotExistsException : Inherits PMValidationException
  Public Sub New(ByVal sheetName As String, ByVal columnName As String)
    ' sheetName is the first parameter but appears second in the text. For example, ("Costs",
    ' "Budget") gives "The column 'Budget' referenced in sheet 'Costs' does not exist."
    MyBase.New(String.Format("The column '{0}' referenced in sheet '{1}' does not exist.", columnName, sheetName))
  End Sub
End Class

Public Class PMTableNotExistsException : Inherits PMValidationException
  ''' <summary>
  ''' The column ID comes first and the table second, while the message prints the table first.
  ''' PMColumnRelatedTableException below covers a column with no related table defined at all.
  ''' </summary>
  Public Sub New(ByVal columnID As String, ByVal tableName As String)
    MyBase.New(String.Format("The related table '{0}' of column '{1}' does not exist.", tableName, columnID))
  End Sub
End Class

Public Class PMColumnRelatedTableException : Inherits PMValidationException
  Public Sub New(ByVal columnID As String)
    MyBase.New(String.Format("The related table of column '{0}' is not defined.", columnID))
  End Sub
End Class

Public Class PMLabelNotExistsException : Inherits PMValidationException
  ''' <summary>
  ''' Unlike the column variant above, the parameter order here matches the message order: label,
  ''' then sheet.
  ''' </summary>
  Public Sub New(ByVal labelName As String, ByVal sheetName As String)
    MyBase.New(String.Format("The label '{0}' referenced in sheet '{1}' does not exist.", labelName, sheetName))
  End Sub
End Class

Public Class PMControlNotExistsException : Inherits PMValidationException
  Public Sub New(ByVal controlName As String, ByVal sheetName As String)
    ' The message covers both a missing control and a duplicated one.
    MyBase.New(String.Format("The control '{0}' referenced in sheet '{1}' does not exist or it is duplicated control.", controlName, sheetName))
  End Sub
End Class

Public Class PMControlInvalidTypeException : Inherits PMValidationException
  Public Sub New(ByVal controlName As String, ByVal ctlType As PMControlType, ByVal columnID As String, ByVal columnType As PMColumnType)
    ' Enum ToString gives the member name for a defined value, so the text shows type names rather
    ' than numbers.
    MyBase.New(String.Format("The type '{0}' of control '{1}' is incorrect for column '{2}' of type '{3}'.", ctlType.ToString, controlName, columnID, columnType.ToString()))
  End Sub
End Class

Public Class PMSerieAlreadyExistsException : Inherits PMValidationException
  Public Sub New(ByVal serieName As String, ByVal rowIdx As Integer)
    ' rowIdx is zero-based. Adding 1 gives the sheet row, e.g. rowIdx 4 reports row 5.
    MyBase.New(String.Format("The serie '{0}' in sheet 'Series' defined in row {1} already exits.", serieName, rowIdx + 1))
  End Sub
End Class
Public Class PMSerieKeyAlreadyExistsException : Inherits PMValidationException
  Public Sub New(ByVal key As String, ByVal serieName As String, ByVal rowIdx As Integer)
    ' The arguments arrive as key, serie name, row, but the message puts the row at {1} and the
    ' serie name at {2}. The row gets the same plus-one conversion as the exception above.
    MyBase.New(String.Format("The serie item '{0}' in column B of sheet 'Series' defined in row {1} for serie '{2}' already exits.", key, rowIdx + 1, serieName))
  End Sub
End Class

Public Class PMMissingNTGroupException : Inherits PMValidationException
  ''' <summary>
  ''' The message itself states the expected cell content: one or more NT group names separated by
  ''' ';' in column B of the 'tables' sheet.
  ''' </summary>
  Public Sub New(ByVal rowIdx As Integer)
    ' The same zero-based to one-based row conversion applies here.
    MyBase.New(String.Format("The virtual table NTAccount must have in 'tables' sheet, column B, row {0} one or more NT group names separated by ';' to limit the displayed users to users belonging to one of these NT groups.", rowIdx + 1))
  End Sub
End Class

''' <summary>
''' This and the three exceptions below carry no message and are distinguished only by type.
''' </summary>
Public Class ProjectChangedException : Inherits ApplicationException
  Public Sub New()
  End Sub
End Class

''' <summary>
''' Like ProjectChangedException, this type sits outside the PMValidationException hierarchy. It is
''' caught only by its own Catch clause or by one on ApplicationException or Exception.
''' </summary>
Public Class ProjectNotExistsException : Inherits ApplicationException
  Public Sub New()
  End Sub
End Class

Public Class UserChangedException : Inherits ApplicationException
  Public Sub New()
  End Sub
End Class

''' <summary>
''' This is the user counterpart of ProjectNotExistsException and likewise takes no arguments.
''' </summary>
Public Class UserNotExistsException : Inherits ApplicationException
  Public Sub New()
  End Sub
End Class

Public Class PMColumnInvalidTypeException : Inherits PMValidationException
  Public Sub New(ByVal columnName As String, ByVal tableName As String, ByVal relatedTableName As String, ByVal columnType As PMColumnType)
    ' columnType is passed without ToString, but String.Format converts it the same way, so the
    ' enum name appears just as in PMControlInvalidTypeException.
    MyBase.New(String.Format("Column '{0}' of table '{1}' has defined related table '{2}', however is of type '{3}'. Please change it to 'tablelink' or remove the related table.", columnName, tableName, relatedTableName, columnType))
  End Sub
End Class

Public Class PMControlInvalidSourceTableException : Inherits PMValidationException
  Public Sub New(ByVal controlName As String, ByVal sourceTableName As String, ByVal columnName As String)
    ' The message states the rule being checked: a control that uses a related table needs the
    ' source project's column to be of tablelink or multitablelink type.
    MyBase.New(String.Format("Control '{0}' uses a related table '{1}', however the source project's column '{2}' is not of (multi)tablelink type.", controlName, sourceTableName, columnName))
  End Sub
End Class

Public Class PMInvalidDefaultValueException : Inherits PMValidationException
  Public Sub New(ByVal defValue As Object, ByVal itemName As String)
    ' defValue is typed Object so that any value can be reported. It is rendered by its own
    ' ToString, so its appearance depends on its runtime type and, for numbers and dates, on the
    ' current culture.
    MyBase.New(String.Format("The default value '{0}' of '{1}' is invalid.", defValue, itemName))
  End Sub
End Class
