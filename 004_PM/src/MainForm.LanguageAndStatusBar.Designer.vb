Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Private WithEvents ButtonTLFrench As Elegant.Ui.ToggleButton
    Friend WithEvents Panel13 As Elegant.Ui.Panel
    Private WithEvents LblTemplateLanguage As Elegant.Ui.Separator
    Friend WithEvents PictureBox4 As Elegant.Ui.PictureBox
    Friend WithEvents Panel7 As Elegant.Ui.Panel
    Friend WithEvents Panel10 As Elegant.Ui.Panel
    Private WithEvents ButtonILFrench As Elegant.Ui.ToggleButton
    Friend WithEvents Panel9 As Elegant.Ui.Panel
    Private WithEvents ButtonILEnglish As Elegant.Ui.ToggleButton
    Private WithEvents Separator5 As Elegant.Ui.Separator
    Friend WithEvents PictureBox3 As Elegant.Ui.PictureBox
    Friend WithEvents Panel19 As Elegant.Ui.Panel
    Private WithEvents ButtonTLChinese As Elegant.Ui.ToggleButton
    Friend WithEvents Panel18 As Elegant.Ui.Panel
    Private WithEvents ButtonTLPortugese As Elegant.Ui.ToggleButton
    Friend WithEvents Panel17 As Elegant.Ui.Panel
    Private WithEvents ButtonTLGerman As Elegant.Ui.ToggleButton
    Friend WithEvents Panel16 As Elegant.Ui.Panel
    Private WithEvents ButtonTLDutch As Elegant.Ui.ToggleButton
    Friend WithEvents StatusBar2 As Elegant.Ui.StatusBar
    Friend WithEvents StatusBarNotificationsArea3 As Elegant.Ui.StatusBarNotificationsArea
    Friend WithEvents StatusBarPane10 As Elegant.Ui.StatusBarPane
    Friend WithEvents StatusBarControlsArea2 As Elegant.Ui.StatusBarControlsArea
    Friend WithEvents StatusBarPane9 As Elegant.Ui.StatusBarPane
    Friend WithEvents StatusBarPane11 As Elegant.Ui.StatusBarPane
    Friend WithEvents btnStatusBarProjects As Elegant.Ui.Button
    Friend WithEvents btnStatusBarFilter As Elegant.Ui.Button
    Friend WithEvents btnStatusBarSummary As Elegant.Ui.Button
    Friend WithEvents StatusBarPane12 As Elegant.Ui.StatusBarPane
    Friend WithEvents Panel21 As Elegant.Ui.Panel
    Private WithEvents ButtonRequestCode As Elegant.Ui.Button
    Friend WithEvents TimerCheckUpdates As System.Windows.Forms.Timer
    Private WithEvents ButtonHelpPageBug As Elegant.Ui.Button
    Friend WithEvents LabelUpdateAddress As Elegant.Ui.Label
    Private WithEvents ButtonTLEnglish As Elegant.Ui.ToggleButton
    Friend WithEvents MNUInsertProjectVersion As Elegant.Ui.Button
    Friend WithEvents BTNFullScreen As Elegant.Ui.ToggleButton
    Friend WithEvents BTNFullScreenDetail As Elegant.Ui.ToggleButton
    Friend WithEvents VersionLabel As Elegant.Ui.Label
    Friend WithEvents BTNVersionsAllRowsAndColumns As Elegant.Ui.ToggleButton
    Friend WithEvents btnDeleteLinkOrEstimate As Elegant.Ui.Button
    Friend WithEvents Separator3 As Elegant.Ui.Separator
    Private WithEvents ww As New ProMoPlus.Apps.MyWorkbookView
    Private WithEvents _timerEditing As New System.Windows.Forms.Timer()
End Class
