' Provides the dialog for editing a global variable's name and value on top of EntityForm.
' LoadEntityStructure copies the typed Entity into the name and value fields. ValidateFormData
' refuses an empty name or a missing value with a warning box. SaveEntityStructure writes the
' fields back onto the same Entity, and PerformLayouting places both fields and labels relative to
' the cancel button.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Friend Class GlobalVariableForm
    Inherits EntityForm

#Region " Entity properties "
    ''' <summary>
    ''' Shadows the base Entity with the GlobalVariableStructure type; the getter casts with CType,
    ''' so a base entity of any other type fails here rather than later.
    ''' </summary>
    Protected Overloads Property Entity As GlobalVariableStructure
        Get
            Return CType(MyBase.Entity, GlobalVariableStructure)
        End Get
        Set(value As GlobalVariableStructure)
            MyBase.Entity = value
        End Set
    End Property

    Protected Overrides ReadOnly Property EntityStructureType As System.Type
        Get
            Return GetType(GlobalVariableStructure)
        End Get
    End Property

    Protected Overrides ReadOnly Property PersistEntity As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region " Constructors "
    Friend Sub New()
        MyBase.New()
        ' InitializeComponent must run before Initialize, which writes localized text onto the
        ' labels that InitializeComponent creates.
        Me.InitializeComponent()
        Me.Initialize()
    End Sub
#End Region

#Region " General "
    Friend Overrides Sub Initialize()
        MyBase.Width = Me.DpiContext.Scale(600)
        MyBase.Height = Me.DpiContext.Scale(160)
        MyBase.CenterToParent()
        Me.Text = RuntimeContext.Localize("[@Designer.Ui.GlobalVariableForm.Title@]")
        Me.NameLbl.Text = RuntimeContext.Localize("[@Designer.Ui.GlobalVariableForm.NameField.Title@]:")
        Me.ValueLbl.Text = RuntimeContext.Localize("[@Designer.Ui.GlobalVariableForm.ValueField.Title@]:")

        MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        ' Both fields take 85 percent of the client width and are right-aligned with the cancel
        ' button, leaving the strip on the left for the labels.
        With Me.NameFld
            .Width = Convert.ToInt32(MyBase.ClientRectangle.Width * 0.85D)
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.CancelBtn.Right - .Width
            ' The gap between the cancel button's bottom and the client area's bottom becomes the
            ' name field's top offset, and the name label reuses that same value as its left
            ' offset.
            .Top = MyBase.ClientRectangle.Height - Me.CancelBtn.Bottom
            .PerformLayouting()
        End With

        With Me.NameLbl
            .Left = MyBase.ClientRectangle.Height - Me.CancelBtn.Bottom
            ' Each label sits 4 scaled pixels below its field's top, offsetting the label text
            ' against the taller field.
            .Top = Me.NameFld.Top + Me.DpiContext.Scale(4)
        End With

        With Me.ValueFld
            .Width = Convert.ToInt32(MyBase.ClientRectangle.Width * 0.85D)
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.CancelBtn.Right - .Width
            .Top = Me.NameFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With

        With Me.ValueLbl
            .Left = Me.NameLbl.Left
            .Top = Me.ValueFld.Top + Me.DpiContext.Scale(4)
        End With
    End Sub
#End Region

#Region " Validation"
    Protected Overrides Function ValidateFormData() As Boolean
        ' In Visual Basic a Nothing string compares equal to String.Empty, so an unset name is
        ' rejected here too; the value field is only checked for Nothing.
        If (Me.NameFld.Value = String.Empty) Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.GlobalVariableForm.ValidationMessage.EnterName@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If (Me.ValueFld.Value Is Nothing) Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.GlobalVariableForm.ValidationMessage.EnterValue@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True
    End Function
#End Region

    Protected Overrides Sub LoadEntityStructure()
        Me.NameFld.Value = Me.Entity.Name
        Me.ValueFld.Value = Me.Entity.Value
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        Me.Entity.Name = Me.NameFld.Value
        Me.Entity.Value = Me.ValueFld.Value
    End Sub
End Class
End Namespace
