Partial Public Class Excel_Editor

    ''' <summary>
    ''' Keeps each menu item and its button in step. The Lock/Edit check also paints Panel2: GreenYellow
    ''' while the workbook is locked for editing, Red while it is read-only, which the editor reads back
    ''' as its mode. The colours are SpreadsheetGear's, as the files that read them compare them.
    ''' </summary>
    Private Class Menus
        Private ReadOnly _form As Excel_Editor

        Public Sub New(form As Excel_Editor)
            _form = form
        End Sub

        Public Sub MenuLockAndEdit_Checked(ByVal Checked As Boolean)
            With _form
                .EditAndLockToolStripMenuItem.Checked = Checked
                .Panel2.BackColor = If(Checked, SpreadsheetGear.Color.GreenYellow, SpreadsheetGear.Color.Red)
                .ButtonLock.ImageIndex = If(Checked, 7, 8)
            End With
        End Sub

        Public Sub MenuLockAndEdit_Enable(ByVal Enable As Boolean)
            _form.EditAndLockToolStripMenuItem.Enabled = Enable
            _form.ButtonLock.Enabled = Enable
        End Sub

        Public Sub MenuStampAsReady_Checked(ByVal Checked As Boolean)
            _form.StampToolStripMenuItem.Checked = Checked
            _form.ButtonStamp.ImageIndex = If(Checked, 9, 10)
        End Sub

        Public Sub MenuStampAsReady_Enable(ByVal Enable As Boolean)
            _form.StampToolStripMenuItem.Enabled = Enable
            _form.ButtonStamp.Enabled = Enable
        End Sub

        Public Sub MenuImportExcel_Enable(ByVal Enable As Boolean)
            _form.ImportFromMicrosoftExcelToolStripMenuItem.Enabled = Enable
        End Sub

        Public Sub MenuImportQDV_Enable(ByVal Enable As Boolean)
            _form.ImportFromQDVToolStripMenuItem.Enabled = Enable
            _form.ButtonImportFromQDV.Enabled = Enable
        End Sub

        Public Sub MenuRebuildAll_Enable(ByVal Enable As Boolean)
            _form.RebuildToolStripMenuItem.Enabled = Enable
        End Sub

        Public Sub MenuCopy_Enable(ByVal Enable As Boolean)
            _form.CopyToolStripMenuItem.Enabled = Enable
            _form.ToolStripMenuCopy.Enabled = Enable
        End Sub

        Public Sub MenuPaste_Enable(ByVal Enable As Boolean)
            _form.PasteToolStripMenuItem.Enabled = Enable
            _form.ToolStripMenuPaste.Enabled = Enable
        End Sub

        Public Sub MenuPasteValues_Enable(ByVal Enable As Boolean)
            _form.PasteValuesToolStripMenuItem.Enabled = Enable
            _form.ToolStripMenuPasteValues.Enabled = Enable
        End Sub

        Public Sub MenuADMINISTRATION_Enable(ByVal Enable As Boolean)
            _form.AdministrationToolStripMenuItem.Enabled = Enable
        End Sub

        Public Sub MenuExportPDF_Enable(ByVal Enable As Boolean)
            _form.ExportToPDFFileToolStripMenuItem.Enabled = Enable
            _form.ButtonPDF.Enabled = Enable
        End Sub

        Public Sub MenuExportExcel_Enable(ByVal Enable As Boolean)
            _form.ExportToMicrosoftExcelToolStripMenuItem.Enabled = Enable
            _form.ButtonExcel.Enabled = Enable
        End Sub

        Public Sub MenuPrint_Enable(ByVal Enable As Boolean)
            _form.PrintToolStripMenuItem.Enabled = Enable
            _form.ButtonPrint.Enabled = Enable
        End Sub
    End Class

    ''' <summary>
    ''' Where the user was (workbook, sheet, cell, scroll position) and whether edit mode was asked for,
    ''' carried across a reload by Timer1_Tick.
    ''' </summary>
    Private Structure Context
        Public IsActive As Boolean
        Public SelectedWorkbookName As String
        Public SelectedSheetName As String
        Public SelectedRow As Integer
        Public SelectedCol As Integer
        Public SelectedScrollRow As Integer
        Public SelectedScrollCol As Integer
        Public EditRequested As Boolean
    End Structure

End Class
