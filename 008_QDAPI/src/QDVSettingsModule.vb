' Serializable settings classes holding user preferences as public fields with starting values, in
' two families. QDVSettingsCommon derives directly from QDVSettingsBase and also serves as the
' macro editor's settings through IMacroEditorSettings. QDVSettingsModule adds window, ribbon,
' recent-document and dialog-size state, and QDVSettingsMain and QDVSettingsConverter build on it.
' The classes hold no logic, so every value comes from the initializers here until other code
' assigns or deserializes new values. Because these are serialized types, renaming a field or
' changing its type changes the shape of the stored data.
Imports System.Windows.Forms

Namespace QDAPI

#Region "QDVSettingsCommon"

  ''' <summary>
  ''' Settings shared through QDVSettingsBase rather than QDVSettingsModule, so none of the window,
  ''' ribbon or recent-document fields of that branch exist here.
  ''' </summary>
  <Serializable()> _
  Public Class QDVSettingsCommon
    Inherits QDVSettingsBase
    Implements IMacroEditorSettings

    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 100 slots, indexed 0 to 99; every element
    ''' starts as Nothing, not "".
    ''' </summary>
    Public DataPaths(99) As String
    ''' <summary>
    ''' The starting value 49 falls inside the 0 to 99 range of DataPaths.
    ''' </summary>
    Public LastDatabasePathNo As Integer = 49
    Public UserFavoriteDatabases As New List(Of String)
    Public FastAccessPosition As Integer = 0 '0: over ribbon,  1: under ribbon

    Public DirEstimatesCommon As String = ""
    Public NameManagementCommon As String = ""
    Public OpenManagementCommon As Boolean

    Public UserInterfaceLanguageCode As String = ""
    Public NewUserInterfaceLanguageCode As String = ""

    Public MasterEstimates As String = ""

    ''' <summary>
    ''' These are separate fields from the same-named ones in QDVSettingsMain, because the two
    ''' classes inherit from different bases; setting one does not change the other.
    ''' </summary>
    Public DatabaseListWidth As Integer = -1
    Public DatabaseListHeight As Integer = -1

    ''' <summary>
    ''' Created eagerly, like the lists below, so a newly constructed instance never holds Nothing
    ''' here.
    ''' </summary>
    Public DomainSettings As New LorsaTro.Common.DomainSettings
    Public ListOfMasterEstimates As New List(Of String)
    Public DevenvPathForMacros As String = ""

    ''' <summary>
    ''' The macro editor values are auto-properties so that they can implement IMacroEditorSettings;
    ''' the MiniEditor values further down are plain fields and cannot be reached through that
    ''' interface.
    ''' </summary>
    Public Property SyntaxEditorOptions() As String = "" Implements IMacroEditorSettings.SyntaxEditorOptions

    ''' <summary>
    ''' Left and top start at Integer.MinValue rather than -1 because a window position can be
    ''' negative, while width and height start at -1; code that looks for the untouched value must
    ''' compare against these exact numbers.
    ''' </summary>
    Public Property MacroEditorMainWindowLeft() As Integer = Integer.MinValue Implements IMacroEditorSettings.MacroEditorMainWindowLeft

    Public Property MacroEditorMainWindowTop() As Integer = Integer.MinValue Implements IMacroEditorSettings.MacroEditorMainWindowTop

    Public Property MacroEditorMainWindowWidth() As Integer = -1 Implements IMacroEditorSettings.MacroEditorMainWindowWidth

    Public Property MacroEditorMainWindowHeight() As Integer = -1 Implements IMacroEditorSettings.MacroEditorMainWindowHeight

    Public Property MacroEditorLeftDockWidth() As Integer = -1 Implements IMacroEditorSettings.MacroEditorLeftDockWidth

    Public Property MacroEditorRightDockWidth() As Integer = -1 Implements IMacroEditorSettings.MacroEditorRightDockWidth

    Public Property MacroEditorBottomDockHeight() As Integer = -1 Implements IMacroEditorSettings.MacroEditorBottomDockHeight

    Public Property MacroEditorExplorerHeight() As Integer = -1 Implements IMacroEditorSettings.MacroEditorExplorerHeight

    Public Property MacroEditorQuickHelpHeight() As Integer = -1 Implements IMacroEditorSettings.MacroEditorQuickHelpHeight

    ''' <summary>
    ''' Same starting-value scheme as the macro editor geometry above: Integer.MinValue for position
    ''' and -1 for sizes.
    ''' </summary>
    Public MiniEditorMainWindowLeft As Integer = Integer.MinValue
    Public MiniEditorMainWindowTop As Integer = Integer.MinValue
    Public MiniEditorMainWindowWidth As Integer = -1
    Public MiniEditorMainWindowHeight As Integer = -1
    Public MiniEditorLeftDockWidth As Integer = -1
    Public MiniEditorBottomDockHeight As Integer = -1

    ''' <summary>
    ''' This is the only string in the class without an initializer, so it starts as Nothing rather
    ''' than "".
    ''' </summary>
    Public Theme As String

    Public DefaultQtyIs1 As Boolean = False
    Public RegisterChildrenToProMo As Boolean = False
    Public RegisterChildProtec As Boolean = False
    Public SavingIntervalTime As Integer = 30


  End Class

#End Region

#Region "QDVSettingsMain"

  ''' <summary>
  ''' Carries everything in QDVSettingsModule plus search, update, report and dialog-size
  ''' preferences.
  ''' </summary>
  <Serializable()> _
  Public Class QDVSettingsMain
    Inherits QDVSettingsModule

    ''' <summary>
    ''' Search options; by default only the description is searched, across the whole estimate, by
    ''' rows, in texts and within the sheet.
    ''' </summary>
    Public SearchDescription As Boolean = True
    Public SearchUnit As Boolean = False
    Public SearchReference As Boolean = False
    Public SearchFamily As Boolean = False
    Public SearchManufacturer As Boolean = False
    Public SearchUserField As Boolean = False
    Public SearchMatchCase As Boolean = False
    Public SearchWholeWord As Boolean = False
    Public SearchWholeEstimate As Boolean = True
    Public SearchLastText As String = ""
    Public SearchLastReplace As String = ""
    Public SearchColumnID As String = ""
    Public SearchReplaceColumnID As String = ""
    Public SearchByRows As Boolean = True
    Public SearchTexts As Boolean = True
    Public SearchInSheet As Boolean = True
    Public SearchLookInFormulas As Boolean = False

    Public UpdPrice As Boolean = True
    Public UpdRebate As Boolean = True
    Public UpdKindOfWF As Boolean = False
    Public UpdTimePerUnit As Boolean = False

    Public GlobalVarsSortColEdit As Integer = 1
    Public GlobalVarsSortColView As Integer = 1

    Public DirEstimates As String = ""
    Public LastDirEstimatesUsed As String = ""
    Public DirMailFrames As String = ""
    ''' <summary>
    ''' This field is independent of QDVSettingsCommon.MasterEstimates; the classes share no base
    ''' below QDVSettingsBase.
    ''' </summary>
    Public MasterEstimates As String = ""

    Public Secondview As String = ""
    Public HatInSecondView As Boolean = False
    Public OverviewInMinutes As Boolean = True
    Public OverviewInNomen As Boolean = True
    Public OverviewInWBSMinutes As Boolean = True
    Public OverviewInGantt As Boolean = True

    ''' <summary>
    ''' -1 marks a splitter distance that has not been set yet, and the same holds for every width
    ''' and height pair in the block below.
    ''' </summary>
    Public TreeviewSplitterDistanceBoQ As Integer = -1
    Public TreeviewSplitterDistancePlanner As Integer = -1
    Public TreeviewSplitterDistanceElse As Integer = -1
    Public ViewSplitterDistance As Integer = -1

    Public DirProfiles As String = ""
    Public DirColumnLayouts As String = ""
    Public DirPivotTemplates As String = ""
    Public DirSharingEstimates As String = ""
    Public DirConsolidatedEstimates As String = ""
    Public DirSharingImportFrom As String = ""

    Public PromptForName As Boolean = False
    Public ProMoDomain As String = ""
    Public SearchNTGroupsPattern As String = ""

    Public DatabaseListWidth As Integer = -1
    Public DatabaseListHeight As Integer = -1
    Public InsertColumnsWidth As Integer = -1
    Public InsertColumnsHeight As Integer = -1
    Public PasteNameWidth As Integer = -1
    Public PasteNameHeight As Integer = -1
    Public RecoverEstimateWidth As Integer = -1
    Public RecoverEstimateHeight As Integer = -1
    Public OpenMacroWidth As Integer = -1
    Public OpenMacroHeight As Integer = -1
    Public AutoChangeWidth As Integer = -1
    Public AutoChangeHeight As Integer = -1
    Public CustomerListWidth As Integer = -1
    Public CustomerListHeight As Integer = -1
    Public NameManagerWidth As Integer = -1
    Public NameManagerHeight As Integer = -1
    Public GlobalVarsWidth As Integer = -1
    Public GlobalVarsHeight As Integer = -1
    Public GlobalVarsVOWidth As Integer = -1
    Public GlobalVarsVOHeight As Integer = -1
    Public VersionWidth As Integer = -1
    Public VersionHeight As Integer = -1
    Public UserNamesWidth As Integer = -1
    Public UserNamesHeight As Integer = -1
    Public LocalizeUserStringWidth As Integer = -1
    Public LocalizeUserStringHeight As Integer = -1
    Public UpdateFromExcelWidth As Integer = -1
    Public UpdateFromExcelHeight As Integer = -1
    Public CreateSetWidth As Integer = -1
    Public CreateSetHeight As Integer = -1
    Public SGEditorWidth As Integer = -1
    Public SGEditorHeight As Integer = -1
    Public ReportProfilesWidth As Integer = -1
    Public ReportProfilesHeight As Integer = -1

    Public TimeUsed As Integer = 0

    Public LatestUsedGlossary As String = ""
    Public GlossaryBoQRow As Integer = 0
    Public GlossaryMinutesRow As Integer = 0
    Public GlossarySortColumn As Integer = 0

    ''' <summary>
    ''' The starting value pairs a file name and a version separated by a pipe; the Full variant
    ''' writes the version with two decimals.
    ''' </summary>
    Public GlossaryVersions As String = "buffer.s3db|0"
    Public GlossaryVersionsFull As String = "buffer.s3db|0.00"
    Public LatestGlossaryVacuum As Integer = 0

    Public KeepStructure As Boolean = False

    ''' <summary>
    ''' Members are numbered implicitly from 0, so WBSWithoutDetail is 0 and WBS is 4; inserting a
    ''' member before the end renumbers the later ones and changes the meaning of stored numeric
    ''' values.
    ''' </summary>
    Public Enum ELastReportType
      WBSWithoutDetail
      WBSWithDetail
      Minutes
      Nomenclatures
      WBS
      Overhead
      Pivot
      CoC
    End Enum

    Public LastReportType As ELastReportType = ELastReportType.WBS
    ''' <summary>
    ''' A separate integer kept next to the enum; its starting value of -1 matches no enum member.
    ''' </summary>
    Public LastReportTypeNum As Integer = -1

    Public LastReportIsMultiReport As Boolean = False

    Public CreateXPS As Boolean = False
    ''' <summary>
    ''' Of the four output choices, only PDF starts enabled.
    ''' </summary>
    Public CreatePDF As Boolean = True
    Public CreateWord As Boolean = False
    Public RenderThruWord As Boolean = False

    Public RecentReportProfiles As New List(Of String)
    Public PreferentialReportProfiles As New List(Of String)

    Public AdditionalFeatures As New List(Of String)

    Public EstimatesInBI As New List(Of String)

  End Class

