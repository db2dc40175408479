' Edits a SaveDatasourceToFileSystemAction with a datasource drop-down and a file-path expression
' field. LoadSupportingData fills the drop-down with datasources that have the SavingToFileSystem
' feature and preselects the first one. LoadEntityIntoUserInterface then selects the action's
' datasource by tag and loads its FilePath expression. WriteEntityFromUserInterface stores the
' selected Datasource object and the expression text back on the action.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class SaveDatasourceToFileSystemActionSheet
    Inherits ActionSheet(Of SaveDatasourceToFileSystemAction)

    Friend Sub New(pSaveDatasourceToFileSystemAction As SaveDatasourceToFileSystemAction)
      MyBase.New(Symbol.Datasource, pSaveDatasourceToFileSystemAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Private ReadOnly Property GeneralPage_DatasourceField As New DropDownField("[@ManagementService.Ui.SaveDatasourceToFileSystemActionSheet.GeneralPage.DatasourceField.Title@]")
    Private ReadOnly Property GeneralPage_FilePathField As New ExpressionField("[@ManagementService.Ui.SaveDatasourceToFileSystemActionSheet.GeneralPage.FilePathField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' The group's component collection is kept in a variable so both fields go into the same
      ' group, datasource first and file path second.
      Dim lGeneralPageGroupComponents As ComponentCollection(Of Component) = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SaveDatasourceToFileSystemActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components
      lGeneralPageGroupComponents.Add(GeneralPage_DatasourceField)
      lGeneralPageGroupComponents.Add(GeneralPage_FilePathField)

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      With GeneralPage_DatasourceField.Items
        .Clear()

        ' The filter is on SavingToFileSystem, not Saving, so this list can differ from the one in
        ' SaveDatasourceActionSheet. The list is ordered by Name, and each item is keyed by Id and
        ' tagged with the Datasource.
        For Each lDatasource As Datasource In WorkspaceContext.GetDatasources.Where(Function(qDatasource) qDatasource.HasFeatures(DatasourceFeature.SavingToFileSystem)).OrderBy(Function(qDatasource) qDatasource.Name)
          .Add(New DropDownInput.DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
        Next
      End With

      ' The first datasource by name is preselected, or none when the list is empty. Loading the
      ' entity may then replace this selection.
      GeneralPage_DatasourceField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' The match is on the Datasource objects used as tags, so it depends on LoadSupportingData
      ' having filled the list.
      GeneralPage_DatasourceField.SelectItemByTag(Entity.Datasource)
      GeneralPage_FilePathField.Expression = Entity.FilePath
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Entity.Datasource = GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)()
      ' The path is stored as the expression text the field holds and is not resolved here.
      Entity.FilePath = GeneralPage_FilePathField.Expression
    End Sub
  End Class
End Namespace
