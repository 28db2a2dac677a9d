' Holds one column definition from the descriptor: its table, type, size, default value, display
' rules, permission, and any computed or virtual expression. The constructor normalises the type
' name, takes the next id from a shared counter, and converts the default value for that type.
' Several setters read fields assigned earlier (TableName, ColumnName, ColumnType), so assignment
' order matters, and DisplayOrder also looks up its table in PMDesc. As a Structure it is copied
' by value, so an edited copy must be stored back wherever it is kept.
Imports ProMoPlus.Common


Public Structure PMColumn
    ''' <summary>
    ''' Permission levels parsed from the R, W and RW codes; None (-1) means no entry is allowed.
    ''' </summary>
    Enum AllowEntryE
        None = -1
        Read_Only = 0
        Read_Write = 1
        Delete_Only = 2
        Write_Only = 3
    End Enum

    Dim TableName As String
    Dim ColumnName As String
    Dim ID As Integer
    Dim ColumnId As String
    Dim ColumnAlias As String
    ''' <summary>
    ''' Shared by every instance and incremented by each constructor call, so ids are unique and
    ''' sequential for the process.
    ''' </summary>
    Shared LastID As Integer
    Dim ShownFieldName As String
    Dim FieldSize As Integer 'Real size of the field
    Dim ColumnType As PMColumnType '( type_integer,type_varchar , type_date , type_boolean, type_float)
    ''' <summary>
    ''' The 'The columns displayed for each related table' field of the
    ''' Model_Fields tab of the PM Descriptor file
    ''' Only table and tablelink columns can be displayed.
    ''' Default value = ColumnName, except for collection columns, where it's Number.
    ''' </summary>
    Private _fieldsDisplay As String
    Dim RelatedTable As String
    Dim Index As String
    Dim DefaultValue As Object 'Default value 
    Dim SQLFieldsDisplay As String
    Dim TableAlias As String
    Dim HasList As Boolean
    Dim ColumnWidth As Integer
    Dim IsConfidential As Boolean
    Dim QDVPermission As AllowEntryE
    Dim IsHyperlink As Boolean
    Dim SerieName As String
    Dim ComputedExpression As String
    ''' <summary>
    ''' Two lower-cased parameters taken from a GetNTUserProperty expression.
    ''' </summary>
    Dim VirtualParams() As String
    Dim IsQuickSearchEnabled As Boolean

    Private _PMapp As PMApplication
    Private _virtualExpression As String
    Private _displayOrder As Integer
    Dim HAlign As SpreadsheetGear.HAlign
    Dim Format As String

    ''' <summary>
    ''' This field represents the order in which the column is displayed
    ''' in the description file
    ''' </summary>
    Property DisplayOrder() As Integer
        Get
            Return _displayOrder
        End Get
        Set(ByVal value As Integer)
            _displayOrder = value
            ' Needs TableName set and that table already present in PMDesc.PMtables.
            Dim pmtable As PMTable = PMDesc.PMtables(Me.TableName)

            ' Built-in columns other than ltlabel in internal or virtual tables are forced to 0.
            ' The exception is users and xlreports, which keep their value for every column except
            ' number. In ordinary tables, number given 0 becomes 1. A non-built-in column outside
            ' the main table given 0 also becomes 1.
            If PMApplication.IsBuiltInColumn(ColumnName) AndAlso ColumnName <> "ltlabel" Then 'Ltlabel is not displayed in the description file
                If (pmtable.IsInternalTable OrElse pmtable.IsVirtualTable) Then
                    If ColumnName = "number" Then
                        _displayOrder = 0
                    Else
                        Select Case pmtable.TableName
                            Case ListTableEnum.users.ToString, ListTableEnum.xlreports.ToString
                            Case Else
                                _displayOrder = 0
                        End Select
                    End If
                Else
                    If value = 0 AndAlso ColumnName = "number" Then
                        _displayOrder = 1
                    End If
                End If
            Else
                If value = 0 AndAlso TableName <> PMDesc.MainTableName Then
                    _displayOrder = 1
                End If
            End If
        End Set
    End Property

    Property FieldsDisplay() As String
        Get
            Return _fieldsDisplay
        End Get
        Set(ByVal value As String)
            ' An empty value falls back to ColumnName for non-link types and to "number" for
            ' tablelink; an empty multipletablelink keeps the empty value. ColumnType and
            ' ColumnName must be set first.
            If String.IsNullOrEmpty(value) AndAlso Not (ColumnType = PMColumnType.type_tablelink Or ColumnType = PMColumnType.type_multipletablelink) Then 'Double check we are not in a main table or a lookup table. There display should be the column name
                _fieldsDisplay = ColumnName
            ElseIf String.IsNullOrEmpty(value) AndAlso ColumnType = PMColumnType.type_tablelink Then
                'Temporary fix: if no columns displayed for a collection column, it should automatically display the number column
                'The recommended fix from the standpoint of the template should be to generate an error if no column is displayed
                _fieldsDisplay = "number"
            Else
                _fieldsDisplay = value
            End If
        End Set
    End Property

    Public ReadOnly Property IsProjectColumn() As Boolean
        Get
            Return TableName.ToLower = PMDesc.MainTableName
        End Get
    End Property
    Public ReadOnly Property IsFilterColumn() As Boolean
        Get
            Return TableName.ToLower = "filters"
        End Get
    End Property
    Public ReadOnly Property IsComputed() As Boolean
        Get
            Return Not String.IsNullOrEmpty(ComputedExpression)
        End Get
    End Property

    ''' <summary>
    ''' Gives ColumnName in both branches.
    ''' </summary>
    Public ReadOnly Property SerieValueColumnName() As String
        Get
            If Not HasList Then
                Return ColumnName
            Else
                Return ColumnName

            End If
        End Get
    End Property
    Public ReadOnly Property SerieValueColumnAlias() As String
        Get
            ' The alias is used only for columns without a list, and not for ntaccount columns
            ' other than number. For example, ntaccount.email gives "email", while
            ' ntaccount.number gives its alias.
            If Not HasList AndAlso Not (TableName = "ntaccount" AndAlso ColumnName <> "number") Then
                Return ColumnAlias
            Else
                Return ColumnName
            End If
        End Get
    End Property

    Public Property VirtualExpression() As String
        Get
            Return _virtualExpression
        End Get
        Set(ByVal value As String)
            ' Null becomes empty and everything is lower-cased. Clearing first means any value
            ' that does not match leaves IsVirtual False.
            value = If(value, "").ToLower
            _virtualExpression = ""
            'GetNTUserProperty(groundid_directory,property direction:=E)

            If value.StartsWith("getntuserproperty(") Then
                Dim openParCount As Integer = "getntuserproperty(".Length
                Dim params() As String 'params(0) = property, params(1) = parameter
                ' Drops the prefix and the last character. For example,
                ' "getntuserproperty(mail,x)" becomes "mail,x", which splits into mail and x.
                ' Fewer than two parts leaves the expression empty.
                Dim strParams As String = value.Substring(openParCount, value.Length - openParCount - 1)
                params = strParams.Split(","c)
                If params.Length > 1 Then
                    _virtualExpression = value
                    Me.VirtualParams = New String() {params(0).ToLower, params(1).ToLower}
                End If
            End If

        End Set
    End Property
    Public ReadOnly Property IsVirtual() As Boolean
        Get
            Return Not String.IsNullOrEmpty(VirtualExpression)
        End Get
    End Property

    Public Sub New(ByVal PMapp As PMApplication, ByVal colName As String, ByVal colID As String, ByVal shownFieldName As String, ByVal colType As String, ByVal fieldSize As Integer, ByVal defaultValue As Object)
        _PMapp = PMapp
        Me.ColumnName = colName
        Me.ColumnId = colID
        Me.ShownFieldName = If(shownFieldName, colName)

        ' Maps descriptor type names onto PMColumnType: datetime becomes date, and text and
        ' hyperlink become varchar, with hyperlink also setting IsHyperlink.
        If colType = "datetime" Then
            colType = "date"
        End If
        If colType = "text" OrElse colType = "hyperlink" Then
            If colType = "hyperlink" Then
                Me.IsHyperlink = True
            End If
            colType = "varchar"
        End If
        ' Enum.Parse is case-sensitive and throws for any name that has no matching type_ member.
        Me.ColumnType = CType([Enum].Parse(GetType(PMColumnType), "type_" & colType), PMColumnType)

        Me.FieldSize = fieldSize
        ' A varchar with a size below 1 gets 250.
        If Me.ColumnType = PMColumnType.type_varchar AndAlso Me.FieldSize < 1 Then
            Me.FieldSize = 250
        End If
        LastID += 1
        Me.ID = LastID
        ' Must follow the ColumnType assignment, because the conversion switches on it.
        Me.DefaultValue = GetDefaultValue(defaultValue)
    End Sub

    ''' <summary>
    ''' Converts the descriptor's default per type. An empty value gives Excel serial 1 for dates, 0
    ''' for numbers, "" for varchar and False for booleans. Link and memo types fall through to
    ''' Nothing. A failed conversion is logged and recorded as a validation error on the
    ''' application, and Nothing is returned.
    ''' </summary>
    Private Function GetDefaultValue(ByVal code As Object) As Object
        Try
            Select Case Me.ColumnType
                Case PMColumnType.type_boolean
                    Return CommonUtility.String2Boolean(CStr(code), False)
                Case PMColumnType.type_date
                    Return LorsaTro.Common.CommonUtility.FromExcelDate(CDbl(If(code, 1)))
                Case PMColumnType.type_float
                    Return CDbl(If(code, 0.0))
                Case PMColumnType.type_integer
                    Return CInt(If(code, 0))
                Case PMColumnType.type_tablelink
                Case PMColumnType.type_multipletablelink
                Case PMColumnType.type_varchar
                    Return If(code, "")
                Case PMColumnType.type_memo
                Case Else
            End Select
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
            _PMapp.AddNotPassedValidation(New PMInvalidDefaultValueException(If(code, ""), Me.ColumnId))
        End Try
        Return Nothing
    End Function

    Overrides Function ToString() As String
        ' Gives the "table.column" id.
        Return Me.ColumnId
    End Function
End Structure
