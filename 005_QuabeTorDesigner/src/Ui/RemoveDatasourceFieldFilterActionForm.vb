' Dialog that edits the single datasource field of a remove-datasource-field-filter action.
' EntityStructureType tells the base form which structure to use, and the typed Entity property
' casts the base entity to it. LoadEntityStructure copies the field into the picker, and
' ValidateFormData blocks saving while no field is chosen. SaveEntityStructure then writes the
' picker's value back. PerformLayouting recomputes DPI-scaled positions each time and aligns the
' picker's right edge with the cancel button.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Class RemoveDatasourceFieldFilterActionForm
  Inherits EntityForm

#Region " Class Properties "

  Protected Overrides ReadOnly Property EntityStructureType As Type
    Get
      Return GetType(RemoveDatasourceFieldFilterActionStructure)
    End Get
  End Property
  Protected Shadows Property Entity As RemoveDatasourceFieldFilterActionStructure
    Get
      ' CType throws InvalidCastException if the base entity holds any other structure type.
      Return CType(MyBase.Entity, RemoveDatasourceFieldFilterActionStructure)
    End Get
    Set
      MyBase.Entity = Value
    End Set
  End Property

#End Region
#Region " Initializing "

  Friend Sub New()
    InitializeComponent()

    Initialize()
  End Sub

#End Region
#Region " Layouting "

  Friend Overrides Sub PerformLayouting()
    MyBase.PerformLayouting()

    With DatasourceFieldFld
      .Width = DpiContext.Scale(370)
      .Height = DpiContext.Scale(27)

      .Left = CancelBtn.Right - .Width
      .Top = ClientRectangle.Height - CancelBtn.Bottom

      ' The picker lays out its own content only after its new scaled 370 by 27 size is set.
      .PerformLayouting()
    End With

    With DatasourceFieldLbl
      .Left = ClientRectangle.Height - CancelBtn.Bottom
      .Top = DatasourceFieldFld.Top + DpiContext.Scale(4)
    End With
  End Sub

#End Region
#Region " Form Validating "

  Protected Overrides Function ValidateFormData() As Boolean
    ' With no field selected, a localized warning is shown and False keeps the form from saving.
    If DatasourceFieldFld.Value Is Nothing Then
      MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.RemoveDatasourceFieldFilterActionForm.ValidationMessage.SelectDatasourceField@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)

      Return False
    End If

    Return True
  End Function

#End Region
#Region " Load/Save Data "

  Protected Overrides Sub LoadEntityStructure()
    DatasourceFieldFld.Value = Entity.DatasourceField
  End Sub

  Protected Overrides Sub SaveEntityStructure()
    Entity.DatasourceField = DatasourceFieldFld.Value
  End Sub

#End Region
End Class
End Namespace
