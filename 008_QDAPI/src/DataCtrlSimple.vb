' Wraps an Elegant.Ui control and serializes only its enabled flag, visible flag and command name,
' under the keys e, v and c, reading each one live from Control. Equals treats two wrappers as
' equal when those three values and Name match. For other types it falls back to reference
' equality.
Imports Newtonsoft.Json

Namespace QDAPI
	Public Class DataCtrlSimple
		Implements IDataCtrl

#Region " Properties "

		<JsonIgnore()>
		Public ReadOnly Property Name As String Implements IDataCtrl.Name
			Get
				' Name is left out of the JSON but is still used for identity in Equals.
				Return Me.Control.Name
			End Get
		End Property

		<JsonProperty("e")>
		Public ReadOnly Property Enabled As Boolean
			Get
				Return Me.Control.Enabled
			End Get
		End Property

		<JsonProperty("v")>
		Public ReadOnly Property Visible As Boolean
			Get
				Return Me.Control.Visible
			End Get
		End Property

		<JsonProperty("c")>
		Public ReadOnly Property CommandName As String
			Get
				Return Me.Control.CommandName
			End Get
		End Property

		<JsonIgnore()>
		Public Property Control As Elegant.Ui.Control

		Public Overrides Function Equals(obj As Object) As Boolean
			If TypeOf obj Is DataCtrlSimple Then
				Dim dataCtrl = DirectCast(obj, DataCtrlSimple)

				If dataCtrl.Name = Me.Name _
				 AndAlso dataCtrl.CommandName = Me.CommandName _
				 AndAlso dataCtrl.Enabled = Me.Enabled _
				 AndAlso dataCtrl.Visible = Me.Visible Then
					Return True
				Else
					Return False
				End If
			Else
				Return MyBase.Equals(obj)
			End If
		End Function

#End Region

	End Class
End Namespace
