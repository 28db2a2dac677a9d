' Refreshes the localized display names stored for the estimate's minutes columns. Each column in
' VarColsMinutes is mapped to a key in Common.DefaultColumnsSettings. For each requested language,
' the resource string "Field_" plus that key is merged into the column's multi-language shown
' name, and material or workforce columns also get their parent and set-of-fields names merged.
' The three names are written to MincolsDefinition through one reused command. Afterwards
' mustrecord is set and the column map is rebuilt from GetColumnDefinitionMap.
Imports System.Data.SQLite
Imports Stimulsoft.Report
Imports System.Transactions
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports System.Globalization
Imports System.Text
Imports System.Data
Imports Newtonsoft.Json
Imports GemBox.Document
Imports GemBox.Spreadsheet

Namespace QDAPI
Partial Class Estimate
    Implements IDisposable



    Public Sub UpdateShownNames(ByVal languages As List(Of String), ByVal Overwrite As Boolean, Optional ByVal ForThisColumnIDOnly As String = "")


        ' Keyed by ColumnId. Add throws if the default settings contain the same ColumnId twice.
        Dim coldefinitions As New Dictionary(Of String, ColumnDefiner)
        For Each coldef In Common.DefaultColumnsSettings
            coldefinitions.Add(coldef.ColumnId, coldef)
        Next
        Using CmdUpdateColumns As New SQLiteCommand("Update MincolsDefinition Set ShownFieldName = @ShownFieldName, ParentName = @ParentName, SetOfFieldName = @SetOfFieldName Where ColumnID = @ColumnID", EstimateConnection)
        ' The parameters start empty and are only declared here; their values are reassigned for
        ' each matching column before every ExecuteNonQuery.
        Common.AddParameter2Cmd(CmdUpdateColumns, "@ShownFieldName", DbType.String, 8, "")
        Common.AddParameter2Cmd(CmdUpdateColumns, "@ParentName", DbType.String, 8, "")
        Common.AddParameter2Cmd(CmdUpdateColumns, "@SetOfFieldName", DbType.String, 8, "")
        Common.AddParameter2Cmd(CmdUpdateColumns, "@ColumnID", DbType.String, 8, "")


        For Each col In VarColsMinutes.Values
            ' An empty filter processes every column; otherwise only the column whose ColumnId
            ' matches exactly.
            If ForThisColumnIDOnly <> "" AndAlso col.ColumnId <> ForThisColumnIDOnly Then
                Continue For
            End If
            Dim columnName As String = col.ColumnId
            Dim ColumnID As String = columnName
            Dim UseReservedToo As Boolean = False
            Dim ColumnNameKind As String = ""
            Dim Shownname As String = col.ShownFieldName
            Dim ParentName As String = col.ParentName
            Dim SetOfFieldsName As String = col.SetOfFieldName
            Dim Suffix As String = ""

            If col.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                ' Extended description and unit columns share one resource key, and the remainder
                ' of the name becomes a visible suffix. Example: "DESCRIPTION_EN_US" gives Suffix
                ' "EN-US" and ColumnID "Description".
                If columnName.StartsWith("Description".ToUpper & "_") Then
                    Suffix = columnName.Replace("Description".ToUpper & "_", "").Replace("_", "-")
                    ColumnID = "Description"
                ElseIf columnName.StartsWith("Unit".ToUpper & "_") Then
                    Suffix = columnName.Replace("Unit".ToUpper & "_", "").Replace("_", "-")
                    ColumnID = "Unit"
                End If
            ElseIf col.SetOfFields <> "" Then
                ' The table kind decides which generic prefix replaces the column's set-of-fields
                ' prefix, so that many concrete columns resolve to one default definition.
                Select Case col.FromWhichTable
                    Case FromWhichTableEnum.DataMinutesMT, FromWhichTableEnum.MaterialKind, FromWhichTableEnum.VirtualMT
                        ColumnNameKind = "MATERIAL_"
                    Case FromWhichTableEnum.DataMinutesWF, FromWhichTableEnum.Workforce, FromWhichTableEnum.VirtualWF
                        ColumnNameKind = "WORKFORCE_"
                    Case FromWhichTableEnum.DataMinutesPL, FromWhichTableEnum.DataMinutesPLDetail, FromWhichTableEnum.WorkForcePL
                        ' Planner columns split by the data type of their set of fields: numeric
                        ' sets use PLANNERM_, all others use PLANNERW_.
                        If Me.GetSetOfFieldInfo(col.SetOfFields).DataType = ColumnDefiner.ValueTypeEnum.NumericFieldType Then
                            ColumnNameKind = "PLANNERM_"
                        Else
                            ColumnNameKind = "PLANNERW_"
                        End If
                    Case FromWhichTableEnum.Currency
                        ' Currency columns are classified by the ending of HardColumnName;
                        ' anything not ending in MT or WF is treated as a numeric planner column.
                        If col.HardColumnName.EndsWith("MT") Then
                            ColumnNameKind = "MATERIAL_"
                        ElseIf col.HardColumnName.EndsWith("WF") Then
                            ColumnNameKind = "WORKFORCE_"
                        Else
                            ColumnNameKind = "PLANNERM_"
                        End If
                    Case Else
                        ' Columns that have a set of fields but come from any other table kind are
                        ' left untouched and never written.
                        Continue For
                End Select

                ' Parent and set-of-fields names are only relocalized when the column name already
                ' carries the MATERIAL_ or WORKFORCE_ prefix itself.
                If columnName.StartsWith(ColumnNameKind) Then
                    If ColumnNameKind = "MATERIAL_" OrElse ColumnNameKind = "WORKFORCE_" Then
                        UseReservedToo = True
                    End If
                End If
                ' Example: SetOfFields "MT1" with column "MT1_PRICE" and kind "MATERIAL_" gives
                ' ColumnID "MATERIAL_PRICE".
                ColumnID = columnName.Replace(col.SetOfFields & "_", ColumnNameKind)
                If ColumnNameKind = "PLANNERM_" OrElse ColumnNameKind = "PLANNERW_" Then
                    If Not coldefinitions.ContainsKey(ColumnID) Then
                        'We can not find the PLANNERW_ definition in DefaultColumns (Many planners have numerical values, not only those that have numbers for labor cost ), we default to the generic PLANNER.
                        ColumnID = columnName.Replace(col.SetOfFields & "_", "PLANNER_")
                    End If
                End If
            End If
            ' Columns whose derived key has no default definition keep their stored names and get
            ' no database update.
            If coldefinitions.ContainsKey(ColumnID) Then
                Dim colDef = coldefinitions.Item(ColumnID)
                Dim localestring As String
                For Each ln In languages
                    ' The CultureInfo constructor throws for a culture name it does not recognise,
                    ' which aborts the whole update.
                    Dim ln2 As New CultureInfo(ln)

                    If colDef.Allowed = 1 And colDef._ReservedForSystem = False Then
                        ' The lookup uses the derived ColumnID, not the column's own id, so
                        ' related columns share one translation.
                        localestring = My.Resources.ResourceManager.GetString("Field_" & ColumnID, ln2)
                        ' A missing resource shows an error and leaves this language unchanged,
                        ' while an empty resource is skipped silently.
                        If localestring Is Nothing Then
                            Common.MyMsgBoxForAPI(String.Format(My.Resources.ResourceNameDoesNotExist, col.ColumnId), MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
                        ElseIf localestring <> "" Then
                            If Suffix <> "" Then
                                localestring += "(" & Suffix & ")"
                            End If
                            ' Shownname starts from the stored value and accumulates each language
                            ' in turn; Overwrite is passed on to decide whether existing text for
                            ' that language is replaced.
                            Shownname = LocaliseUserSettingsAPI.WriteLocalizedStringToMultiLanguage(localestring, Shownname, ln, Overwrite)
                        End If
                    End If
                    If UseReservedToo = True Then
                        ' The switch is on the definition's SetOfFields, not the column's. Any
                        ' value other than MATERIAL or WORKFORCE leaves both names as they are.
                        Select Case colDef.SetOfFields
                            Case "MATERIAL"
                                ParentName = LocaliseUserSettingsAPI.WriteLocalizedStringToMultiLanguage(My.Resources.ResourceManager.GetString("MATERIAL", ln2), ParentName, ln, Overwrite)
                                SetOfFieldsName = LocaliseUserSettingsAPI.WriteLocalizedStringToMultiLanguage(My.Resources.ResourceManager.GetString("MATERIAL", ln2), SetOfFieldsName, ln, Overwrite)
                            Case "WORKFORCE"
                                ParentName = LocaliseUserSettingsAPI.WriteLocalizedStringToMultiLanguage(My.Resources.ResourceManager.GetString("WORKFORCE", ln2), ParentName, ln, Overwrite)
                                SetOfFieldsName = LocaliseUserSettingsAPI.WriteLocalizedStringToMultiLanguage(My.Resources.ResourceManager.GetString("WORKFORCE", ln2), SetOfFieldsName, ln, Overwrite)
                            Case Else
                        End Select
                    End If

                Next
                ' The row is keyed by the column's real id, not by the derived definition key.
                CmdUpdateColumns.Parameters.Item("@ColumnId").Value = col.ColumnId
                CmdUpdateColumns.Parameters.Item("@ShownFieldName").Value = Shownname
                CmdUpdateColumns.Parameters.Item("@ParentName").Value = ParentName
                CmdUpdateColumns.Parameters.Item("@SetOfFieldName").Value = SetOfFieldsName
                CmdUpdateColumns.ExecuteNonQuery()
            End If
        Next
        End Using
        ' The map is rebuilt only after the loop over its values has finished, so that it reflects
        ' the names just written.
        mustrecord = True
        'Rebuild colofs
        VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")
    End Sub

End Class
End Namespace
