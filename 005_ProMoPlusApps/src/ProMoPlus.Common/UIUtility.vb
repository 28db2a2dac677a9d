Namespace Global.ProMoPlus.Common
    Public Class UIUtility
        ''' <summary>
        ''' Shows message and focuses the control when its trimmed text is empty; returns True then.
        ''' </summary>
        Public Shared Function CheckInputIsEmpty(ctl As Control, message As String, caption As String) As Boolean
            If String.IsNullOrEmpty(ctl.Text.Trim) Then
                MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ctl.Focus()
                Return True
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' The domain (directory) settings that a template may carry in its names DomainName,
    ''' DomainContainerName, DomainContextOptions, DomainUserName and DomainPassword.
    ''' </summary>
    Public Class DomainSettingsExcelTemplate
        Public Shared Sub LoadDomainSettings(ByRef ds As LorsaTro.Common.DomainSettings, wbk As SpreadsheetGear.IWorkbook)
            If ds Is Nothing Then
                ds = New LorsaTro.Common.DomainSettings
            End If
            Dim domainName As Object = GetWorkbookDefinedName(wbk, "DomainName", Nothing)
            If domainName Is Nothing Then
                Return
            End If
            ds.DefaultSettings = False
            ds.DomainName = CStr(domainName)
            ds.ContainerName = CStr(GetWorkbookDefinedName(wbk, "DomainContainerName", ds.ContainerName))
            ds.ContextOptions = CStr(GetWorkbookDefinedName(wbk, "DomainContextOptions", ds.ContextOptions))
            ds.UserName = CStr(GetWorkbookDefinedName(wbk, "DomainUserName", ds.UserName))
            ds.Password = CStr(GetWorkbookDefinedName(wbk, "DomainPassword", ds.Password))
        End Sub
    End Class
End Namespace
