' Declares Elegant.Ui button fields on the UI class, grouped into regions by ribbon tab and group;
' nothing here creates the buttons or attaches handlers.
Imports LorsaTro.Common.QDExcel
Imports LorsaTro.Common.QDFiles
Imports LorsaTro.Common.QDColors
Imports LorsaTro.Common.QDStringUtils
Imports LorsaTro.Common
Imports LorsaTro.Common.QDMsgBox
Imports LorsaTro.Common.DataTypes.QDNews
Imports SpreadsheetGear
Imports Qdv.UserApi
Imports QDAPI.Elegant
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Dictionary
Imports LorsaTro.Common.QDPrompter
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ComboBox
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraSpreadsheet.Services
Imports LorsaTro.Common.DataTypes
Imports QDAPI.Cache
Imports DevExpress.XtraSpreadsheet

Namespace QDAPI
Partial Public Class UI

#Region "Control declarations and initialization"


#Region "RibbonGroup and controls for Action tab 'articles manipulation'"


#Region "Group 'Manage sets'"

#Region "Dropdown 'Sets'"


        ''' <summary>
        ''' WithEvents lets any method with a Handles clause on this field receive the button's
        ''' events, and reassigning the field moves those handlers to the new instance.
        ''' </summary>
        Private WithEvents ButtonInsertNewSet As Elegant.Ui.Button
        ''' <summary>
        ''' Stays Nothing until assigned, so using its members before initialization throws a
        ''' NullReferenceException.
        ''' </summary>
        Private WithEvents ButtonDeleteSelectedSet As Elegant.Ui.Button

#End Region

#End Region

#Region "Group 'Manage articles'"

#Region "Dropdown 'articles'"

        ''' <summary>
        ''' The article buttons follow the same WithEvents pattern as the set buttons above.
        ''' </summary>
        Private WithEvents ButtonOpenSource As Elegant.Ui.Button
        Private WithEvents ButtonInstertNewArticle As Elegant.Ui.Button
        Private WithEvents ButtonSeekArticle As Elegant.Ui.Button

#End Region

#End Region

#End Region


#Region "RibbonGroup and controls for tab 'Documents manipulation'"

#Region "Group 'dbase automation'"

#Region "Dropdown workbook"
#End Region

#Region "Dropdown document"
#End Region

#End Region

#Region "GroupCheckAndOptimize"


#Region "Dropdown replace"
#End Region

#Region "Dropdown 'Verify Integrity'"
#End Region

#End Region

#Region "Group 'dbase export'"

        ''' <summary>
        ''' Placed in the export group region despite its set-related name; region placement does
        ''' not affect behavior.
        ''' </summary>
        Private WithEvents ButtonSeekSet As Elegant.Ui.Button
#End Region

#End Region

#End Region

    End Class
End Namespace
