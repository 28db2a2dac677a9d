Imports System.Collections.Generic

Namespace QDAPI
''' <summary>
''' Declares GUI operations that callers invoke without knowing the implementing class.
''' </summary>
Public Interface IGuiInterface
    ''' <summary>
    ''' Read-write, unlike the read-only WaitingBar.
    ''' </summary>
    Property Version As LorsaTro.Common.LicenseVersion.QDV7Versions
    ''' <summary>
    ''' Only filePath is required; type defaults to Nothing when omitted.
    ''' </summary>
    Sub AddRecentDocument(ByVal filePath As String, Optional ByVal type As String = Nothing)
    ''' <summary>
    ''' AlsoDisableRibbon extends the removal to the ribbon; AddCopyPasteShortcuts takes no matching
    ''' flag.
    ''' </summary>
    Sub RemoveCopyPasteShortcuts(ByVal AlsoDisableRibbon As Boolean)
    Sub AddCopyPasteShortcuts()
    ''' <summary>
    ''' Read-only handle to the INotifyProgress used for progress reporting; callers drive it
    ''' through that interface's own members.
    ''' </summary>
    ReadOnly Property WaitingBar As INotifyProgress
    ''' <summary>
    ''' Everything after Context is optional: settings and lists default to Nothing, Context2 to
    ''' NoContext, Transparency to True.
    ''' </summary>
    Sub EnableDisableControls(ByVal CurrentRange As SpreadsheetGear.IRange, ByVal CellToCheck As SpreadsheetGear.IRange, ByVal View As Common.QDVView, ByVal Context As Common.Context, Optional ByVal CurrentSettings As Common.CurrentSettings = Nothing, Optional ByVal DisableControls As List(Of String) = Nothing, Optional ByVal Context2 As Common.Context = Common.Context.NoContext, Optional ByVal User As String = "", Optional ByVal Transparency As Boolean = True, Optional ByVal ProgressStatement As Integer = 0, Optional ByVal ProfileInfo As List(Of String) = Nothing, Optional ByVal Spreading As String = "")
End Interface
End Namespace
