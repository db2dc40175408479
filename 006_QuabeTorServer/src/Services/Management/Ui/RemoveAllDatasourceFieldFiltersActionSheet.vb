' Edits a remove-all-datasource-field-filters action, whose only setting is the datasource to act
' on. LoadSupportingData lists the workspace's datasources that support filtering, sorted by name,
' and preselects the first one. The entity's own datasource is then selected by tag. Saving stores
' the selected Datasource object. Settings shared by all actions, and the appearance page, are
' handled by the ActionSheet base.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Namespace Services.Management.Ui
  Friend Class RemoveAllDatasourceFieldFiltersActionSheet : Inherits ActionSheet(Of RemoveAllDatasourceFieldFiltersAction)
#Region "Control Definitions"
    Private ReadOnly Property GeneralPage_DatasourceField As New DropDownField("[@ManagementService.Ui.RemoveAllDatasourceFieldFiltersActionSheet.GeneralPage.DatasourceField.Title@]")
#End Region

#Region "Constructors"
    Friend Sub New(pRemoveAllDatasourceFieldFiltersAction As RemoveAllDatasourceFieldFiltersAction)
      MyBase.New(Symbol.Filter, pRemoveAllDatasourceFieldFiltersAction)

      Initialize() 'NOTE: Needs to be calles inside the constructor of the real class (otherwise, the constructor of a possible derived class would be called only after the initialization has been finished)
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "User Interface Construction"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage As ComponentCollection(Of Component) = MyBase.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.RemoveAllDatasourceFieldFiltersActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
      lGeneralPage.Add(Me.GeneralPage_DatasourceField)

      ' The appearance page is added after the general page, which fixes the page order.
      MyBase.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(775.0R)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280.0R)
    End Function
#End Region

#Region "Data Loading/Writing"
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      Dim lDatasourceFieldItems As ObservableList(Of DropDownInput.DropDownItem) = Me.GeneralPage_DatasourceField.Items
      ' Cleared first so that loading the supporting data again does not duplicate entries.
      lDatasourceFieldItems.Clear()
      ' Sorted by name. Each item's value is the datasource Id as a string, its text is the name,
      ' and its tag is the Datasource object.
      For Each lDatasource As Datasource In WorkspaceContext.GetDatasources().OrderBy(Function(qDatasource As Datasource) qDatasource.Name)
        ' Only datasources with the Filterable feature are offered, because the action removes
        ' filters.
        If lDatasource.HasFeatures(DatasourceFeature.Filterable) Then
          lDatasourceFieldItems.Add(New DropDownInput.DropDownItem(lDatasource.Id.ToString(), lDatasource.Name, lDatasource))
        End If
      Next
      ' Gives a default: the first filterable datasource by name, or no selection when none
      ' qualify.
      Me.GeneralPage_DatasourceField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' The base copies the action's common settings first, then the datasource is selected by
      ' matching the Datasource object against the item tags.
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_DatasourceField.SelectItemByTag(MyBase.Entity.Datasource)
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' The base writes the common action settings; the datasource comes from the selected item's
      ' tag.
      MyBase.WriteEntityFromUserInterface()

      MyBase.Entity.Datasource = Me.GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)()
    End Sub
#End Region

  End Class
End Namespace
