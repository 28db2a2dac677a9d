''' <summary>
''' One BU of a UCC project, as read from eucc_bu. ParentBUID holds the parent's bu_code.
''' </summary>
Public Structure BUOrganisation
    Public BUID As Integer
    Public TerrangaCode As String
    Public BUName As String
    Public IsTFCU As Boolean
    Public ParentBUID As String
    Public IsContracting As Boolean
    Public Currency As String
    Public DefaultAFactor As Double
    Public DefaultSFactor As Double
    Public IsParticipating As Boolean
    Public IsentitledToSalesCommission As Boolean
End Structure

''' <summary>
''' A node of the Excel editor's BU tree with its workbook; BUID "MAIN" is the consolidation.
''' </summary>
Public Class BUInTree
    Public BUID As String
    Public BUNode As TreeNode
    Public FullName As String
    Public HasGotFocusOnce As Boolean
    Public IsParticipating As Boolean
    Public LockedByUser As Boolean
    Public Workbook As IWorkbook
End Class

''' <summary>
''' A currency of eucc_currencies.
''' </summary>
Public Class PMCurrency
    Public Number As String
    Public Description As String
    Public RateVsEuro As Double
    Public PositiveCashFlow As Double
    Public NegativeCashFlow As Double

    Public Sub New(number As String, description As String, rateVsEuro As Double, positiveCashFlow As Double, negativeCashFlow As Double)
        Me.Number = number
        Me.Description = description
        Me.RateVsEuro = rateVsEuro
        Me.PositiveCashFlow = positiveCashFlow
        Me.NegativeCashFlow = negativeCashFlow
    End Sub
End Class

''' <summary>
''' Helpers that the Excel editor hands to the customer library: the system separators and the
''' start-up folder of the workbooks.
''' </summary>
Public Class ProMoPlusAPI
    Private _projectDir As String

    Public Sub New(projectDir As String)
        _projectDir = projectDir
    End Sub

    Public ReadOnly Property System_ListSparator As String
        Get
            Return Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
        End Get
    End Property

    Public ReadOnly Property System_DecimalMark As String
        Get
            Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        End Get
    End Property

    ''' <summary>
    ''' Makes the given folder, or the project folder when it is empty, the current folder, so that
    ''' relative workbook paths and links resolve there.
    ''' </summary>
    Public Sub SetDefaultStartupPaths(workbookSet As IWorkbookSet, path As String)
        If String.IsNullOrEmpty(path) Then
            path = _projectDir
        End If
        If Not String.IsNullOrEmpty(path) AndAlso IO.Directory.Exists(path) Then
            Environment.CurrentDirectory = path
        End If
    End Sub
End Class
