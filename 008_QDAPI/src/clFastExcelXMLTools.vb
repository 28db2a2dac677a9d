' Reads workbook metadata, namely the defined names and the sheet names, from a spreadsheet file
' through the Open XML SDK. The constructor opens the package and keeps its workbook part, which
' each query reads. Dispose must be called last: it saves the workbook if the file was opened
' writable, then closes the file.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Namespace QDAPI
    Public Class clFastExcelXMLTools

        Private _Document As SpreadsheetDocument = Nothing
        Private _wbPart As WorkbookPart = Nothing
        ''' <summary>
        ''' Set once in the constructor, and read only by Dispose to decide whether to save.
        ''' </summary>
        Private _OpenForReadAndWrite As Boolean = False

        Public Sub New(WorkbookFullPath As String, Optional OpenForReadAndWrite As Boolean = False)
            'Open the workbook part 
            _Document = SpreadsheetDocument.Open(WorkbookFullPath, OpenForReadAndWrite)
            _wbPart = _Document.WorkbookPart
            _OpenForReadAndWrite = OpenForReadAndWrite
        End Sub

        ''' <summary>
        ''' Callers call this explicitly, and the file stays open until they do.
        ''' </summary>
        Public Sub Dispose()
            If _OpenForReadAndWrite Then
                _wbPart.Workbook.Save()
            End If
            _Document.Dispose()
        End Sub

        Public Structure DefinedNameInfo
            Dim Name As String
            Dim Comment As String
            Dim RefersTo As String
        End Structure
        Public Function GetAllNames(Optional NameMustStartWith As String = "") As Dictionary(Of String, DefinedNameInfo)
            Dim res As New Dictionary(Of String, DefinedNameInfo)
            ' Both sides are lowercased, so the prefix match ignores case, and an empty prefix
            ' accepts every name. For example, "ab" matches "AB_Total".
            Dim mNameMustStartWith As String = NameMustStartWith.ToLower
            Dim DefinedNames As DefinedNames = _wbPart.Workbook.DefinedNames
            ' A workbook with no defined names returns an empty dictionary instead of failing.
            If DefinedNames IsNot Nothing Then
                For Each dname As DefinedName In DefinedNames
                    If mNameMustStartWith = "" OrElse dname.Name.Value.ToLower.StartsWith(mNameMustStartWith) Then
                        Dim info As New DefinedNameInfo
                        With info
                            If IsNothing(dname.Comment) Then
                                .Comment = ""
                            Else
                                .Comment = CStr(dname.Comment)
                            End If
                            .Name = dname.Name.Value
                            ' The element's inner text is the formula the name refers to, such as
                            ' Sheet1!$A$1.
                            .RefersTo = dname.Text
                        End With
                        ' Keys keep the name's stored case, unlike the prefix match.
                        ' A name defined on several sheets keeps only its first definition.
                        If Not res.ContainsKey(dname.Name.Value) Then
                            res.Add(dname.Name.Value, info)
                        End If
                    End If
                Next
            End If
            Return res
        End Function

        Public Function GetAllSheetNames() As List(Of String)
            Dim res As New List(Of String)
            ' Names come back in the order the workbook lists its sheets.
            For Each i As DocumentFormat.OpenXml.Spreadsheet.Sheet In _wbPart.Workbook.Sheets
                res.Add(i.Name)
            Next
            Return res
        End Function

    End Class
End Namespace
