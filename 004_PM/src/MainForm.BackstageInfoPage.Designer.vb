Imports ProMoPlus.Apps

Partial Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Composants Windows Form Designer "

    Friend WithEvents BackstageViewSeparator1 As Elegant.Ui.BackstageViewSeparator
    Friend WithEvents Panel6 As Elegant.Ui.Panel
    Private WithEvents SeparatorVersion As Elegant.Ui.Separator
    Private WithEvents SeparatorLicense As Elegant.Ui.Separator
    Friend WithEvents PictureBox1 As Elegant.Ui.PictureBox
    Friend WithEvents Label5 As Elegant.Ui.Label
    Friend WithEvents PictureBox2 As Elegant.Ui.PictureBox
    Private WithEvents PanelHelpPage As Elegant.Ui.Panel
    Friend WithEvents Panel4 As Elegant.Ui.Panel
    Private WithEvents ButtonHelpPageShareScreen As Elegant.Ui.Button
    Friend WithEvents Panel5 As Elegant.Ui.Panel
    Friend WithEvents Panel3 As Elegant.Ui.Panel
    Friend WithEvents Panel2 As Elegant.Ui.Panel
    Private WithEvents ButtonHelpPageMeeting As Elegant.Ui.Button
    Friend WithEvents PanelHelpPageContactUsButton As Elegant.Ui.Panel
    Private WithEvents ButtonHelpPageContactUs As Elegant.Ui.Button
    Friend WithEvents PanelWhatsNewButton As Elegant.Ui.Panel
    Private WithEvents ButtonHelpPageWhatsNew As Elegant.Ui.Button
    Friend WithEvents PanelHelpButton As Elegant.Ui.Panel
    Private WithEvents ButtonHelpPageHelp As Elegant.Ui.Button
    Friend WithEvents PanelMyHelpButton As Elegant.Ui.Panel
    Private WithEvents ButtonHelpPageMyHelp As Elegant.Ui.Button
    Private WithEvents Separator2 As Elegant.Ui.Separator
    Friend WithEvents lblUpdate As Elegant.Ui.Label
    Friend WithEvents Label8 As Elegant.Ui.Label
    Private WithEvents Separator1 As Elegant.Ui.Separator
    Friend WithEvents Label7 As Elegant.Ui.Label
    Friend WithEvents ComboBoxUpdate As Elegant.Ui.ComboBox
    Friend WithEvents Label9 As Elegant.Ui.Label
    Private WithEvents ButtonUpdateNow01 As Elegant.Ui.Button
    Friend WithEvents Label10 As Elegant.Ui.Label
    Private WithEvents separator24 As Elegant.Ui.Separator
    Friend WithEvents MainSiteUrl As Elegant.Ui.Label
    Friend WithEvents Label1 As Elegant.Ui.Label
    Friend WithEvents Label2 As Elegant.Ui.Label
    Friend WithEvents Label6 As Elegant.Ui.Label
    Friend WithEvents Label3 As Elegant.Ui.Label
    Friend WithEvents Label4 As Elegant.Ui.Label
    Friend WithEvents GrpConnect As Elegant.Ui.RibbonGroup
    Friend WithEvents MNUConnectSettings As Elegant.Ui.Button
    Friend WithEvents MNUConnect As Elegant.Ui.Button
    Friend WithEvents MNUDeconnect As Elegant.Ui.Button
    Friend WithEvents GrpHelp As Elegant.Ui.RibbonGroup
    Friend WithEvents Button5 As Elegant.Ui.Button
    Friend WithEvents Button6 As Elegant.Ui.Button
    Friend WithEvents Button7 As Elegant.Ui.Button
    Friend WithEvents Button8 As Elegant.Ui.Button
    Friend WithEvents MyLicence As Elegant.Ui.Button
    Friend WithEvents RibbonTabPage1 As Elegant.Ui.RibbonTabPage
    Friend WithEvents TimerDelayLoad As System.Windows.Forms.Timer
    Friend WithEvents Label12 As Elegant.Ui.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents BackstageViewSeparator2 As Elegant.Ui.BackstageViewSeparator
    Friend WithEvents Panel8 As Elegant.Ui.Panel
    Friend WithEvents Label14 As Elegant.Ui.Label
    Friend WithEvents Label13 As Elegant.Ui.Label
    Private WithEvents SeparatorAbout As Elegant.Ui.Separator
    Friend WithEvents BackstageViewPageLanguagePage As Elegant.Ui.BackstageViewPage
    Friend WithEvents Panel11 As Elegant.Ui.Panel
    Friend WithEvents Panel15 As Elegant.Ui.Panel
    Private WithEvents ButtonTLItalien As Elegant.Ui.ToggleButton
    Friend WithEvents Panel14 As Elegant.Ui.Panel
    Private WithEvents ButtonTLSpanish As Elegant.Ui.ToggleButton
    Friend WithEvents Panel12 As Elegant.Ui.Panel

#End Region

End Class
