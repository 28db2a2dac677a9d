' Exception that keeps a WBS field validation result and appends that result's text to a fixed
' message.
Namespace QDAPI
	Public Class InvalidWbsFieldException
		Inherits Exception

		Public Sub New(ByVal validationResult As WbsFieldValidator.ValidationResult)
			MyBase.New($"The WBS field is invalid.{GetValidationInfo(validationResult)}")

			_ValidationResult = validationResult
		End Sub

		''' <summary>
		''' This is Shared because it runs inside the MyBase.New call, before the instance can be
		''' used; a null result adds nothing.
		''' </summary>
		Private Shared Function GetValidationInfo(ByVal validationResult As WbsFieldValidator.ValidationResult) As String
			Return If(validationResult Is Nothing, "", vbCrLf + validationResult.ToString())
		End Function

		Private _ValidationResult As WbsFieldValidator.ValidationResult
		Public ReadOnly Property ValidationResult As WbsFieldValidator.ValidationResult
			Get
				Return _ValidationResult
			End Get
		End Property

	End Class
End Namespace
