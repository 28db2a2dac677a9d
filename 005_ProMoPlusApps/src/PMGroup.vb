''' <summary>
''' Holds a group's identifier and name as plain public fields.
''' </summary>
Public Class PMGroup
    Public ID As String
    Public Name As String
End Class
