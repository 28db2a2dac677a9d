Namespace QDAPI
''' <summary>
''' Simple class for holding a QDVMenus control
''' </summary>
''' <remarks></remarks>
Public Class QDVMenus_APIControl
    'Name of the identified control
    Public Name As String = ""
    'Text of the identified control
    Public Text As String = ""
    'Type of the identified control
    Public Type As String = ""
    'Contains the parent control of an identified control 
    Public ParentControlName As String = ""
    Public ParentControlText As String = ""
    Public ParentControlType As String = ""
    Public CommandName As String = ""
    Public BestImage As System.Drawing.Image = Nothing
    Public InitialStateIsVisible As Boolean
    'Add all identified subcontrols of a control to a list
    Public Controls As List(Of QDVMenus_APIControl)
End Class
End Namespace
