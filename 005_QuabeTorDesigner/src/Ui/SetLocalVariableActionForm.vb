' Edits a set-local-variable action in a dialog with two fields, a name and a value. The
' constructor builds the controls and runs Initialize, which sizes and localizes the form before
' handing over to the base Initialize. LoadEntityStructure copies the entity's name and value into
' the fields. ValidateFormData requires both before SaveEntityStructure writes them back.
' PerformLayouting places the fields relative to the cancel button that the base layout has
' already positioned.
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Class SetLocalVariableActionForm
    Inherits EntityForm

    Friend Sub New()
        Me.InitializeComponent()
        Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        ' Sizes pass through DpiContext.Scale so the dialog keeps its proportions at other display
        ' scalings.
        Me.Width = Me.DpiContext.Scale(500)
        Me.Height = Me.DpiContext.Scale(155)
        Me.CenterToParent()

        Me.Text = RuntimeContext.Localize("[@Designer.Ui.SetLocalVariableActionForm.Title@]")
        Me.NameLbl.Text = RuntimeContext.Localize("[@Designer.Ui.SetLocalVariableActionForm.NameField.Title@]:")
        Me.ValueLbl.Text = RuntimeContext.Localize("[@Designer.Ui.SetLocalVariableActionForm.ValueField.Title@]:")

        ' The base Initialize runs last, after the size and captions are already set.
        MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        ' The base layout must run first, because the positions below read the cancel button's
        ' Right and Bottom.
        MyBase.PerformLayouting()

        With Me.NameFld
            .Width = Me.DpiContext.Scale(340)
            .Height = Me.DpiContext.Scale(27)
            ' Right-aligns the field with the cancel button: at a scale of 1, Left =
            ' CancelBtn.Right - 340.
            .Left = Me.CancelBtn.Right - .Width
            ' The top margin equals the gap below the cancel button, so the field sits as far from
            ' the top edge as the button sits from the bottom edge.
            .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .PerformLayouting()
        End With

        With Me.NameLbl
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            ' The 4-unit offset moves the label down so its text lines up with the taller field.
            .Top = Me.NameFld.Top + Me.DpiContext.Scale(4)
        End With

        With Me.ValueFld
            .Width = Me.NameFld.Width
            .Height = Me.NameFld.Height
            .Left = Me.CancelBtn.Right - .Width
            ' The value field takes the name field's size and sits 6 scaled units below it.
            .Top = Me.NameFld.Bottom + Me.DpiContext.Scale(6)
            .PerformLayouting()
        End With

        With Me.ValueLbl
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .Top = Me.ValueFld.Top + Me.DpiContext.Scale(4)
        End With
    End Sub

    Protected Overrides Function ValidateFormData() As Boolean
        ' The name is checked before the value, so only the first missing entry is reported;
        ' returning False keeps the data from being saved.
        If (Me.NameFld.Value = String.Empty) Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.SetLocalVariableActionForm.ValidationMessage.EnterName@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        ElseIf (Me.ValueFld.Value Is Nothing) Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.SetLocalVariableActionForm.ValidationMessage.EnterValue@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True
    End Function

    Protected Overrides Sub LoadEntityStructure()
        Me.NameFld.Value = Me.Entity.Name
        Me.ValueFld.Value = Me.Entity.Value
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        Me.Entity.Name = Me.NameFld.Value
        Me.Entity.Value = Me.ValueFld.Value
    End Sub

    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(QuabeTor.Interop.SetLocalVariableActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' Gives typed access to the base entity; DirectCast throws InvalidCastException if the base
    ''' holds a different structure type.
    ''' </summary>
    Protected Shadows Property Entity As QuabeTor.Interop.SetLocalVariableActionStructure
        Get
            Return DirectCast(MyBase.Entity, QuabeTor.Interop.SetLocalVariableActionStructure)
        End Get
        Set(value As QuabeTor.Interop.SetLocalVariableActionStructure)
            MyBase.Entity = value
        End Set
    End Property

End Class
End Namespace
