' Declares the private constants and per-instance fields that make up the form's state, and marks
' the form as implementing IPMControlValue and ISavingProjectClient.
Imports System.Data.OleDb
Imports ProMoPlus.Common
Imports Microsoft.VisualBasic.FileIO
Imports System.ComponentModel
Imports ProMoPlus
Imports System.Data.Common
Imports Elegant.Ui
Imports LorsaTro.Common.OidcSessionManager
Imports ProMoPlus.Apps
Imports LorsaTro.Common
Imports LorsaTro.Common.Repositories
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Data
Imports DevExpress.XtraGrid
Imports LorsaTro.ManagementBridge
Imports DevExpress.XtraGrid.Views.Base
Imports System.Threading
Imports ProMoPlus_API
Imports Stimulsoft.Base.Drawing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IPMControlValue, ISavingProjectClient
    Private Const QuickFindAllColumnsColumnId As String = "ALL_COLUMNS"
    Private components As System.ComponentModel.IContainer
    Private _formState As MainModule.FormState ' monitors current/former states of the form
    Private _loadingData As Boolean

    Private _balanceAllDisplayed As Boolean
    Private bindMgr As BindingManagerBase
    ''' <summary>
    ''' A FormWindowState field starts as Normal, the enum's zero value, until it is first assigned.
    ''' </summary>
    Private _lastWindowState As FormWindowState

    'Feature : Quickfind Quickfilter
    Private _enableQDVEstimateFunctions As Boolean
    Private _enableQuickSearch As Boolean
    Private _quickFindEnabled As Boolean
    Private _quickFilterWithCurrentFilter As Boolean
    Private _quickFilterEnabled As Boolean

    'Feature : Installation customization
    Private _PMCustomizationIsInstalled As Boolean
    Private _currentUserBuName As String

    Private _lastLoggedUserIsAdmin As Boolean
    Private wwPreventRecursion As Boolean
    ''' <summary>
    ''' Declared with rank two, so it is indexed by two subscripts; it stays Nothing until an array
    ''' is assigned.
    ''' </summary>
    Private projectAllData(,) As Object
    Private _resizing As Boolean
    ''' <summary>
    ''' These are the standard Win32 message identifiers for WM_ACTIVATEAPP and WM_KEYDOWN, held as
    ''' unsigned 32-bit values.
    ''' </summary>
    Private Const WM_ACTIVATEAPP As UInt32 = &H1C
    Private Const WM_KEYDOWN As UInt32 = &H100
    Private _changingFilter As Boolean
End Class
