' Edits a SaveDatasourceAction by letting the user pick one workspace datasource from a drop-down.
' LoadSupportingData fills the list with datasources that have the Saving feature.
' LoadEntityIntoUserInterface then selects the action's datasource by matching item tags, so it
' needs the list to be filled first. On write, the tag of the selected item, which is the
' Datasource object itself, becomes the action's Datasource.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class SaveDatasourceActionSheet
    Inherits ActionSheet(Of SaveDatasourceAction)

    Friend Sub New(pSaveDatasourceAction As SaveDatasourceAction)
      MyBase.New(Symbol.Datasource, pSaveDatasourceAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Private ReadOnly Property GeneralPage_DatasourceField As New DropDownField("[@ManagementService.Ui.SaveDatasourceActionSheet.GeneralPage.DatasourceField.Title@]")

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SaveDatasourceActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components.Add(GeneralPage_DatasourceField)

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
        ' Clearing first stops items from an earlier load from piling up.
        .Clear()

        ' Each item uses the Id string as its key, the Name as its shown text and the Datasource
        ' object as its tag. Sorting by Name means SelectFirstOrNone below picks the datasource
        ' that comes first alphabetically.
        For Each lDatasource As Datasource In WorkspaceContext.GetDatasources.Where(Function(qDatasource) qDatasource.HasFeatures(DatasourceFeature.Saving)).OrderBy(Function(qDatasource) qDatasource.Name)
          .Add(New DropDownInput.DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
        Next
      End With

      ' If no datasource has the Saving feature, the list is empty and nothing is selected.
      GeneralPage_DatasourceField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' This replaces the default first selection with the action's own datasource, matched
      ' against the tags added in LoadSupportingData.
      GeneralPage_DatasourceField.SelectItemByTag(Entity.Datasource)
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Entity.Datasource = GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)()
    End Sub
  End Class
End Namespace
