' Edits a SetDatasourceVariableActionStructure in a dialog with two fields: the datasource
' variable and the value to assign to it. The constructor sizes and localizes the form before the
' base initialization runs. PerformLayouting stacks the value field under the variable field, with
' both right-aligned to the cancel button. ValidateFormData requires both fields to be filled.
' LoadEntityStructure and SaveEntityStructure copy the two values between the fields and the typed
' Entity.
Imports System.ComponentModel
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Utils
Imports QuabeTor.Interop

Namespace Ui
''' <summary>
''' Defines "Set datasource variable" action form.
''' </summary>
Friend Class SetDatasourceVariableActionForm
    Inherits EntityForm

    ''' <inheritdoc />
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(SetDatasourceVariableActionStructure)
        End Get
    End Property

    ''' <inheritdoc />
    Protected Shadows Property Entity As SetDatasourceVariableActionStructure
        Get
            ' DirectCast throws InvalidCastException if the base Entity holds another type, while
            ' Nothing passes through as Nothing.
            Return DirectCast(MyBase.Entity, SetDatasourceVariableActionStructure)
        End Get
        Set(value As SetDatasourceVariableActionStructure)
            MyBase.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' Initializes new instance of <see cref="SetDatasourceVariableActionForm"/> class.
    ''' </summary>
    Friend Sub New()
        InitializeComponent()

        Initialize()
    End Sub

    ''' <inheritdoc />
    Friend Overrides Sub Initialize()
        ' Sizes are given in unscaled units and scaled by the DPI context, so the 500 by 155
        ' dialog keeps its proportions. CenterToParent runs after sizing, so centering uses the
        ' final size.
        Width = Me.DpiContext.Scale(500F)
        Height = Me.DpiContext.Scale(155F)
        CenterToParent()
        Me.Text = RuntimeContext.Localize("[@Designer.Ui.SetDatasourceVariableActionForm.Title@]")

        DatasourceVariableLbl.Text = RuntimeContext.Localize("[@Designer.Ui.SetDatasourceVariableActionForm.DatasourceVariableField.Title@]:")
        ValueLbl.Text = RuntimeContext.Localize("[@Designer.Ui.SetDatasourceVariableActionForm.ValueField.Title@]:")

        MyBase.Initialize()
    End Sub

    ''' <inheritdoc />
    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        With DatasourceVariableFld
            .Width = Me.DpiContext.Scale(340.0F)
            .Height = Me.DpiContext.Scale(27.0F)
            ' Aligns the field's right edge with the cancel button's right edge. The top offset
            ' equals the gap below the cancel button, so the top margin matches the bottom margin.
            .Left = CancelBtn.Right - .Width
            .Top = ClientRectangle.Height - CancelBtn.Bottom
            .PerformLayouting()
        End With

        With DatasourceVariableLbl
            ' Reuses that same gap as the left margin.
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            ' The 4-unit offset lines the label text up with the field's content.
            .Top = DatasourceVariableFld.Top + Me.DpiContext.Scale(4.0F)
        End With

        With ValueFld
            .Width = DatasourceVariableFld.Width
            .Height = DatasourceVariableFld.Height
            .Left = CancelBtn.Right - .Width
            ' Same size and right alignment as the variable field, placed 6 scaled units below it.
            .Top = DatasourceVariableFld.Bottom + Me.DpiContext.Scale(6.0F)
            .PerformLayouting()
        End With

        With ValueLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = ValueFld.Top + Me.DpiContext.Scale(4.0F)
        End With
    End Sub

    ''' <inheritdoc />
    Protected Overrides Function ValidateFormData() As Boolean
        ' The variable is checked first, so when both fields are empty only the variable message
        ' appears.
        If DatasourceVariableFld.Value Is Nothing Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.SetDatasourceVariableActionForm.ValidationMessage.SelectVariable@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        ElseIf ValueFld.Value Is Nothing Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.SetDatasourceVariableActionForm.ValidationMessage.EnterValue@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True
    End Function

    ''' <inheritdoc />
    Protected Overrides Sub LoadEntityStructure()
        DatasourceVariableFld.Value = Entity.DatasourceVariable
        ValueFld.Value = Entity.Value
    End Sub

    ''' <inheritdoc />
    Protected Overrides Sub SaveEntityStructure()
        ' Writes through the shadowed Entity, so the base Entity must already hold this structure
        ' type.
        Entity.DatasourceVariable = DatasourceVariableFld.Value
        Entity.Value = ValueFld.Value
    End Sub
End Class
End Namespace
