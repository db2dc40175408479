' Edits the code text of an execute-code action entity in a small dialog built on EntityForm. The
' constructor builds the controls and then runs Initialize, which sizes and titles the form before
' handing over to the base. LoadEntityStructure copies the entity's Code into CodeFld, and
' ValidateFormData rejects a Nothing value with a warning. SaveEntityStructure writes the field
' back through the typed Entity property.
Imports System.Windows.Forms
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class ExecuteCodeActionForm
    Inherits EntityForm

    Friend Sub New()
        Me.InitializeComponent()
        ' Initialize runs after InitializeComponent because it sets text on CodeLbl, which must
        ' already exist.
        Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        ' Sizes are given as unscaled values of 500 by 125, and DpiContext.Scale converts them for
        ' the current display.
        Me.Width = Me.DpiContext.Scale(500)
        Me.Height = Me.DpiContext.Scale(125)
        Me.CenterToParent()

        Me.Text = RuntimeContext.Localize("[@Designer.Ui.ExecuteCodeActionForm.Title@]")

        Me.CodeLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ExecuteCodeActionForm.CodeField.Title@]" & ":")

        MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        ' The base layout runs first, so CancelBtn already has its position when CodeFld is placed
        ' relative to it.
        MyBase.PerformLayouting()

        With Me.CodeFld
            .Width = Me.DpiContext.Scale(340)
            .Height = Me.DpiContext.Scale(27)
            ' The field's right edge lines up with the cancel button's right edge.
            .Left = Me.CancelBtn.Right - .Width
            .Top = Me.ClientRectangle.Height - CancelBtn.Bottom

            .PerformLayouting()
        End With

        With Me.CodeLbl
            .Left = Me.ClientRectangle.Height - CancelBtn.Bottom
            .Top = Me.CodeFld.Top + Me.DpiContext.Scale(4)
        End With
    End Sub

    Protected Overrides Function ValidateFormData() As Boolean
        ' Only Nothing counts as missing, and returning False reports the form data as invalid.
        If Me.CodeFld.Value Is Nothing Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.ExecuteCodeActionForm.ValidationMessage.EnterCode@]"),
                    RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    Protected Overrides Sub LoadEntityStructure()
        Me.CodeFld.Value = Me.Entity.Code
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        Me.Entity.Code = Me.CodeFld.Value
    End Sub

    Protected Overrides ReadOnly Property EntityStructureType As System.Type
        Get
            Return GetType(ExecuteCodeActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' The getter casts the base entity, so an entity of any other type raises
    ''' InvalidCastException.
    ''' </summary>
    Protected Shadows Property Entity As ExecuteCodeActionStructure
        Get
            Return CType(MyBase.Entity, ExecuteCodeActionStructure)
        End Get
        Set(value As ExecuteCodeActionStructure)
            MyBase.Entity = value
        End Set
    End Property
End Class
End Namespace
