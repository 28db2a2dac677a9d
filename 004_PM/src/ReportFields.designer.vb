<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportFields
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportFields))
        Me.lwReportColumns = New System.Windows.Forms.ListView
        Me.CHDisplayName = New System.Windows.Forms.ColumnHeader
        Me.CHColumnName = New System.Windows.Forms.ColumnHeader
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnExport = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lwReportColumns
        '
        resources.ApplyResources(Me.lwReportColumns, "lwReportColumns")
        Me.lwReportColumns.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.CHDisplayName, Me.CHColumnName})
        Me.lwReportColumns.FullRowSelect = True
        Me.lwReportColumns.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lwReportColumns.HideSelection = False
        Me.lwReportColumns.MultiSelect = False
        Me.lwReportColumns.Name = "lwReportColumns"
        Me.lwReportColumns.UseCompatibleStateImageBehavior = False
        Me.lwReportColumns.View = System.Windows.Forms.View.Details
        '
        'CHDisplayName
        '
        resources.ApplyResources(Me.CHDisplayName, "CHDisplayName")
        '
        'CHColumnName
        '
        resources.ApplyResources(Me.CHColumnName, "CHColumnName")
        '
        'btnOk
        '
        resources.ApplyResources(Me.btnOk, "btnOk")
        Me.btnOk.Name = "btnOk"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnExport
        '
        resources.ApplyResources(Me.btnExport, "btnExport")
        Me.btnExport.Name = "btnExport"
        Me.btnExport.UseVisualStyleBackColor = True
        '
        'ReportFields
        '
        Me.AcceptButton = Me.btnOk
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.btnExport)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.lwReportColumns)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "ReportFields"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lwReportColumns As System.Windows.Forms.ListView
    Friend WithEvents CHColumnName As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents CHDisplayName As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnExport As System.Windows.Forms.Button
End Class
