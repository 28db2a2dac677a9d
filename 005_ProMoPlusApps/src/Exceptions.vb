' Defines the exception types that other code raises. The two validation exceptions derive from
' PMValidationException and build their messages from the arguments they are given. The others
' derive from ApplicationException and either carry no message or name the missing OIDC login
' attribute.
Imports ProMoPlus.Common
Public Class PMUserNotExistsException
    Inherits ApplicationException
    Public Sub New()
    End Sub
End Class
Public Class PMControlTooLargeTextBoxSize
    Inherits PMValidationException
    Public Sub New(controlName As String, columnName As String, controlSize As Integer, columnSize As Integer)
        ' The message puts the control's size beside the source column's size so the mismatch can
        ' be seen.
        MyBase.New($"Control '{controlName}' has defined Size '{controlSize}', however the source project's column '{columnName}' has defined Size {columnSize}.")
    End Sub
End Class
Public Class PMValidationDuplicatedValidation
    Inherits PMValidationException

    Public Sub New(wshtName As String, validationName As String, rowIdx As Integer)
        ' rowIdx is zero-based, so the message adds one to match the worksheet's visible
        ' numbering: index 4 is reported as row 5.
        MyBase.New($"The validation '{validationName}' defined in row number {rowIdx + 1} in worksheet '{wshtName}' already exists.")
    End Sub
End Class
Public Class PMBeforeSavingProjectFailed
    Inherits ApplicationException
    Public Sub New()
    End Sub
End Class
Public Class PMMissingOidcLoginAttribute
    Inherits ApplicationException

    Public Sub New(loginAttribute As String)
        MyBase.New($"The Oidc login attribute '{loginAttribute}' is missing.")
    End Sub

End Class
