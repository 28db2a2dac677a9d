' Declares the application-menu controls of UI as WithEvents fields, grouped by command: publish,
' send, prepare, print and save as, then save, open and new. A method with a Handles clause on one
' of these fields stays bound to whatever instance the field holds, so replacing or clearing a
' field moves or drops those handlers.
Namespace QDAPI
Partial Public Class UI
    ''' <summary>
    ''' Each menu group declares a separator, a right-pane popup menu and a drop-down. The numeric
    ''' suffixes on the popup menus do not follow declaration order, so pair them by their group.
    ''' </summary>
    Private WithEvents DistributeTheDocumentToOtherPeopleSeparator As Elegant.Ui.Separator
    Private WithEvents applicationMenuRightPanePopupMenu5 As Elegant.Ui.ApplicationMenuRightPanePopupMenu
    Private WithEvents PublishDropDown As Elegant.Ui.DropDown

    ''' <summary>
    ''' Send group: the fax and e-mail buttons come before the group's separator, popup menu and
    ''' drop-down.
    ''' </summary>
    Private WithEvents InternetFaxOfSendButton As Elegant.Ui.Button
    Private WithEvents EmailOfSendButton As Elegant.Ui.Button
    Private WithEvents SendACopyOfTheDocumentToOtherPeopleSeparator As Elegant.Ui.Separator
    Private WithEvents applicationMenuRightPanePopupMenu2 As Elegant.Ui.ApplicationMenuRightPanePopupMenu
    Private WithEvents SendDropDown As Elegant.Ui.DropDown

    Private WithEvents RunCompatibilityCheckerButton As Elegant.Ui.Button
    Private WithEvents MarkAsFinalButton As Elegant.Ui.Button
    Private WithEvents AddADigitalSignatureButton As Elegant.Ui.Button
    Private WithEvents RestrictPermissionDropDown As Elegant.Ui.DropDown
    Private WithEvents EncryptDocumentButton As Elegant.Ui.Button
    Private WithEvents InspectDocumentButton As Elegant.Ui.Button
    Private WithEvents PropertiesButton As Elegant.Ui.Button

    Private WithEvents PrepareTheDocumentForDistributionSeparator As Elegant.Ui.Separator
    Private WithEvents applicationMenuRightPanePopupMenu4 As Elegant.Ui.ApplicationMenuRightPanePopupMenu
    Private WithEvents PrepareDropDown As Elegant.Ui.DropDown

    Private WithEvents PrintPreviewOfPrintOfApplicationMenuButton As Elegant.Ui.Button
    Private WithEvents QuickPrintButton As Elegant.Ui.Button
    Private WithEvents PrintOfPrintOfApplicationMenuButton As Elegant.Ui.Button
    Private WithEvents PreviewAndPrintTheDocumentSeparator As Elegant.Ui.Separator
    Private WithEvents applicationMenuRightPanePopupMenu3 As Elegant.Ui.ApplicationMenuRightPanePopupMenu
    Private WithEvents PrintOfApplicationMenuDropDown As Elegant.Ui.DropDown

    ''' <summary>
    ''' separator19 sits with the save-as format buttons below it.
    ''' </summary>
    Private WithEvents separator19 As Elegant.Ui.Separator
    Private WithEvents OtherFormatsButton As Elegant.Ui.Button
    Private WithEvents FindAddInsForOtherFileFormatsButton As Elegant.Ui.Button
    Private WithEvents Word97_2003DocumentButton As Elegant.Ui.Button
    Private WithEvents WordTemplateButton As Elegant.Ui.Button
    Private WithEvents WordDocumentButton As Elegant.Ui.Button
    Private WithEvents SaveACopyOfTheDocumentSeparator As Elegant.Ui.Separator
    Private WithEvents applicationMenuRightPanePopupMenu1 As Elegant.Ui.ApplicationMenuRightPanePopupMenu
    Private WithEvents SaveAsDropDown As Elegant.Ui.DropDown


    ''' <summary>
    ''' Save, open and new are plain buttons with no drop-down or popup menu of their own.
    ''' </summary>
    Private WithEvents SaveOfApplicationMenuButton As Elegant.Ui.Button


    Private WithEvents OpenOfApplicationMenuButton As Elegant.Ui.Button

    Private WithEvents NewButton As Elegant.Ui.Button

End Class
End Namespace
