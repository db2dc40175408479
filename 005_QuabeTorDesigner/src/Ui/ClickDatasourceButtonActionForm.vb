' Edits a click-button action in a dialog: the constructor builds the controls and then calls
' Initialize, which sizes, centers and labels the form before passing on to the base form's setup.
' The base EntityForm drives the rest through EntityStructureType and the shadowed Entity.
' LoadEntityStructure copies the entity's Button into the picker field, ValidateFormData refuses
' an empty pick, and SaveEntityStructure writes the pick back. PerformLayouting places the picker
' and its label relative to CancelBtn.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui

Partial Friend Class ClickDatasourceButtonActionForm : Inherits EntityForm

    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(ClickDatasourceButtonActionStructure)
        End Get
    End Property

#Region "Entity"

    ''' <summary>
    ''' Typed view over the base Entity; the CType cast throws if the base holds an object of
    ''' another structure type, while Nothing passes through.
    ''' </summary>
    Protected Shadows Property Entity As ClickDatasourceButtonActionStructure
        Get
            Return CType(MyBase.Entity, ClickDatasourceButtonActionStructure)
        End Get
        Set(value As ClickDatasourceButtonActionStructure)
            MyBase.Entity = value
        End Set
    End Property

#End Region

    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize()

    End Sub

    Friend Overrides Sub Initialize()
        ' Initialize →
        MyBase.Width = Me.DpiContext.Scale(500)
        MyBase.Height = Me.DpiContext.Scale(120)

        MyBase.CenterToParent()

        Me.Text = RuntimeContext.Localize("[@Designer.Ui.ClickDatasourceButtonActionForm.Title@]")

        Me.ButtonLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ClickDatasourceButtonActionForm.ButtonField.Title@]:")
        Me.ButtonFld.RequiredFeatures.Add(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.SupportsClicking)

        MyBase.Initialize()
        ' Initialize ←
    End Sub

    ''' <summary>
    ''' The base layout runs first. The picker is then right-aligned with CancelBtn: a
    ''' CancelBtn.Right of 480 and a width of 340 give a Left of 140. Its Top is set to the distance
    ''' between CancelBtn's bottom and the bottom of the client area.
    ''' </summary>
    Friend Overrides Sub PerformLayouting()
        ' Perform layouting →
        MyBase.PerformLayouting()
        With Me.ButtonFld
            .Width = Me.DpiContext.Scale(340)
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.CancelBtn.Right - .Width
            .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .PerformLayouting()
        End With
        With Me.ButtonLbl
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .Top = Me.ButtonFld.Top + Me.DpiContext.Scale(4)
        End With
        ' Perform layouting ←
    End Sub

    Protected Overrides Function ValidateFormData() As Boolean
        ' Validate form data →
        If (Me.ButtonFld.Value Is Nothing) Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.ClickDatasourceButtonActionForm.ValidationMessage.SelectButton@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
        ' Validate form data ←
    End Function

    Protected Overrides Sub LoadEntityStructure()
        ' Load entity structure →
        Me.ButtonFld.Value = Me.Entity.Button
        ' Load entity structure ←
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        ' Save entity structure →
        Me.Entity.Button = Me.ButtonFld.Value
        ' Save entity structure ←
    End Sub

End Class

End Namespace
