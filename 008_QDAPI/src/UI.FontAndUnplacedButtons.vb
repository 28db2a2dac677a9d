Imports QDAPI.Elegant.Ui

Namespace QDAPI
Partial Public Class UI

#Region "View Tab"
    ''' <summary>
    ''' WithEvents on each field in this region lets any part of this Partial class attach handlers
    ''' with Handles clauses. Each field stays Nothing until some code assigns a control to it, and
    ''' handlers bound to a field that is Nothing receive no events.
    ''' </summary>
    Private WithEvents RibbonGroupFont As RibbonGroup
    ''' <summary>
    ''' Assigning a new control to a WithEvents field, such as this font combo box, moves its
    ''' Handles bindings from the old control to the new one. Replacing a control instance therefore
    ''' keeps its handler wiring without AddHandler calls.
    ''' </summary>
    Private WithEvents ComboBoxFont As FontComboBox
    Private WithEvents ButtonGroupFontFlags As ButtonGroup
    Private WithEvents ToggleButtonBold As ToggleButton
    Private WithEvents ToggleButtonItalic As ToggleButton
    ''' <summary>
    ''' Handles clauses match the field name ToggleButtonInderline exactly as it is spelled here.
    ''' </summary>
    Private WithEvents ToggleButtonInderline As ToggleButton
    ''' <summary>
    ''' This field is Public, so code outside this assembly may use the font colour picker.
    ''' Narrowing its access breaks such callers.
    ''' </summary>
    Public WithEvents DropDownFontColor As DropDownColorPicker
    ''' <summary>
    ''' ButtonSizeMore and ButtonSizeLess are plain Buttons rather than ToggleButtons, so they do
    ''' not keep a pressed state the way the alignment toggles below do.
    ''' </summary>
    Private WithEvents ButtonSizeMore As Button
    Private WithEvents ButtonSizeLess As Button
    Private WithEvents ToggleButtonAlignLeft As ToggleButton
    Private WithEvents ToggleButtonAlignCenter As ToggleButton
    Private WithEvents ButtonGroupBoldItalic As ButtonGroup
    ''' <summary>
    ''' DropDownCenterAndMerge is declared as a SplitButton, while the navigation fields below are
    ''' DropDowns. A field's declared type decides which events a Handles clause on it may name.
    ''' </summary>
    Private WithEvents DropDownCenterAndMerge As SplitButton

    Private WithEvents RibbonGroupNavigate As RibbonGroup
    Private WithEvents DropDownGoto As DropDown
    Private WithEvents DropDownImplement As DropDown
    Private WithEvents RibbonGroupColumnsManagement As RibbonGroup
    Private WithEvents ButtonHelpPageContactUs As Button

    Private WithEvents ButtonGroupHalign As ButtonGroup
    ''' <summary>
    ''' This field is Public for the same reason as the font colour picker.
    ''' </summary>
    Public WithEvents MainRibbon As Ribbon
    Private WithEvents ButtonExportDBToMsExcel As Button
    ''' <summary>
    ''' Handles clauses refer to these field names, so renaming any numbered field means renaming it
    ''' in every Handles clause that uses it.
    ''' </summary>
    Private WithEvents button36 As Button
    Private WithEvents button35 As Button
    Private WithEvents button28 As Button
    Private WithEvents button27 As Button
    Private WithEvents toggleButton4 As ToggleButton
    Private WithEvents button25 As Button
    Private WithEvents button24 As Button
    Private WithEvents dropDown2 As DropDown
    ''' <summary>
    ''' Popup menus are declared WithEvents like the buttons, so their events bind through Handles
    ''' clauses in the same way.
    ''' </summary>
    Private WithEvents popupMenuCut As PopupMenu
    Private WithEvents button23 As Button
    Private WithEvents button22 As Button
    Private WithEvents button21 As Button
    Private WithEvents button20 As Button
    Private WithEvents button19 As Button
    Private WithEvents button18 As Button
    Private WithEvents button17 As Button
    Private WithEvents button16 As Button
    Private WithEvents button15 As Button
    Private WithEvents button14 As Button
    Private WithEvents button13 As Button
    Private WithEvents button11 As Button
    Private WithEvents button10 As Button
    Private WithEvents button9 As Button
    Private WithEvents button12 As Button
    Private WithEvents button57 As Button
    Private WithEvents button56 As Button
    Private WithEvents separator6 As Separator
    Private WithEvents dropDown1 As DropDown
    Private WithEvents popupMenuBookmarks As PopupMenu
    Private WithEvents toggleButton3 As ToggleButton
    Private WithEvents toggleButton2 As ToggleButton
    Private WithEvents button8 As Button
    Private WithEvents button7 As Button
    Private WithEvents toggleButton1 As ToggleButton
    Private WithEvents button6 As Button
    Private WithEvents button41 As Button
    Private WithEvents button40 As Button
    Private WithEvents button39 As Button
    Private WithEvents button34 As Button
    Private WithEvents button33 As Button
    Private WithEvents button32 As Button
    Private WithEvents button31 As Button
    Private WithEvents button30 As Button
    Private WithEvents ExportDbToOpenOffice As Button
    ''' <summary>
    ''' These two CheckBoxes and ZoomSlider hold a checked state or a position, unlike the buttons
    ''' above.
    ''' </summary>
    Private WithEvents ShowContextualTabsCheckBox As CheckBox
    Private WithEvents RTLCheckBox As CheckBox
    Private WithEvents ZoomSlider As Slider
#End Region

End Class
End Namespace
