Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime
Imports System.Windows.Forms

Namespace Ui
''' <summary>
''' Dialog that edits the CultureName of an ActivateCultureActionStructure.
''' </summary>
Friend Class ActivateCultureActionForm
    Inherits EntityForm

    ''' <summary>
    ''' Gets the type of the structure for this type of entity.
    ''' </summary>
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(ActivateCultureActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the entity associated with this form.
    ''' </summary>
    Protected Shadows Property Entity As ActivateCultureActionStructure
        Get
            ' Typed view of the base entity; DirectCast throws if the base holds another structure
            ' type.
            Return DirectCast(MyBase.Entity, ActivateCultureActionStructure)
        End Get
        Set(value As ActivateCultureActionStructure)
            MyBase.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new instance of this class.
    ''' </summary>
    Friend Sub New()

        ' Required for Windows Form Designer support
        InitializeComponent()
        ' Runs after InitializeComponent because it sets localized text on controls created there.
        Initialize()

    End Sub

    ''' <summary>
    ''' Initializes the user interface and tool tips.
    ''' </summary>
    Friend Overrides Sub Initialize()

        ' Form
        Me.Width = Me.DpiContext.Scale(500)                            ' Required because of localization length
        Me.Height = Me.DpiContext.Scale(130)
        Me.CenterToParent()
        Me.Text = RuntimeContext.Localize("[@Designer.Ui.ActivateCultureActionForm.Title@]")                        ' *** Localizable ***

        ' Culture Name Field
		CultureNameLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ActivateCultureActionForm.CultureNameField.Title@]:")         ' *** Localizable ***

        ' The base initialization runs after this form's size and texts are set.
        MyBase.Initialize()

    End Sub

	''' <summary>
	''' Performs layouting.
	''' </summary>
	Friend Overrides Sub PerformLayouting()

		' Mandatory call for entity forms
		MyBase.PerformLayouting()

		' Perform non-floating code here
		With CultureNameFld
			.Width = Me.DpiContext.Scale(340)
			.Height = Me.DpiContext.Scale(27)
			' Aligns the field's right edge with the Cancel button's right edge.
			.Left = CancelBtn.Right - .Width
			.Top = ClientRectangle.Height - CancelBtn.Bottom
			' Called after the size is set so the field lays out its children at the final size.
			.PerformLayouting()
		End With
		With CultureNameLbl
			.Left = ClientRectangle.Height - CancelBtn.Bottom
			' Placed 4 scaled pixels below the field's top.
			.Top = CultureNameFld.Top + Me.DpiContext.Scale(4)
		End With

	End Sub

	''' <summary>
	''' Validates the form's data.
	''' </summary>
	''' <returns>Returns true if the user input is valid.</returns>
	Protected Overrides Function ValidateFormData() As Boolean

		' Only a missing value is rejected; any non-Nothing expression is accepted.
		If CultureNameFld.Value Is Nothing Then
			System.Windows.Forms.MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.ActivateCultureActionForm.ValidationMessage.EnterCultureName@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)                  ' *** Localizable ***
			Return False
		End If

		Return True

	End Function

	''' <summary>
	''' Loads the form's entity structure into the form data.
	''' </summary>
	Protected Overrides Sub LoadEntityStructure()
		' Must mirror SaveEntityStructure so opening and saving without edits keeps CultureName
		' unchanged.
		CultureNameFld.Value = Entity.CultureName
	End Sub

	''' <summary>
	''' Save the form data into the form's entity structure.
	''' </summary>
	Protected Overrides Sub SaveEntityStructure()
		Entity.CultureName = CultureNameFld.Value
	End Sub

End Class
End Namespace
