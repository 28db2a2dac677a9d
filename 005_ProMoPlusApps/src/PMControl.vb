Imports ProMoPlus.Common
Imports SpreadsheetGear

''' <summary>
''' Ties one worksheet cell (the display cell) to one definition row of control settings. Chosen
''' entries live in _values as code→value pairs. Every change writes the codes to the definition
''' row's ValueRead column and the joined display text to the cell. Most read-only properties read
''' their settings straight from columns of the definition row.
''' </summary>
Public Class PMControl
    '"Name","TabIndex","Size","Default value","Table","ID field","Field displayed","Serie",
    '"Mandatory","Linked to","Visible","Enabled","Overwrite","Has been set once","BackColor",
    '"ForeColor","FontStyle","IsConfidential","VirtualExpression"
    Public TableName, ColumnName As String
    Public ID As Integer
    ''' <summary>
    ''' Shared counter that the constructor increments before assigning ID, so IDs start at 1 and
    ''' are unique among the controls built in the process.
    ''' </summary>
    Public Shared LastID As Integer
    ''' <summary>
    ''' Interior colour that SetEditableAndColors applies when the sheet is not in edit mode or the
    ''' control is disabled.
    ''' </summary>
    Public Shared BackgroundColorReadMode As System.Drawing.Color
    Public Parent As IWorksheet
    Public ControlName As String
    Public [Type] As PMControlType
    Public TabIndex As Integer
    Public HasList As Boolean
    Private _defaultCode As Object
    Private _defaultValue As Object
    Public Mandatory As Boolean
    Public LinkedToControl As String
    Public CellAddress As String
    Public Cell As IRange
    ''' <summary>
    ''' The cell's worksheet values, row and column are cached so that the display-cell overload of
    ''' SetControlProperty can write typed values directly, without building a range each time.
    ''' </summary>
    Private _cellIvalues As SpreadsheetGear.Advanced.Cells.IValues
    Private _cellRoxIdx As Integer
    Private _cellColIdx As Integer
    ''' <summary>
    ''' _defRow is the control's definition row. _ivalues and _defRowIdx let the definition-row
    ''' overload of SetControlProperty write to it directly; getters read columns by PMCtlDefCol
    ''' offset.
    ''' </summary>
    Private _defRow As IRange
    Private _defRowIdx As Integer
    Private _ivalues As SpreadsheetGear.Advanced.Cells.IValues
    Private _fieldsDisplay As String
    Public Size As Integer
    Public Comment As String
    Public FontStyle As String
    Private _filterField As String
    ''' <summary>
    ''' Maps each code to its display value. Code and Value return the first entry the dictionary
    ''' enumerates. A null code is never stored, because AddValue skips it.
    ''' </summary>
    Private _values As New Dictionary(Of Object, Object)
    ''' <summary>
    ''' Separator between several values in the display cell. It is chosen once in the constructor
    ''' from the cell's wrap-text setting.
    ''' </summary>
    Private _valueSep As String
    Public IsActive As Boolean = True
    Public ColumnAlias, TableAlias As String
    Public ColumnType As PMColumnType
    Public Number As String = ""
    Public IsConfidential, IsHyperlink As Boolean
    Public PMColumn As PMColumn
    ''' <summary>
    ''' The VirtualExpression setter fills only slots 0 and 1, with the first two arguments of the
    ''' expression.
    ''' </summary>
    Public VirtualParams(2) As String
    Public IsMultipleList As Boolean
    Public LastSelectedCode As Object

    Private _NTGroupNames As String()

    ''' <summary>
    ''' Code→text lookup, keyed by the code as a string. AddValue uses it for list controls to turn
    ''' a code into the text that is displayed.
    ''' </summary>
    Public ListValues As New Dictionary(Of String, String)
    Private _PMapp As PMApplication
    ''' <summary>
    ''' The text of name before its first underscore must parse as a PMControlType, e.g.
    ''' "COMBOLIST_Client" gives COMBOLIST. Enum.Parse throws on an unknown prefix. _PMapp and Type
    ''' are set before SetDefaultValue runs, because that method branches on Type and reports
    ''' failures through _PMapp.
    ''' </summary>
    Public Sub New(PMapp As PMApplication, parent As IWorksheet, defRow As IRange, name As String, tabIndex As Integer, table As String, IDfield As String,
                       targetField As String, cell As IRange, defCode As Object, enabled As Boolean)
        _PMapp = PMapp
        With Me
            .Parent = parent
            ._defRow = defRow
            _ivalues = defRow.Worksheet
            _defRowIdx = defRow.Row
            .ControlName = name
            .Type = System.Enum.Parse(GetType(PMControlType), name.Substring(0, name.IndexOf("_")))
            .HasList = (.Type = PMControlType.COMBOLIST Or .Type = PMControlType.CHECKEDLISTBOX)
            .TabIndex = tabIndex
            .TableName = If(String.IsNullOrEmpty(table), String.Empty, table.ToLower)
            ' Brackets are removed and the text is lowercased, so "[Client_ID]" becomes
            ' "client_id". ColumnID and the SQL builders rely on this form.
            .ColumnName = If(String.IsNullOrEmpty(IDfield), String.Empty, IDfield.Replace("[", "").Replace("]", "").ToLower)
            .Cell = cell
            ' The address of the whole merge area is taken, so a merged display cell is reported
            ' as one range. The cached row and column are those of the cell passed in.
            .CellAddress = cell.EntireMergeArea.Address
            _cellIvalues = cell.Worksheet
            _cellRoxIdx = cell.Row
            _cellColIdx = cell.Column
            .SetDefaultValue(defCode, defCode)
            LastID += 1
            .ID = LastID
            ' In a wrapping cell several values appear one per line; otherwise they are joined
            ' with "|".
            _valueSep = If(cell.WrapText, vbCrLf, "|")
            Select Case .Type
                Case PMControlType.TREEVIEW, PMControlType.MULTIPLELIST
                    .IsMultipleList = True
            End Select
        End With
    End Sub
    ''' <summary>
    ''' codes and values are parallel lists, so values needs at least as many items as codes. The
    ''' first item replaces the current content, later items append, and only the last item
    ''' refreshes the sheet, so the cells are written once. An empty list clears the control and
    ''' blanks both cells.
    ''' </summary>
    Public Sub AddValues(codes As List(Of Object), values As List(Of Object))
        _values.Clear()
        If codes.Count > 0 Then
            Dim refresh As Boolean = False
            For j = 0 To codes.Count - 1
                AddValue(codes(j), values(j), refresh, j = codes.Count - 1)
                refresh = True
            Next
        Else
            AddValue(Nothing, Nothing, False)
        End If
    End Sub
    ''' <summary>
    ''' With addValue False the existing entries are dropped first. A null or DBNull code stores
    ''' nothing but still refreshes the sheet, so AddValue(Nothing, Nothing) empties the control.
    ''' The value is resolved in this order: list text from ListValues, then a calendar serial
    ''' number converted to a date, then numeric parsing for integer or float columns. For example,
    ''' "12" becomes 12.0, and unparsable text becomes 0.
    ''' </summary>
    Public Sub AddValue(code As Object, value As Object, Optional addValue As Boolean = False, Optional refreshCellDisplayValue As Boolean = True)
        If addValue = False Then
            _values.Clear()
        End If
        code = If(TypeOf code Is System.DBNull, Nothing, code)
        value = If(TypeOf value Is System.DBNull, Nothing, value)
        If code IsNot Nothing Then
            'get the value corresponding to the code
            If HasList AndAlso ListValues.ContainsKey(CStr(code)) Then
                value = ListValues(CStr(code))
            ElseIf [Type] = PMControlType.CALENDAR AndAlso TypeOf value Is Double Then
                value = Date.FromOADate(CDbl(value))
            Else
                If ColumnType = PMColumnType.type_integer Or ColumnType = PMColumnType.type_float Then
                    Dim dbl As Double = 0
                    Double.TryParse(CStr(value), dbl)
                    value = dbl
                End If
            End If
            ' Assigning by key means a repeated code overwrites its value instead of adding a
            ' second entry.
            _values(code) = value
        End If
        'refresh the cellvalue with the concatenation of the values
        If refreshCellDisplayValue Then
            'code returned by the database for list or text box
            SetControlProperty("AddValue", PMCtlDefCol.ValueRead, GetValueRead())
            ' The codes are always written to the definition row. Only active controls also update
            ' the visible cell.
            If IsActive Then SetControlProperty("AddValue", GetCellDisplayValue())
        End If
    End Sub
    ''' <summary>
    ''' Removing a code that is not present leaves the dictionary unchanged but still rewrites both
    ''' cells.
    ''' </summary>
    Public Sub RemoveValue(code As Object)
        _values.Remove(code)
        SetControlProperty("RemoveValue", PMCtlDefCol.ValueRead, GetValueRead())
        If IsActive Then SetControlProperty("RemoveValue", GetCellDisplayValue())
    End Sub
    ''' <summary>
    ''' Builds the text shown in the cell. A checkbox shows "X" or nothing; a null Value converts to
    ''' False and so shows nothing. Other types show their single value as is. With several values,
    ''' the values are joined: with separator "|" and values A and B, the loop builds "|A|B" and the
    ''' leading separator is cut off, giving "A|B".
    ''' </summary>
    Private Function GetCellDisplayValue() As Object
        If [Type] = PMControlType.CHECKBOX Then
            If Not CBool(Value) Then
                Return ""
            Else
                Return "X"
            End If
        ElseIf [Type] = PMControlType.CALENDAR Then
            ' On the main-table sheet the date 1900-01-01 is treated as no date and shown blank.
            If IsProjectControl Then
                If IsDate(Value) Then
                    Dim d As Date = CDate(Value)
                    Dim refD As Date = New Date(1900, 1, 1)
                    If d = refD Then Return ""
                End If
            End If
            Return If(Value Is Nothing, "", Value)
        ElseIf [Type] = PMControlType.TREEVIEW Then
            ' A throwaway TreeView is built only so that LoadTree and GetTreeText can render the
            ' hierarchy as indented text.
            Dim tw As New TreeView
            LoadTree(tw)
            Return GetTreeText(tw)
        Else
            If Codes.Count < 2 Then
                Return If(Value Is Nothing, "", Value)
            Else
                Dim displayText As String = If([Type] = PMControlType.TREEVIEW, "All", "")
                For Each v As Object In _values.Values
                    displayText &= _valueSep & If([Type] = PMControlType.TREEVIEW, "+ ", "") & CStr(v)
                Next
                If [Type] = PMControlType.TREEVIEW Then Return displayText
                Return If(displayText.Length > 0, displayText.Substring(_valueSep.Length), String.Empty)
            End If
        End If
    End Function
    Public ReadOnly Property ColumnID As String
        Get
            ' Joins table and column with a dot, e.g. "clients" and "number" give
            ' "clients.number". FilterCondition passes this as the relation source.
            Return (TableName & "." & ColumnName).ToLower
        End Get
    End Property
    Public ReadOnly Property SerieValueColumnAlias As String
        Get
            Return If(Not HasList, ColumnAlias, ColumnName.ToLower)
        End Get
    End Property
    ''' <summary>
    ''' Checkbox, calendar and numeric controls pass their first value, or "" when empty. All other
    ''' controls pass their codes joined with "|", e.g. codes A and B give "A|B". An empty
    ''' table-link control passes DBNull.
    ''' </summary>
    Public ReadOnly Property ParameterValue() As Object
        Get
            Select Case [Type]
                Case PMControlType.CHECKBOX, PMControlType.CALENDAR
                    Return If(Value Is Nothing, "", Value)
                Case Else
                    Select Case ColumnType
                        Case PMColumnType.type_integer, PMColumnType.type_float
                            Return If(Value Is Nothing, "", Value)
                        Case Else
                            Dim sCodes As String = String.Empty
                            For Each sCde As String In _values.Keys
                                sCodes = sCodes & "|" & sCde
                            Next
                            sCodes = If(sCodes.Length = 0, String.Empty, sCodes.Substring(1))
                            Return If(ColumnType = PMColumnType.type_tablelink AndAlso String.IsNullOrEmpty(sCodes), DBNull.Value, CObj(sCodes))
                    End Select
            End Select
        End Get
    End Property
    Public Property FieldsDisplay As String
        Get
            Return _fieldsDisplay
        End Get
        Set(ByVal Value As String)
            ' An empty or null setting falls back to ColumnName. The getter returns Nothing until
            ' this setter has run.
            _fieldsDisplay = If(String.IsNullOrEmpty(Value), ColumnName, Value)
        End Set
    End Property
    Private _SQLfieldsDisplay As String
    Public Property SQLFieldsDisplay As String
        Get
            ' Until a value is set, and again after Nothing is set, the field defaults to the
            ' column prefixed with the "p." alias.
            Return If(_SQLfieldsDisplay Is Nothing, "p." & ColumnName, _SQLfieldsDisplay)
        End Get
        Set(ByVal value As String)
            _SQLfieldsDisplay = value
        End Set
    End Property
    Public ReadOnly Property FilterOperator As String
        Get
            ' The operator comes from the FilterConditions column, and an empty cell means "=".
            ' For checked-list and multiple-list controls any operator maps to a set operator:
            ' "<>" or "not in" becomes "not in", and anything else, such as "=", becomes "in".
            Dim fop As String = CStr(_defRow(0, PMCtlDefCol.FilterConditions).Value)
            If fop Is Nothing Then fop = "="
            If [Type] = PMControlType.CHECKEDLISTBOX OrElse [Type] = PMControlType.MULTIPLELIST Then
                fop = fop.ToLower
                fop = If(fop = "<>" OrElse fop = "not in", "not in", "in")
            End If
            Return fop
        End Get
    End Property
    Public Property FilterField As String
        Get
            Return _filterField
        End Get
        Set(ByVal value As String)
            ' On the filters sheet, a control bound to a non-empty table other than the main table
            ' defaults its filter field to "number" when none is given. Otherwise a null becomes
            ' "".
            If String.IsNullOrEmpty(value) AndAlso IsFilterControl AndAlso TableName <> PMDesc.MainTableName AndAlso Not String.IsNullOrEmpty(TableName) Then
                _filterField = "number"
            Else
                _filterField = If(value, "")
            End If
        End Set
    End Property
    Public ReadOnly Property DefaultCode As Object
        Get
            Return _defaultCode
        End Get
    End Property
    Public ReadOnly Property DefaultValue As Object
        Get
            Return _defaultValue
        End Get
    End Property
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _values.Count = 0
        End Get
    End Property
    Private _virtualExpression As String
    Public Property VirtualExpression As String
        Set(ByVal value As String)
            ' Only the form getntuserproperty(a,b…) with at least two comma-separated arguments is
            ' kept. The input is lowercased and the last character is dropped as the closing
            ' bracket. For example, "GetNTUserProperty(Mail,Name)" stores "mail" and "name" in
            ' VirtualParams. Any other text clears the expression, so IsVirtual becomes false.
            value = If(value, "").ToLower
            _virtualExpression = ""
            If value.StartsWith("getntuserproperty(") Then
                Dim startIdx As Integer = "getntuserproperty(".Length
                Dim params = value.Substring(startIdx, value.Length - startIdx - 1).Split(","c)
                If params.Length > 1 Then
                    _virtualExpression = value
                    VirtualParams(0) = params(0).ToLower
                    VirtualParams(1) = params(1).ToLower
                End If
            End If
        End Set
        Get
            Return _virtualExpression
        End Get
    End Property
    Public ReadOnly Property IsVirtual As Boolean
        Get
            ' A virtual control is never enabled; see Enabled.
            Return Not String.IsNullOrEmpty(_virtualExpression)
        End Get
    End Property
    ''' <summary>
    ''' Applies the font settings, then loads the default code as both code and value and records it
    ''' as OldCode. FontStyle, IsHyperlink, ColumnType and ListValues should already be set, because
    ''' the font step and AddValue read them. The sheet's protection is lifted around the formatting
    ''' and restored only if it was on before.
    ''' </summary>
    Public Sub Initialize()
        Dim hasDefValue As Boolean = UnProtectContents()
        Try
            With Me.Cell
                If IsActive Then
                    If Not String.IsNullOrEmpty(FontStyle) Then
                        ' Each letter switches one style independently of case and position, so
                        ' "bi" gives bold and italic, and "" leaves the font untouched.
                        .Font.Bold = FontStyle.ToUpper Like "*B*"
                        .Font.Italic = FontStyle.ToUpper Like "*I*"
                        .Font.Underline = If(FontStyle.ToUpper Like "*U*", UnderlineStyle.[Single], UnderlineStyle.None)
                        .Font.Strikethrough = FontStyle.ToUpper Like "*S*"
                    End If
                    If IsHyperlink Then .Font.Underline = UnderlineStyle.[Single]
                End If
            End With
        Finally
            ProtectContents(hasDefValue)
        End Try
        AddValue(_defaultCode, _defaultCode)
        OldCode = _defaultCode
    End Sub
    Public ReadOnly Property Value As Object
        Get
            ' First entry of _values, or Nothing when the control is empty. Code follows the same
            ' rule for keys.
            Return _values.Values.FirstOrDefault
        End Get
    End Property
    Public ReadOnly Property Code As Object
        Get
            Return _values.Keys.FirstOrDefault
        End Get
    End Property
    Public Sub SetHasBeenSetOnce()
        SetControlProperty("SetHasBeenSetOnce", PMCtlDefCol.HasBeenSetOnce, 1)
    End Sub
    ''' <summary>
    ''' Writes to a column of the definition row through the typed setters. Nothing clears the cell
    ''' through a range. Dates in 1900 are assigned through a range; other dates are stored as OLE
    ''' Automation serial numbers. Values of any other type, such as Boolean, leave the cell
    ''' unchanged. functionName is not used.
    ''' </summary>
    Private Sub SetControlProperty(functionName As String, colIdx As Integer, newValue As Object)
        If newValue Is Nothing Then
            _defRow.Worksheet.Range(_defRowIdx, colIdx).Value = newValue
        ElseIf TypeOf (newValue) Is String Then
            _ivalues.SetText(_defRowIdx, colIdx, CStr(newValue))
        ElseIf TypeOf (newValue) Is Double Then
            _ivalues.SetNumber(_defRowIdx, colIdx, CDbl(newValue))
        ElseIf TypeOf (newValue) Is Integer Then
            _ivalues.SetNumber(_defRowIdx, colIdx, CInt(newValue))
        ElseIf TypeOf (newValue) Is Date Then
            Dim newDate As Date = CDate(newValue)
            If newDate.Year = 1900 Then
                _defRow.Worksheet.Range(_defRowIdx, colIdx).Value = newValue
            Else
                _ivalues.SetNumber(_defRowIdx, colIdx, newDate.ToOADate)
            End If
        ElseIf TypeOf (newValue) Is ValueError Then
            _ivalues.SetError(_defRowIdx, colIdx, CType(CInt(newValue), ValueError))
        End If
    End Sub

    ''' <summary>
    ''' Same dispatch as the overload above, but aimed at the cached row and column of the display
    ''' cell.
    ''' </summary>
    Private Sub SetControlProperty(functionName As String, newValue As Object)
        If newValue Is Nothing Then
            Cell.Value = newValue
        ElseIf TypeOf (newValue) Is String Then
            _cellIvalues.SetText(_cellRoxIdx, _cellColIdx, CStr(newValue))
        ElseIf TypeOf (newValue) Is Double Then
            _cellIvalues.SetNumber(_cellRoxIdx, _cellColIdx, CDbl(newValue))
        ElseIf TypeOf (newValue) Is Integer Then
            _cellIvalues.SetNumber(_cellRoxIdx, _cellColIdx, CInt(newValue))
        ElseIf TypeOf (newValue) Is Date Then
            Dim newDate As Date = CDate(newValue)
            If newDate.Year = 1900 Then
                Cell.Value = newValue
            Else
                _cellIvalues.SetNumber(_cellRoxIdx, _cellColIdx, newDate.ToOADate)
            End If
        ElseIf TypeOf (newValue) Is ValueError Then
            _cellIvalues.SetError(_cellRoxIdx, _cellColIdx, CType(CInt(newValue), ValueError))
        End If
    End Sub
    ''' <summary>
    ''' No entries gives Nothing, which clears the ValueRead column. One numeric entry gives its
    ''' value, or "" if that value is null. One entry of another type gives its code. Several
    ''' entries give every code wrapped in pipes, e.g. codes 3 and 7 give "|3|7|".
    ''' </summary>
    Private Function GetValueRead() As Object
        Dim result As Object = Nothing
        If _values.Count > 0 Then
            If _values.Count > 1 Then
                Dim valueCodes As String = "|"
                For Each key As String In _values.Keys
                    valueCodes &= key & "|"
                Next
                result = If(valueCodes.Length > 1, valueCodes, String.Empty)
            ElseIf ColumnType = PMColumnType.type_float OrElse ColumnType = PMColumnType.type_integer Then
                result = If(Value, "")
            Else
                result = Code
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' The cell is editable only in edit mode, when Enabled, when the control is not BUILT, and
    ''' when it is not a textbox unless it sits on the main-table or filters sheet. Locking takes
    ''' effect only while the sheet is protected, which is why the previous protection state is
    ''' restored afterwards.
    ''' </summary>
    Public Sub SetEditableAndColors(inEditMode As Boolean)
        Dim editable As Boolean = inEditMode AndAlso Enabled AndAlso ([Type] <> PMControlType.TEXTBOX OrElse TableName = PMDesc.MainTableName OrElse IsFilterControl) AndAlso [Type] <> PMControlType.BUILT
        Dim isLocked As Boolean = UnProtectContents()
        Try
            Me.Cell.Locked = Not editable
            ' Outside edit mode, hyperlink controls are drawn blue instead of in their configured
            ' fore colour.
            If Not inEditMode AndAlso IsHyperlink Then
                Me.Cell.Font.Color = Colors.Blue
            Else
                Me.Cell.Font.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(ForeColor)
            End If
            Me.Cell.Interior.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(If(inEditMode AndAlso Enabled, BackColor, BackgroundColorReadMode))
        Finally
            ProtectContents(isLocked)
        End Try
    End Sub
    ''' <summary>
    ''' A checkbox default is parsed as a Boolean, falling back to False. A calendar default is an
    ''' Excel serial number, and a missing code uses 1. If conversion throws, the error is handled
    ''' and a validation failure is recorded. The previous defaults then stay, and they are Nothing
    ''' on the first call.
    ''' </summary>
    Public Sub SetDefaultValue(code As Object, value As Object)
        Try
            Select Case [Type]
                Case PMControlType.CHECKBOX
                    _defaultCode = ProMoPlus.Common.CommonUtility.String2Boolean(CStr(code), False)
                    _defaultValue = _defaultCode
                Case PMControlType.CALENDAR
                    _defaultCode = LorsaTro.Common.CommonUtility.FromExcelDate(CDbl(If(code, 1)))
                    _defaultValue = _defaultCode
                Case Else
                    _defaultCode = code
                    _defaultValue = value
            End Select
        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex)
            _PMapp.AddNotPassedValidation(New PMInvalidDefaultValueException(If(code, ""), ControlName))
        End Try
    End Sub
    Private _parentControl As PMControl

    Public ReadOnly Property Enabled As Boolean
        Get
            ' A control linked to a parent stays disabled until the parent has a code.
            Dim enableParent As Boolean = ParentControl Is Nothing OrElse ParentControl.Code IsNot Nothing
            ' Column 12 is the Enabled column, and an empty cell counts as True. Because of
            ' OrElse, PMColumn is read only for controls off the filters sheet, so it must be set
            ' for those.
            If IsAccessible AndAlso CBool(If(_defRow(0, 12).Value, True)) Then
                Return enableParent AndAlso (IsFilterControl OrElse Not [PMColumn].IsComputed) AndAlso Not IsVirtual
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property ValueRead As Object
        Get
            ' Raw content of column 3 (ValueRead), i.e. what GetValueRead last wrote there.
            Return _defRow(0, 3).Value
        End Get
    End Property
    Public ReadOnly Property OverwriteValue() As Object
        Get
            Return _defRow(0, 13).Value
        End Get
    End Property
    Public Property OldCode As Object
        Get
            ' Column 21 is the OldValue column, written through the same typed dispatch as the
            ' other definition-row properties.
            Return _defRow(0, 21).Value
        End Get
        Set(value As Object)
            SetControlProperty("OldCode", 21, value)
        End Set
    End Property
    Public ReadOnly Property Visible As Boolean
        Get
            ' An empty Visible cell counts as visible.
            Dim v As Object = _defRow(0, 11).Value
            Return If(v Is Nothing, True, CBool(v))
        End Get
    End Property
    Public ReadOnly Property Values As Dictionary(Of Object, Object).ValueCollection
        Get
            Return _values.Values
        End Get
    End Property
    Public ReadOnly Property Codes As Dictionary(Of Object, Object).KeyCollection
        Get
            Return _values.Keys
        End Get
    End Property
    ''' <summary>
    ''' Returns the live dictionary, so changes made through it bypass the sheet refresh that
    ''' AddValue and RemoveValue perform.
    ''' </summary>
    Public ReadOnly Property CodesAndValues As Dictionary(Of Object, Object)
        Get
            Return _values
        End Get
    End Property
    Public Function ContainsValue(value As Object) As Boolean
        Return _values.ContainsValue(value)
    End Function
    ''' <summary>
    ''' Builds the SQL text that follows the column in a WHERE clause. List types give " in (…) "
    ''' over the SQLString of each code, or "" when empty. Calendars compare against the value
    ''' formatted yyyy-MM-ddTHH:mm:ss in the invariant culture. BUILT controls match their code as a
    ''' prefix with LIKE.
    ''' </summary>
    Public ReadOnly Property FilterCondition As String
        Get
            Dim smallestOperator As String = FilterOperator
            Select Case [Type]
                Case PMControlType.CHECKEDLISTBOX, PMControlType.MULTIPLELIST
                    Dim sqlCodes As String = String.Empty
                    For Each cde As String In _values.Keys
                        sqlCodes &= "," & SQLString(cde)
                    Next
                    Return If(sqlCodes.Length = 0, String.Empty, " " & smallestOperator & " (" & sqlCodes.Substring(1) & ") ")
                Case PMControlType.CALENDAR
                    Return " " & smallestOperator & " " & SQLString(String.Format("{0}", CDate(Value).ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))) & " "
                Case PMControlType.BUILT
                    Return " LIKE " & SQLString(CStr(Code) & "%") & " "
                Case PMControlType.TEXTBOX
                    If ColumnType = PMColumnType.type_float Then
                        ' Float text is inserted unquoted, with a decimal comma turned into a
                        ' point, so "3,5" becomes 3.5.
                        Return " " & smallestOperator & " " & CStr(Value).Replace(",", ".") & " "
                    Else
                        ' Text is lowercased and a leading "@" is dropped. With a LIKE operator, *
                        ' and ? become % and _, and a trailing % is added, so "ab?" becomes
                        ' "ab_%".
                        Dim textValue As String = CStr(If(Code, "")).ToLower
                        If textValue.StartsWith("@", StringComparison.Ordinal) Then textValue = textValue.Substring(1)
                        If smallestOperator.ToLower Like "*like*" Then
                            textValue = textValue.Replace("*", "%").Replace("?", "_") & "%"
                        End If
                        Dim sCondition As String = " " & smallestOperator & " " & SQLString(textValue) & " "
                        If ColumnType = PMColumnType.type_multipletablelink Then
                            ' For multiple table links the condition is applied to the linked
                            ' table's number through list_relations rows whose source is this
                            ' control's ColumnID.
                            Return String.Format("EXISTS(SELECT * FROM list_relations r JOIN {0} t ON t.id = r.lid and r.source = {1} WHERE r.pid = p.id AND t.number {2})", TableName, SQLString(ColumnID), sCondition)
                        Else
                            Return sCondition
                        End If
                    End If
                Case Else
                    Return " " & smallestOperator & " " & SQLString(CStr(Code)) & " "
            End Select
        End Get
    End Property
    Public ReadOnly Property IsProjectControl As Boolean
        Get
            ' The control counts as a project control when its sheet is named like the main table,
            ' compared in lower case; IsFilterControl tests for the "filters" sheet the same way.
            Return DirectCast(Parent, ISheet).Name.ToLower = PMDesc.MainTableName
        End Get
    End Property
    Public ReadOnly Property IsFilterControl As Boolean
        Get
            Return DirectCast(Parent, ISheet).Name.ToLower = "filters"
        End Get
    End Property
    ''' <summary>
    ''' The list (table) the control takes its values from; controls of one list share it.
    ''' </summary>
    Public ReadOnly Property ListID As String
        Get
            Return TableName
        End Get
    End Property

    ''' <summary>
    ''' The control's values are looked up under the choice of its parent control.
    ''' </summary>
    Public ReadOnly Property IsRangeLookup As Boolean
        Get
            Return ParentControl IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsBuiltInGroupControl As Boolean
        Get
            ' Both group controls are recognised by exact, case-sensitive control name.
            ' IsBuiltInControl adds the BUILT_IN_ID control to that set.
            Return ControlName = "BUILT_IN_USERGROUP" OrElse ControlName = "BUILT_IN_FILTERGROUP"
        End Get
    End Property
    Public ReadOnly Property IsBuiltInControl As Boolean
        Get
            Return ControlName = "BUILT_IN_USERGROUP" OrElse ControlName = "BUILT_IN_FILTERGROUP" OrElse ControlName = "BUILT_IN_ID"
        End Get
    End Property
    Public ReadOnly Property IsAccessible() As Boolean
        Get
            ' A non-confidential control is always accessible. A confidential one is accessible
            ' only to users with the Projects permission.
            Return Not IsConfidential OrElse _PMapp.CurrentUser.HasUserPermission(PMUserPermission.Projects)
        End Get
    End Property
    ''' <summary>
    ''' Returns the protection state found and turns protection off. Passing that result to
    ''' ProtectContents turns protection back on only if it was on, so a sheet that started
    ''' unprotected stays unprotected.
    ''' </summary>
    Private Function UnProtectContents() As Boolean
        Dim parentLockState As Boolean = Parent.ProtectContents
        If parentLockState Then Parent.ProtectContents = False
        Return parentLockState
    End Function
    Private Sub ProtectContents(locked As Boolean)
        If locked Then Parent.ProtectContents = True
    End Sub
    Public ReadOnly Property ForeColor As System.Drawing.Color
        Get
            Try
                ' An empty colour cell gives Black, and any failure in reading or parsing the
                ' colour also falls back to Black. BackColor does the same with White.
                Return GetControlColor(PMCtlDefCol.ForeColor, "Black")
            Catch
                Return System.Drawing.Color.Black
            End Try
        End Get
    End Property
    Public ReadOnly Property BackColor As System.Drawing.Color
        Get
            Try
                Return GetControlColor(PMCtlDefCol.BackColor, "White")
            Catch
                Return System.Drawing.Color.White
            End Try
        End Get
    End Property
    Private Function GetControlColor(colorColIdx As Integer, defaultColorName As String) As System.Drawing.Color
        ' Spaces are removed first, so "RGB 255, 128, 0" becomes "RGB255,128,0" and splits into
        ' 255, 128 and 0. Text not starting with "RGB" is looked up as a colour name. Parts that
        ' do not convert throw, and the callers catch that.
        Dim colorDisplayed As String = CStr(If(_defRow(0, colorColIdx).Value, defaultColorName)).Replace(" ", "")
        If colorDisplayed.ToUpper.StartsWith("RGB") Then
            Dim rgbParts() As String = colorDisplayed.Substring(3).Split(","c)
            Return System.Drawing.Color.FromArgb(Convert.ToInt32(rgbParts(0)), Convert.ToInt32(rgbParts(1)), Convert.ToInt32(rgbParts(2)))
        Else
            Return System.Drawing.Color.FromName(colorDisplayed)
        End If
    End Function
    Public ReadOnly Property ParentControl As PMControl
        Get
            ' Resolved by name on first access and cached. While the lookup returns Nothing, it is
            ' retried on every access.
            If Not String.IsNullOrEmpty(LinkedToControl) AndAlso _parentControl Is Nothing Then
                _parentControl = PMDesc.GetPMControldByName(LinkedToControl)
            End If
            Return _parentControl
        End Get
    End Property
    ''' <summary>
    ''' Column offsets within the definition row. Some getters use the literal numbers 3, 11, 12, 13
    ''' and 21, which match ValueRead, Visible, Enabled, OverwriteValue and OldValue.
    ''' </summary>
    Public Enum PMCtlDefCol
        Name = 0
        TabIndex = 1
        Size = 2
        ValueRead = 3 'code par projet if list - text if text
        Table = 4
        IDfieldInProjects = 5
        FieldDisplayed = 6 'field1 concat
        Serie = 7 'alias of fieldDisplayed
        DefaultValue = 8
        Mandatory = 9
        LinkedToControl = 10 'must be a kind of list
        Visible = 11
        Enabled = 12
        OverwriteValue = 13
        HasBeenSetOnce = 14
        BackColor = 15
        ForeColor = 16
        FontStyle = 17 'BIU
        FilterConditions = 18
        IsConfidential = 19
        VirtualExpression = 20
        OldValue = 21
        IsChanged = 22
        FilterField = 23
    End Enum
    Public Property NTGroupNames As String()
        Get
            Return _NTGroupNames
        End Get
        Set(ByVal Value As String())
            _NTGroupNames = Value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return ControlName & " (" & ColumnName & ")"
    End Function
    ''' <summary>
    ''' Adds two root nodes, keyed "0" and "-2". The first pass puts every code whose tree ID is at
    ''' least 1 under one of the two roots, depending on whether its parent ID is a participating
    ''' unit. The second pass moves each node with a positive parent ID under the node keyed by that
    ''' parent, searching the whole tree. Two passes are needed because a child can come before its
    ''' parent in the dictionary. Finally the last selected code, if found, becomes the selected
    ''' node.
    ''' </summary>
    Public Sub LoadTree(tw As TreeView)
        tw.BeginUpdate()
        Dim treeID, treeParentID As Integer
        Dim nodeList() As TreeNode
        Dim participatingNode As TreeNode = tw.Nodes.Add("0", "Participating")
        Dim nonParticipatingNode As TreeNode = tw.Nodes.Add("-2", "Non participating")

        For Each x In CodesAndValues
            TreeViewUtility.GetTreeIDandParentID(CStr(x.Key), treeID, treeParentID)
            If treeID >= 1 Then
                If UCC.IsParticipatingBU(treeParentID) Then
                    participatingNode.Nodes.Add(CStr(treeID), CStr(x.Value))
                Else
                    nonParticipatingNode.Nodes.Add(CStr(treeID), CStr(x.Value))
                End If
            End If
        Next
        For Each x In CodesAndValues
            TreeViewUtility.GetTreeIDandParentID(CStr(x.Key), treeID, treeParentID)
            If treeID >= 1 Then
                If treeParentID > 0 Then
                    Dim directChild() As TreeNode = tw.Nodes.Find(CStr(treeID), True)
                    nodeList = tw.Nodes.Find(CStr(treeParentID), True)
                    If directChild.Count > 0 AndAlso nodeList.Count > 0 Then
                        participatingNode.Nodes.Remove(directChild(0))
                        nodeList(0).Nodes.Add(directChild(0))
                    End If
                End If
            End If
        Next
        tw.ExpandAll()
        If Not String.IsNullOrEmpty(CStr(LastSelectedCode)) Then
            nodeList = tw.Nodes.Find(CStr(LastSelectedCode), True)
            If nodeList.Count > 0 Then tw.SelectedNode = nodeList(0)
        End If
        tw.EndUpdate()
    End Sub
    ''' <summary>
    ''' Renders the nodes depth-first, one per line. Each line is indented two spaces per level plus
    ''' two more. Non-root nodes get "+-- " when they have children and "--- " otherwise, so a leaf
    ''' one level down reads "    --- Name".
    ''' </summary>
    Private Function GetTreeText(tw As TreeView) As String
        Dim treeText As String = ""
        For Each x As TreeNode In tw.Nodes
            AddTreeNodeText(x, treeText)
        Next
        Return treeText
    End Function
    Private Sub AddTreeNodeText(tn As TreeNode, ByRef treeText As String)
        Dim indentSpaces As String = ""
        For i = 0 To tn.Level
            indentSpaces &= "  "
        Next
        If tn.Parent IsNot Nothing Then
            indentSpaces &= If(tn.Nodes.Count > 0, "+", "-")
            indentSpaces &= "-- "
        End If
        treeText &= If(treeText = "", "", vbCrLf) & indentSpaces & tn.Text
        For Each ch As TreeNode In tn.Nodes
            AddTreeNodeText(ch, treeText)
        Next
    End Sub
End Class
