Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CheckUpdates.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property AddressIsWrong() As String
            Get
                Return ResourceManager.GetString("AddressIsWrong", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property AnUpdateIsAboutToBeInstalled() As String
            Get
                Return ResourceManager.GetString("AnUpdateIsAboutToBeInstalled", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CanCannotBeRemoved() As String
            Get
                Return ResourceManager.GetString("CanCannotBeRemoved", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Cancelling() As String
            Get
                Return ResourceManager.GetString("Cancelling", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CannofUpdateFile() As String
            Get
                Return ResourceManager.GetString("CannofUpdateFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CannotCheckUpdatesTimeOut() As String
            Get
                Return ResourceManager.GetString("CannotCheckUpdatesTimeOut", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CannotUpdateCompressionFile() As String
            Get
                Return ResourceManager.GetString("CannotUpdateCompressionFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CannotUpdateDirectory() As String
            Get
                Return ResourceManager.GetString("CannotUpdateDirectory", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CannotUpdateExpandingFile() As String
            Get
                Return ResourceManager.GetString("CannotUpdateExpandingFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CannotUpdateTemporaryDir() As String
            Get
                Return ResourceManager.GetString("CannotUpdateTemporaryDir", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CheckAllFileAccess() As String
            Get
                Return ResourceManager.GetString("CheckAllFileAccess", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CheckingFileToDownload() As String
            Get
                Return ResourceManager.GetString("CheckingFileToDownload", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ClickToInstallNow() As String
            Get
                Return ResourceManager.GetString("ClickToInstallNow", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CurrentReleaseIsGreater() As String
            Get
                Return ResourceManager.GetString("CurrentReleaseIsGreater", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Icon semblable à (Icône).
        '''</summary>
        Friend ReadOnly Property database_new() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("database_new", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property DeletingWrongFile() As String
            Get
                Return ResourceManager.GetString("DeletingWrongFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Downloading() As String
            Get
                Return ResourceManager.GetString("Downloading", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DownloadingProMoPlus() As String
            Get
                Return ResourceManager.GetString("DownloadingProMoPlus", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ExcludedFromComp() As String
            Get
                Return ResourceManager.GetString("ExcludedFromComp", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FailureWhileCheckingTitle() As String
            Get
                Return ResourceManager.GetString("FailureWhileCheckingTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FailureWhileCloseFunction() As String
            Get
                Return ResourceManager.GetString("FailureWhileCloseFunction", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FailureWhileCreatingDirectory() As String
            Get
                Return ResourceManager.GetString("FailureWhileCreatingDirectory", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FailureWhileCreatingFromHTML() As String
            Get
                Return ResourceManager.GetString("FailureWhileCreatingFromHTML", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FailureWhileExpandingFile() As String
            Get
                Return ResourceManager.GetString("FailureWhileExpandingFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property InstallingProMoPlus() As String
            Get
                Return ResourceManager.GetString("InstallingProMoPlus", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property InstallingQDV7() As String
            Get
                Return ResourceManager.GetString("InstallingQDV7", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property InstallItNow() As String
            Get
                Return ResourceManager.GetString("InstallItNow", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property InstallRightNow() As String
            Get
                Return ResourceManager.GetString("InstallRightNow", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property isimpossible() As String
            Get
                Return ResourceManager.GetString("isimpossible", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property IsUpToDate() As String
            Get
                Return ResourceManager.GetString("IsUpToDate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ListOfRemoteFiles() As String
            Get
                Return ResourceManager.GetString("ListOfRemoteFiles", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Icon semblable à (Icône).
        '''</summary>
        Friend ReadOnly Property logo_lorsatro_devis_256() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("logo_lorsatro_devis_256", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property NoMoreFile() As String
            Get
                Return ResourceManager.GetString("NoMoreFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NotAllowedForUpdate() As String
            Get
                Return ResourceManager.GetString("NotAllowedForUpdate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property OperationTakesAFew() As String
            Get
                Return ResourceManager.GetString("OperationTakesAFew", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PMIsUpToDate() As String
            Get
                Return ResourceManager.GetString("PMIsUpToDate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RemoteFileNotFound() As String
            Get
                Return ResourceManager.GetString("RemoteFileNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RemovingFile() As String
            Get
                Return ResourceManager.GetString("RemovingFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RestartAll() As String
            Get
                Return ResourceManager.GetString("RestartAll", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RestartFromBeginning() As String
            Get
                Return ResourceManager.GetString("RestartFromBeginning", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Retrieving() As String
            Get
                Return ResourceManager.GetString("Retrieving", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Retrying() As String
            Get
                Return ResourceManager.GetString("Retrying", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RunningLatestVersion() As String
            Get
                Return ResourceManager.GetString("RunningLatestVersion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TempInstallerNoCopy() As String
            Get
                Return ResourceManager.GetString("TempInstallerNoCopy", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TempInstallerNotfound() As String
            Get
                Return ResourceManager.GetString("TempInstallerNotfound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UpdateIsAvailaible() As String
            Get
                Return ResourceManager.GetString("UpdateIsAvailaible", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updating() As String
            Get
                Return ResourceManager.GetString("Updating", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UpdatingProMoPlus() As String
            Get
                Return ResourceManager.GetString("UpdatingProMoPlus", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UpdatingQDV7() As String
            Get
                Return ResourceManager.GetString("UpdatingQDV7", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property WantToDoThis() As String
            Get
                Return ResourceManager.GetString("WantToDoThis", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
