Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents MNUCloseListOnSelectData As Elegant.Ui.ToggleButton
    Friend WithEvents GrpLists As Elegant.Ui.RibbonGroup
    Friend WithEvents btnApply As Elegant.Ui.Button
    Friend WithEvents cmbFilters As Elegant.Ui.ComboBox
    Friend WithEvents btnNoFilter As Elegant.Ui.Button
    Friend WithEvents btnSetDefFilter As Elegant.Ui.Button
    Friend WithEvents btnEdit As Elegant.Ui.ToggleButton
    Friend WithEvents btnDelete As Elegant.Ui.Button
    Friend WithEvents btnAddCopy As Elegant.Ui.Button
    Friend WithEvents cmbQuickColumnName As Elegant.Ui.ComboBox
    Friend WithEvents cmbSearchValue As Elegant.Ui.ComboBox
    Friend WithEvents lblViewMode As Elegant.Ui.Label
    Friend WithEvents btnAdd As Elegant.Ui.Button
    Friend WithEvents MNUQDV As Elegant.Ui.SplitButton
    Friend WithEvents Toolbar2 As Elegant.Ui.StatusBar
    Friend WithEvents StatusBarNotificationsArea2 As Elegant.Ui.StatusBarNotificationsArea
    Friend WithEvents StatusBarPane1 As Elegant.Ui.StatusBarPane
    Friend WithEvents MNUQuickSearch As Elegant.Ui.SplitButton
    Friend WithEvents PopupMenu2 As Elegant.Ui.PopupMenu
    Friend WithEvents btnQuickFind As Elegant.Ui.Button
    Friend WithEvents btnQuickSearch As Elegant.Ui.Button
    Friend WithEvents btnQuickSearchWithFilter As Elegant.Ui.Button
    Friend WithEvents btnQuickCurrentFilter As Elegant.Ui.Button
    Friend WithEvents PopupMenu1 As Elegant.Ui.PopupMenu
    Friend WithEvents btnCreateEstimate As Elegant.Ui.Button
    Friend WithEvents btnOpenEstimate As Elegant.Ui.Button
    Friend WithEvents btnLinkToEstimate As Elegant.Ui.Button
    Friend WithEvents gbQDV As Elegant.Ui.ButtonGroup
    Friend WithEvents gbQuickSearch As Elegant.Ui.ButtonGroup
    Friend WithEvents Panel1 As Elegant.Ui.Panel
    Friend WithEvents cmbQuickOperator As Elegant.Ui.ComboBox
    Friend WithEvents GrpDisplay As Elegant.Ui.RibbonGroup
    Friend WithEvents GrpOptions As Elegant.Ui.RibbonGroup
    Friend WithEvents PanelFilter As Elegant.Ui.Panel
    Friend WithEvents GridControl1 As DevExpress.XtraGrid.GridControl
    Friend WithEvents dgMain As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents BackstageView1 As Elegant.Ui.BackstageView
    Friend WithEvents BackstageViewPageInformationsPage As Elegant.Ui.BackstageViewPage
    Friend WithEvents BackstageViewButtonConnect As Elegant.Ui.BackstageViewButton
    Friend WithEvents BackstageViewButtonDisconnect As Elegant.Ui.BackstageViewButton
    Friend WithEvents BackstageViewButtonSettings As Elegant.Ui.BackstageViewButton
    Friend WithEvents BackstageViewButtonExit As Elegant.Ui.BackstageViewButton
End Class
