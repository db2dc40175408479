' A dialog that edits a RemoveAllDatasourceFieldFiltersActionStructure entity through a single
' datasource selection field. LoadEntityStructure copies the entity's datasource Id into the
' field. ValidateFormData refuses to continue while nothing is selected. SaveEntityStructure turns
' the selected Guid back into a datasource object through the data context. The constructor runs
' InitializeComponent before Initialize, so the controls exist when Initialize sizes the form and
' sets localized texts.
Namespace Ui
Friend Class RemoveAllDatasourceFieldFiltersActionForm
    Inherits EntityForm


#Region "Properties"

    Protected Overrides ReadOnly Property EntityStructureType() As System.Type
        Get
            Return GetType(QuabeTor.Interop.RemoveAllDatasourceFieldFiltersActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' Shadows gives a typed view over the base Entity storage, so CType throws if the base holds
    ''' any other entity type.
    ''' </summary>
    Protected Shadows Property Entity() As QuabeTor.Interop.RemoveAllDatasourceFieldFiltersActionStructure
        Get
            Return CType(MyBase.Entity, QuabeTor.Interop.RemoveAllDatasourceFieldFiltersActionStructure)
        End Get
        Set(ByVal value As QuabeTor.Interop.RemoveAllDatasourceFieldFiltersActionStructure)
            MyBase.Entity = value
        End Set
    End Property

#End Region

#Region "Construction"

    Friend Sub New()
        InitializeComponent()
        Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        Width = DpiContext.Scale(500I)
        Height = DpiContext.Scale(130I)
        CenterToParent()
        Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RemoveAllDatasourceFieldFiltersActionForm.Title@]")

        DatasourceLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RemoveAllDatasourceFieldFiltersActionForm.DatasourceField.Title@]:")

        ' The base Initialize runs last, after this form's size and texts are set.
        MyBase.Initialize()
    End Sub

#End Region

#Region "Functionality"

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()
        With DatasourceFld
            .Width = DpiContext.Scale(340I)
            .Height = DpiContext.Scale(27I)
            ' The field's right edge lines up with the Cancel button's right edge.
            .Left = CancelBtn.Right - .Width
            ' The gap below the Cancel button becomes the top margin; for example, a client height
            ' of 130 and a Cancel bottom of 100 give a Top of 30.
            .Top = ClientRectangle.Height - CancelBtn.Bottom
            .PerformLayouting()
        End With

        With DatasourceLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            ' The 4 scaled pixel offset places the label text lower than the field's top edge.
            .Top = DatasourceFld.Top + DpiContext.Scale(4I)
        End With
    End Sub

    Protected Overrides Function ValidateFormData() As Boolean
        If Not DatasourceFld.HasSelection Then
            MessageBox.Show(Runtime.RuntimeContext.Localize("[@Designer.Ui.RemoveAllDatasourceFieldFiltersActionForm.ValidationMessage.SelectDatasource@]"), Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        Return True
    End Function

    Protected Overrides Sub LoadEntityStructure()
        ' A null datasource leaves the field without a selection, which validation then rejects.
        If Entity.Datasource IsNot Nothing Then
            DatasourceFld.Value = Entity.Datasource.Id
        End If
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        ' Validation has already ensured that a selection exists before this converts it to a
        ' Guid.
        Entity.Datasource = Data.DataContext.GetDatasource(DatasourceFld.GetValueAs(Of Guid))
    End Sub

#End Region

End Class
End Namespace
