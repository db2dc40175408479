' Provides the editor dialog for an action that activates a theme on a datasource, built on the
' EntityForm hooks it overrides. Initialize sets the size and the localized captions, and
' PerformLayouting stacks the datasource and theme fields under offsets taken from CancelBtn.
' LoadSupportingData fills the datasource list under a data lock with only theme-capable
' datasources. The entity keeps a datasource object, but the form works with its Id:
' LoadEntityStructure writes the Id into the field, and SaveEntityStructure resolves it back
' through DataContext.GetDatasource. ValidateFormData requires both a datasource and a theme id.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class ActivateDatasourceThemeActionForm
    Inherits EntityForm

    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(ActivateDatasourceThemeActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' Gives typed access over MyBase.Entity, so reads and writes here and in the base class touch
    ''' the same object.
    ''' </summary>
    Protected Shadows Property Entity As ActivateDatasourceThemeActionStructure
        Get
            Return MyBase.Entity
        End Get
        Set
            MyBase.Entity = Value
        End Set
    End Property

    Friend Sub New()
        MyBase.New()

        InitializeComponent()
        ' Runs after InitializeComponent because it sets text on the designer-created labels.
        Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        Width = DpiContext.Scale(500)
        Height = DpiContext.Scale(155)
        CenterToParent()
        Text = RuntimeContext.Localize("[@Designer.Ui.ActivateDatasourceThemeActionForm.Title@]")
        DatasourceLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ActivateDatasourceThemeActionForm.DatasourceField.Title@]:")
        ThemeIdLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ActivateDatasourceThemeActionForm.ThemeIdField.Title@]:")
        ' The base Initialize runs last, after this form's size and captions are set.
        MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        ' Base layout runs first so that CancelBtn has its final position before it is used as an
        ' anchor below.
        MyBase.PerformLayouting()

        With DatasourceFld
            .Width = DpiContext.Scale(340)
            .Height = DpiContext.Scale(27)
            ' Right-aligns the field with CancelBtn; at width 340 its left edge is CancelBtn.Right
            ' - 340.
            .Left = CancelBtn.Right - .Width
            ' Reuses the gap below CancelBtn as the top margin, so the top and bottom spacing
            ' match.
            .Top = ClientRectangle.Height - CancelBtn.Bottom
            .PerformLayouting()
        End With
        With DatasourceLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = DatasourceFld.Top + DpiContext.Scale(4)
        End With
        With ThemeIdFld
            .Width = DatasourceFld.Width
            .Height = DatasourceFld.Height
            .Left = CancelBtn.Right - .Width
            ' The theme field is stacked 6 scaled pixels under the datasource field and shares its
            ' size and right edge.
            .Top = DatasourceFld.Bottom + DpiContext.Scale(6)
            .PerformLayouting()
        End With
        With ThemeIdLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = ThemeIdFld.Top + DpiContext.Scale(4)
        End With
    End Sub

    Protected Overrides Sub LoadSupportingData()
        ' Holds the data lock while the datasources are queried; Using releases it even if the
        ' query throws.
        Using DataContext.CreateLock()
            With DatasourceFld
                ' Clears the list first so that a repeated load does not duplicate entries.
                .ClearItems()
                For Each qDatasource In (From qItem In DataContext.Datasources
                                         Where qItem.HasFeatures(DatasourceFeature.Themes)
                                         Order By qItem.Name)
                    ' Shows the Name but stores the Id, which the load and save methods exchange
                    ' as a Guid.
                    .AddItem(New DropDownItem(qDatasource.Name, qDatasource.Id))
                Next
            End With
        End Using
    End Sub

    Protected Overrides Function ValidateFormData() As Boolean
        ' Checks run in order, and the first failure warns and returns False, so at most one
        ' message appears.
        If Not DatasourceFld.HasSelection() Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.ActivateDatasourceThemeActionForm.ValidationMessage.SelectDatasource@]"),
                            RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Return False
        ElseIf ThemeIdFld.Value Is Nothing Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.ActivateDatasourceThemeActionForm.ValidationMessage.EnterThemeId@]"),
                            RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Return False
        Else
            Return True
        End If
    End Function

    Protected Overrides Sub LoadEntityStructure()
        ' With no datasource the field stays unselected, and validation then asks for one.
        If Entity.Datasource IsNot Nothing Then DatasourceFld.Value = Entity.Datasource.Id
        ThemeIdFld.Value = Entity.ThemeId
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        Entity.Datasource = DataContext.GetDatasource(DatasourceFld.GetValueAs(Of Guid))
        Entity.ThemeId = ThemeIdFld.Value
    End Sub

End Class
End Namespace
