' Edits a filter action: it picks a datasource field, a list of value expressions and four boolean
' options, plus the appearance page that ActionSheet supplies. InitializeUi builds the General
' page in a fixed order, then calls InitializeAppearancePage, so General is the first page and
' Appearance follows. Selecting a datasource field passes that field reference to the values
' editor through a ValueChanged handler. Load and write both call the base first, so the
' properties that ActionSheet handles are done before this sheet's own fields. Each checkbox maps
' one to one to a Boolean on the entity.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class FilterDatasourceFieldActionSheet : Inherits ActionSheet(Of Persistency.Entities.FilterDatasourceFieldAction)

#Region "Controls"
#Region "'General' page"
    ''' <summary>
    ''' The feature array limits the choice to datasource fields marked Filterable.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DatasourceFieldField As New DatasourceFieldField("[@ManagementService.Ui.FilterDatasourceFieldActionSheet.GeneralPage.DatasourceFieldField.Title@]", New Persistency.Entities.DatasourceFeature() {Persistency.Entities.DatasourceFeature.Filterable})
    ''' <summary>
    ''' DefaultDynamic sets the expression type that the value editors are created with.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ValuesField As New ExpressionsField("[@ManagementService.Ui.FilterDatasourceFieldActionSheet.GeneralPage.ValuesField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_InvertFilterField As New CheckboxField("[@ManagementService.Ui.FilterDatasourceFieldActionSheet.GeneralPage.InvertFilterField.Title@]")
    Private ReadOnly Property GeneralPage_PerformMatchFilterField As New CheckboxField("[@ManagementService.Ui.FilterDatasourceFieldActionSheet.GeneralPage.PerformMatchFilterField.Title@]")
    Private ReadOnly Property GeneralPage_RemoveFilterIfListIsEmptyField As New CheckboxField("[@ManagementService.Ui.FilterDatasourceFieldActionSheet.GeneralPage.RemoveFilterIfListIsEmptyField.Title@]")
    Private ReadOnly Property GeneralPage_IsOptionalField As New CheckboxField("[@ManagementService.Ui.FilterDatasourceFieldActionSheet.GeneralPage.IsOptionalField.Title@]")
#End Region
#End Region

#Region "Construction"
    Friend Sub New(ByVal pFilterDatasourceFieldAction As Persistency.Entities.FilterDatasourceFieldAction)
      MyBase.New(Symbol.Filter, pFilterDatasourceFieldAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New SheetPage("[@ManagementService.Ui.FilterDatasourceFieldActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_DatasourceFieldField)
        ' Keeps the values editor tied to the chosen field: each new selection is cast to a
        ' DatasourceFieldReference and assigned to GeneralPage_ValuesField.DatasourceField. A
        ' value of another type would make this CType throw.
        AddHandler GeneralPage_DatasourceFieldField.ValueChanged, Sub(ByVal pValue As Object) GeneralPage_ValuesField.DatasourceField = CType(pValue, Persistency.Entities.DatasourceFieldReference)
        .Add(GeneralPage_ValuesField)
        .Add(GeneralPage_InvertFilterField)
        .Add(GeneralPage_PerformMatchFilterField)
        .Add(GeneralPage_RemoveFilterIfListIsEmptyField)
        .Add(GeneralPage_IsOptionalField)
      End With

      ' Called after the General group is filled, so the appearance page is added as the second
      ' page.
      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As Server.Ui.ComponentLength
      Return ComponentLength.FromAbsolute(775)
    End Function

    Friend Overrides Function GetWindowHeight() As Server.Ui.ComponentLength
      Return ComponentLength.FromAbsolute(525)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' Lets ActionSheet fill its shared fields before the filter-specific ones.
      MyBase.LoadEntityIntoUserInterface()

      ' The datasource field is set before the expressions, so if setting Value raises
      ' ValueChanged, the values editor already knows its field when it gets its expressions.
      GeneralPage_DatasourceFieldField.Value = Entity.DatasourceField
      ' ToArray gives the editor its own array rather than the entity's live collection.
      GeneralPage_ValuesField.Expressions = Entity.Values.ToArray
      GeneralPage_InvertFilterField.Checked = Entity.InvertFilter
      GeneralPage_PerformMatchFilterField.Checked = Entity.PerformMatchFilter
      GeneralPage_RemoveFilterIfListIsEmptyField.Checked = Entity.RemoveFilterIfListIsEmpty
      GeneralPage_IsOptionalField.Checked = Entity.IsOptional
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Entity.DatasourceField = CType(GeneralPage_DatasourceFieldField.Value, Persistency.Entities.DatasourceFieldReference)
      ' ReplaceAll swaps the entire contents of the entity's Values collection for the edited
      ' list, so any value removed in the editor is also removed from the entity.
      Entity.Values.ReplaceAll(GeneralPage_ValuesField.Expressions)
      Entity.InvertFilter = GeneralPage_InvertFilterField.Checked
      Entity.PerformMatchFilter = GeneralPage_PerformMatchFilterField.Checked
      Entity.RemoveFilterIfListIsEmpty = GeneralPage_RemoveFilterIfListIsEmptyField.Checked
      Entity.IsOptional = GeneralPage_IsOptionalField.Checked
    End Sub
#End Region
  End Class
End Namespace