#End Region

#Region "QDVSettingsConverter"

  ''' <summary>
  ''' Adds no members of its own; its serialized state is exactly that of QDVSettingsModule.
  ''' </summary>
  <Serializable()> _
  Public Class QDVSettingsConverter
    Inherits QDVSettingsModule
  End Class

#End Region

#Region "QDVSettingsModule"

  ''' <summary>
  ''' Common base for the module settings classes, holding main-window, ribbon, quick-access,
  ''' recent-file and shared dialog-size state.
  ''' </summary>
  <Serializable()> _
  Public Class QDVSettingsModule
    Inherits QDVSettingsBase

    Public RecentDocumentsList As New List(Of String)
    Public RecentDocumentsPinList As New List(Of String)
    Public RecentPlacesPinList As New List(Of String)

    ''' <summary>
    ''' Starts explicitly at Normal. MainWindowState below has no initializer, but it also starts as
    ''' Normal because Normal is the enum's zero value.
    ''' </summary>
    Public WindowState As FormWindowState = FormWindowState.Normal
    Public ApplicationButtonAnimationEnabled As Boolean = True
    ''' <summary>
    ''' Point and Size are structures, so without initializers they start at (0,0) and 0x0 rather
    ''' than Nothing.
    ''' </summary>
    Public MainLocation As Drawing.Point
    Public MainSize As Drawing.Size
    Public MainWindowState As FormWindowState
    Public ChildsMaximized As Boolean = True
    Public QuickAccessControls As New List(Of String)
    Public QuickAccessAbove As Boolean = True
    Public RibbonMinimized As Boolean = False
    Public RibbonControlsValid As Boolean = False

    ''' <summary>
    ''' -1 marks a dialog size that has not been set yet.
    ''' </summary>
    Public SelectColumnDialogWidth As Integer = -1
    Public SelectColumnDialogHeight As Integer = -1
    Public FormulaEditorWidth As Integer = -1
    Public FormulaEditorHeight As Integer = -1
    Public BoqFormulaEditorWidth As Integer = -1
    Public BoqFormulaEditorHeight As Integer = -1
    Public ListExcelMacrosWidth As Integer = -1
    Public ListExcelMacrosHeight As Integer = -1
    Public FileToEstimateWidth As Integer = -1
    Public FileToEstimateHeight As Integer = -1
    Public MissingListWidth As Integer = -1
    Public MissingListHeight As Integer = -1
    Public GoToFieldWidth As Integer = -1
    Public GoToFieldHeight As Integer = -1

  End Class

#End Region

End Namespace
