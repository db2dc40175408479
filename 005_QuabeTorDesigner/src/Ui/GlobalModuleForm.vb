' Provides a dialog for editing a global module entity, which consists of a name and VB.NET code.
' The constructor builds the controls, and then `Initialize` sizes the dialog, sets up the code
' editor and applies localized captions before handing over to the base form.
' `LoadEntityStructure` and `SaveEntityStructure` copy the name and code between the typed
' `Entity` and the fields. `ValidateFormData` stops the dialog from accepting an empty name. The
' syntax button sends the current, possibly unsaved, field values to `UiSupporter` for checking.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data

Namespace Ui
Friend Class GlobalModuleForm
    Inherits EntityForm


#Region "[properties]"

    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(GlobalModuleStructure)
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base entity. The cast throws if the base holds any type other than
    ''' `GlobalModuleStructure`.
    ''' </summary>
    Protected Shadows Property Entity As GlobalModuleStructure
        Get
            Return CType(MyBase.Entity, GlobalModuleStructure)
        End Get
        Set(value As GlobalModuleStructure)
            MyBase.Entity = value
        End Set
    End Property

    Protected Overrides ReadOnly Property PersistEntity As Boolean
        Get
            Return True
        End Get
    End Property

#End Region


#Region "[methods]"

    Friend Sub New()
        Call Me.InitializeComponent()
        ' Must run after `InitializeComponent`, because it sets properties on the designer-created
        ' controls.
        Call Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        Me.Width = Me.DpiContext.Scale(1000.0F)
        Me.Height = Me.DpiContext.Scale(600.0F)
        Call Me.CenterToParent()

        Call Me.CodeEdt.InitializeVbNet()

        Me.Text = RuntimeContext.Localize("[@Designer.Ui.GlobalModuleForm.Title@]")
        Me.NameLbl.Text = RuntimeContext.Localize("[@Designer.Ui.GlobalModuleForm.NameField.Title@]:")

        ' The base initialization runs last, after the size, editor mode and captions are already
        ' set.
        Call MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        Call MyBase.PerformLayouting()
        With Me.NameFld
            ' The name field takes 85% of the client width. For example, a 1000-pixel client area
            ' gives an 850-pixel field.
            .Width = Convert.ToInt32(Me.ClientRectangle.Width * 0.85D)
            .Height = Me.DpiContext.Scale(27.0F)
            ' Aligns the field's right edge with the cancel button's right edge.
            .Left = Me.CancelBtn.Right - .Width
            .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .PerformLayouting()
        End With

        With Me.NameLbl
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .Top = Me.NameFld.Top + Me.DpiContext.Scale(4.0F)
        End With

        With Me.CodeEdt
            .Left = Me.NameLbl.Left
            .Top = Me.NameFld.Bottom + Me.DpiContext.Scale(8.0F)
            ' Leaves a right margin equal to the left margin.
            .Width = Me.ClientRectangle.Width - 2 * .Left
            ' Fills the space down to the OK button row and leaves a 10-pixel scaled gap above it.
            .Height = Me.OkayBtn.Top - .Top - Me.DpiContext.Scale(10.0F)
            .FontSize = Me.DpiContext.Scale(12.0F)
        End With

        With Me.ValidateSyntaxBtn
            .Left = Me.CodeEdt.Left
            .Top = Me.OkayBtn.Top
            .Width = Me.OkayBtn.Width
            .Height = Me.OkayBtn.Height
            .Image = Me.DpiContext.Scale(My.Resources.Image_ValidateSyntax_016)
        End With
    End Sub

    Protected Overrides Function ValidateFormData() As Boolean
        ' Only an exactly empty name is rejected. A name made only of spaces passes this check.
        If Me.NameFld.Value = String.Empty Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.GlobalModuleForm.ValidationMessage.EnterName@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        Else
            Return True
        End If
    End Function

    Protected Overrides Sub LoadEntityStructure()
        Me.NameFld.Value = Me.Entity.Name
        Me.CodeEdt.Content = Me.Entity.Code
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        Me.Entity.Name = Me.NameFld.Value
        Me.Entity.Code = Me.CodeEdt.Content
    End Sub

#End Region


#Region "[event handlers]"

    Private Sub ValidateSyntaxButton_Click(sender As Object, e As EventArgs) Handles ValidateSyntaxBtn.Click
        ' Checks the text currently in the fields, not the stored entity values, so the code can
        ' be checked before it is saved.
        Call UiSupporter.PerformSyntaxValidation(Nothing, Me.Entity.Id, Me.NameFld.Value, Me.CodeEdt.Content)
    End Sub

#End Region

End Class
End Namespace
