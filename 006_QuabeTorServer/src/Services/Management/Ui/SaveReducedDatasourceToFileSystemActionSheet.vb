' Edits an action entity that holds a datasource, picked from a drop-down, and a file path given
' as a dynamic expression. ActionSheet supplies the shared behaviour: each override calls the base
' first, and InitializeAppearancePage adds the common appearance page after the general one.
' LoadSupportingData fills the drop-down, which LoadEntityIntoUserInterface then selects from and
' WriteEntityFromUserInterface reads back by tag.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class SaveReducedDatasourceToFileSystemActionSheet
    Inherits ActionSheet(Of SaveReducedDatasourceToFileSystemAction)

    Private WithEvents GeneralPage_DatasourceField As DropDownField = New DropDownField("[@ManagementService.Ui.SaveReducedDatasourceToFileSystemActionSheet.GeneralPage.DatasourceField.Title@]")
    Private WithEvents GeneralPage_FilePathField As ExpressionField = New ExpressionField("[@ManagementService.Ui.SaveReducedDatasourceToFileSystemActionSheet.GeneralPage.FilePathField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Friend Sub New(pSaveReducedDatasourceToFileSystemAction As SaveReducedDatasourceToFileSystemAction)
      MyBase.New(Symbol.Datasource, pSaveReducedDatasourceToFileSystemAction)

      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SaveReducedDatasourceToFileSystemActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.GeneralPage_DatasourceField)
        .Add(Me.GeneralPage_FilePathField)
      End With

      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      With Me.GeneralPage_DatasourceField.Items
        .Clear()
        ' Only workspace datasources reporting the SavingReducedToFileSystem feature are offered,
        ' sorted by name; each item's key is the id as text and its tag is the datasource object
        ' itself.
        For Each vDatasource In Data.WorkspaceContext.GetDatasources().Where(Function(qDatasource) qDatasource.HasFeatures(DatasourceFeature.SavingReducedToFileSystem)).OrderBy(Function(qDatasource) qDatasource.Name)
          .Add(New DropDownInput.DropDownItem(vDatasource.Id.ToString, vDatasource.Name, vDatasource))
        Next
      End With
      ' After the list is rebuilt the first item, if any, is preselected; with no qualifying
      ' datasource nothing is selected.
      Me.GeneralPage_DatasourceField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Matching is by tag against the items LoadSupportingData added, so only a datasource inside
      ' that filtered list can appear selected.
      Me.GeneralPage_DatasourceField.SelectItemByTag(Me.Entity.Datasource)
      Me.GeneralPage_FilePathField.Expression = Me.Entity.FilePath
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' The tag read back is the datasource object stored when the item was added.
      Me.Entity.Datasource = Me.GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)
      Me.Entity.FilePath = Me.GeneralPage_FilePathField.Expression
    End Sub

  End Class

End Namespace
