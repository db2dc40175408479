' Shows a fixed-size, DPI-scaled dialog that edits the name and condition of a group action
' structure. The base form drives the flow: LoadEntityStructure copies the entity into the two
' fields, and ValidateFormData can refuse to continue. SaveEntityStructure then writes the fields
' back to the entity. Both fields are right-aligned with the cancel button and stacked vertically,
' and each label sits level with its field.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class GroupActionForm

	#Region "Entity overrides"

	''' <summary>
	''' Return the type of our entity structure
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides ReadOnly Property EntityStructureType() As Type
		Get
			' The base form is told to work with GroupActionStructure.
			Return GetType(GroupActionStructure)
		End Get
	End Property


	''' <summary>
	''' Convenience shortcut
	''' </summary>
	''' <remarks></remarks>
	Protected Shadows Property Entity() As GroupActionStructure
		Get
			' DirectCast throws if the base entity is not a GroupActionStructure.
			Return DirectCast(MyBase.Entity, GroupActionStructure)
		End Get
		Set (ByVal value As GroupActionStructure)
			MyBase.Entity = value
		End Set
	End Property

	#End Region


	#Region "Construction"

	Friend Sub New ()
		MyBase.New()
		InitializeComponent ()
		' Initialize runs after InitializeComponent, so the labels it sets already exist.
		Initialize ()
	End Sub


	''' <summary>
	''' Initialization
	''' </summary>
	''' <remarks></remarks>
	Friend Overrides Sub Initialize()
		MyBase.Width = Me.DpiContext.Scale(500)
		MyBase.Height = Me.DpiContext.Scale(155)
		CenterToParent ()

		Text = RuntimeContext.Localize ("[@Designer.Ui.GroupActionForm.Title@]")
		NameLbl.Text = RuntimeContext.Localize ("[@Designer.Ui.GroupActionForm.NameField.Title@]:")
		ConditionLbl.Text = RuntimeContext.Localize ("[@Designer.Ui.GroupActionForm.ConditionField.Title@]:")
		' The base Initialize is called last, after the size, position and texts are set here.
		MyBase.Initialize()
	End Sub


	''' <summary>
	''' PErform layouting
	''' </summary>
	''' <remarks></remarks>
	Friend Overrides Sub PerformLayouting()
		MyBase.PerformLayouting()

		With NameFld
			.Width = Me.DpiContext.Scale(340)
			.Height = Me.DpiContext.Scale(27)
			' Right-aligns the field with the cancel button. For example, with CancelBtn.Right at
			' 480 and a width of 340, Left becomes 140.
			.Left = CancelBtn.Right - .Width
			.Top = ClientRectangle.Height - CancelBtn.Bottom
			.PerformLayouting()
		End With

		With NameLbl
			' The label's left inset reuses the same value as the name field's top offset.
			.Left = ClientRectangle.Height - CancelBtn.Bottom
			.Top = NameFld.Top + Me.DpiContext.Scale(4)
		End With


		With ConditionFld
			.Width = NameFld.Width
			.Height = NameFld.Height
			.Left = CancelBtn.Right - .Width
			' The condition field goes a scaled 6 pixels below the name field and takes its width
			' and height.
			.Top = NameFld.Bottom + Me.DpiContext.Scale(6)
			.PerformLayouting()
		End With

		With ConditionLbl
			.Left = ClientRectangle.Height - CancelBtn.Bottom
			.Top = ConditionFld.Top + Me.DpiContext.Scale(4)
		End With



	End Sub

	#End Region


	#Region "Validation overrides"

	''' <summary>
	''' Validate form data
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides Function ValidateFormData() As Boolean
		' In VB a Nothing string also equals String.Empty, so a missing name is rejected as well.
		' A name made only of spaces passes. The condition is not checked.
		If NameFld.Value = String.Empty Then
			MessageBox.Show(RuntimeContext.Localize ("[@Designer.Ui.GroupActionForm.ValidationMessage.EnterName@]"), RuntimeContext.Localize ("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Return False
		End If
		Return True
	End Function

	#End Region


	#Region "Form data overrides"

	''' <summary>
	''' Load entity data to form
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides Sub LoadEntityStructure()
		NameFld.Value = Entity.Name
		ConditionFld.Value = Entity.Condition
	End Sub


	''' <summary>
	''' Save form data to entity
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides Sub SaveEntityStructure()
		' Only Name and Condition are written back; any other members of the entity are left as
		' they were.
		Entity.Name = NameFld.Value
		Entity.Condition = ConditionFld.Value
	End Sub

	#End Region

End Class
End Namespace
