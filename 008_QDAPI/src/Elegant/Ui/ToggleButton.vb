' The copy constructor copies the base state and Pressed, then assigns its own fresh copy of
' Command.
Imports QDAPI
Namespace QDAPI.Elegant.Ui
Public Class ToggleButton
   Inherits ToggleButtonBase

   Public Sub New()

   End Sub

   Public Sub New(contrOld As ToggleButton)
      MyBase.New(contrOld)
      If contrOld.Command IsNot Nothing Then
         Command = New Command(contrOld.Command)
      End If

   End Sub
End Class
End Namespace
