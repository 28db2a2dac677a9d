Imports Qdv.UserApi
Imports Newtonsoft.Json

Namespace QDAPI
	Public Class DataCtrlAdvanced
		Implements IDataCtrl

#Region " Properties "

		<JsonIgnore()>
		Public ReadOnly Property Name As String Implements IDataCtrl.Name
			Get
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

		<JsonProperty("p")>
		Public ReadOnly Property Pressed As Boolean
			Get
				' AndAlso short-circuits, so Command.Data is read only when the toggle button has
				' a command.
				If TypeOf Me.Control Is Elegant.Ui.ToggleButton AndAlso Me.Control.Command IsNot Nothing Then
					Return DirectCast(Me.Control, Elegant.Ui.ToggleButton).Command.Data
				Else
					' Nothing converts to False for a Boolean, so controls that are not toggle
					' buttons, and toggle buttons with no command, report as not pressed.
					Return Nothing
				End If
			End Get
		End Property

		<JsonProperty("sc")>
		Public ReadOnly Property SelectedColor As String
			Get
				If TypeOf Me.Control Is Elegant.Ui.DropDownColorPicker Then
					Dim ctrl As Elegant.Ui.DropDownColorPicker = Me.Control
					' The picker's colour is copied component by component, but only red, green
					' and blue reach the output string, so alpha is dropped.
					Dim argb As SpreadsheetGear.Color = SpreadsheetGear.Color.FromArgb(ctrl.SelectedColor.A, ctrl.SelectedColor.R, ctrl.SelectedColor.G, ctrl.SelectedColor.B)
					Dim result As String = Nothing
					Try
						Convert.ToInt32(argb.R).ToString("x2")
						' For example, R=255, G=128, B=0 gives "#FF8000"; if any step throws,
						' result stays Nothing.
						result = "#" + Convert.ToInt32(argb.R).ToString("X2") + Convert.ToInt32(argb.G).ToString("X2") + Convert.ToInt32(argb.B).ToString("X2")
					Catch ex As Exception

					End Try

					Return result
				Else
					Return Nothing
				End If
			End Get
		End Property

		<JsonIgnore()>
		Public ReadOnly Property Items As List(Of String)
			Get
				If TypeOf Me.Control Is Elegant.Ui.ComboBox Then
					Return DirectCast(Me.Control, Elegant.Ui.ComboBox).Items
				Else
					' Other controls get a fresh empty list on each call.
					Return New List(Of String)
				End If
			End Get
		End Property

		<JsonProperty("i")>
		Public ReadOnly Property SelectedIndex As Integer
			Get
				' The index is the position of Command.Data in Items; for example, with Items
				' {"A","B","C"} and Data "B" it is 1. A value not in the list also gives -1
				' through IndexOf.
				If TypeOf Me.Control Is Elegant.Ui.ComboBox AndAlso Me.Items IsNot Nothing AndAlso Me.Items.Count > 0 AndAlso Me.Control.Command IsNot Nothing Then
					Return Me.Items.IndexOf(Me.Control.Command.Data)
				Else
					Return -1
				End If
			End Get
		End Property

		<JsonProperty("t")>
		Public ReadOnly Property Type As String
			Get
				Dim fullname = Me.Control.GetType().FullName
				' Only the short type name, without its namespace, is serialized.
				Return Me.Control.GetType().Name
			End Get
		End Property

		<JsonIgnore()>
		Public Property Control As Elegant.Ui.Control

		Public Overrides Function Equals(obj As Object) As Boolean
			If TypeOf obj Is DataCtrlAdvanced Then
				Dim dataCtrl = DirectCast(obj, DataCtrlAdvanced)

				' Type and Items are not compared; every other serialized field plus Name must
				' match.
				If dataCtrl.Name = Me.Name _
				 AndAlso dataCtrl.CommandName = Me.CommandName _
				 AndAlso dataCtrl.Enabled = Me.Enabled _
				 AndAlso dataCtrl.Visible = Me.Visible _
				 AndAlso dataCtrl.Pressed = Me.Pressed _
				 AndAlso dataCtrl.SelectedColor = Me.SelectedColor _
				 AndAlso dataCtrl.SelectedIndex = Me.SelectedIndex Then
					Return True
				Else
					Return False
				End If
			Else
				' Objects of other types fall back to Object's reference equality.
				Return MyBase.Equals(obj)
			End If
		End Function

#End Region

	End Class
End Namespace
