Imports System.IO
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports System.Runtime.Serialization.Formatters.Binary

Namespace QDAPI
''' <summary>
''' Marked serializable so the whole object, including its field list, can pass through
''' BinaryFormatter.
''' </summary>
<Serializable()> Public Class InputFields
    ''' <summary>
    ''' One captured input. It is either a named cell (FieldName set, sheet index -1, address empty)
    ''' or a cell linked to a form control (sheet index and address set, FieldName empty). Value is
    ''' the cell value at capture time.
    ''' </summary>
    <Serializable()> Public Class InputField
        Public CtrlSheetIdx As Integer = -1
        Public CtrlAddress As String = ""
        Public FieldName As String = ""
        Public Value As Object = Nothing
    End Class
    Public Fields As List(Of InputField)
    ''' <summary>
    ''' Assigned the number 1, which VB converts implicitly to the string "1".
    ''' </summary>
    Public Version As String = 1
    Public Sub New()
        Fields = New List(Of InputField)
    End Sub

    ''' <summary>
    ''' Returns the BinaryFormatter bytes of this object, or Nothing after showing the error message
    ''' if serialization fails; the stream is closed either way.
    ''' </summary>
    Public Function Serialize() As Byte()
        'Convert parameter values to a binary stream
        Dim ms As New System.IO.MemoryStream
        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try
            bf.Serialize(ms, Me)
            Serialize = ms.ToArray
        Catch ex As Exception
            Common.MyMsgBoxForAPI(ex.Message, MsgBoxStyle.Exclamation, "", Nothing)
            Serialize = Nothing
        Finally
            ms.Close()
        End Try
        Exit Function
    End Function
    ''' <summary>
    ''' Unlike Serialize, failures are not caught: a bad or wrong-typed blob throws to the caller,
    ''' while the stream is still closed.
    ''' </summary>
    Public Shared Function Deserialize(blob As Byte()) As InputFields
        'Convert binary stream to parameter value
        Dim ms As New System.IO.MemoryStream(blob)
        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try
            Return DirectCast(bf.Deserialize(ms), InputFields)
        Finally
            ms.Close()
        End Try
    End Function

    Public Shared Function GetLinkedCell(shape As Shapes.IShape) As IRange
        Try
            If shape.Type = ShapeType.FormControl Then
                Dim LinkedCellAddress As String = ""
                ' Reading LinkedCell has its own handler, so a control that throws here is treated
                ' as having no linked cell.
                Try
                    LinkedCellAddress = shape.ControlFormat.LinkedCell
                Catch ex As Exception
                End Try
                If LinkedCellAddress <> "" Then
                    Try
                        Dim cell As IRange = Nothing
                        ' A qualified address is split at "!" and single quotes are trimmed from
                        ' the sheet name, so "'Cost Sheet'!B4" resolves to B4 on sheet "Cost
                        ' Sheet". An unqualified address resolves on the control's own sheet.
                        If LinkedCellAddress.Contains("!") Then
                            Dim strs() As String = LinkedCellAddress.Split("!")
                            cell = shape.Sheet.Workbook.Worksheets(strs(0).Trim("'"c)).Cells(strs(1))
                        Else
                            cell = DirectCast(shape.Sheet, IWorksheet).Cells(LinkedCellAddress)
                        End If
                        Return cell
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End If
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Appends to Fields without clearing it, so calling it twice on the same object duplicates
    ''' entries.
    ''' </summary>
    Public Sub GetFieldsFromWorkbook(ByVal wbook As IWorkbook)
        For Each nName As IName In wbook.Names
            If nName.Name.StartsWith("QDV_Input_") Then
                Dim cell As IRange = nName.RefersToRange
                If Not cell Is Nothing Then
                    If Not cell.Locked Then ' Do not export locked cells/names
                        Dim input As New InputField
                        input.FieldName = nName.Name
                        input.Value = cell.Value
                        Fields.Add(input)
                    End If
                End If
            End If
        Next
        For Each sheet As IWorksheet In wbook.Worksheets
            For Each shape As IShape In sheet.Shapes
                If shape.Type = ShapeType.FormControl Then
                    ' The five listed control types fall through to the linked-cell capture; any
                    ' other control type skips to the next shape.
                    Select Case shape.FormControlType
                        Case FormControlType.CheckBox
                        Case FormControlType.OptionButton
                        Case FormControlType.ComboBox
                        Case FormControlType.DropDown
                        Case FormControlType.ListBox
                        Case Else
                            Continue For
                    End Select
                    Dim irange As IRange = InputFields.GetLinkedCell(shape)
                    If Not irange Is Nothing Then
                        Dim inp As New InputField
                        ' Linked-cell fields are identified by sheet index and address rather than
                        ' by a name.
                        inp.CtrlSheetIdx = irange.Worksheet.Index
                        inp.CtrlAddress = irange.Address
                        inp.Value = irange.Value
                        Fields.Add(inp)
                    End If
                End If
            Next
        Next
    End Sub
End Class
End Namespace
