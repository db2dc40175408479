' Edits a RebuildDatasourceCacheAction through the ActionSheet base class by adding a general page
' with a single datasource drop-down. The overridden hooks extend the base's UI setup,
' supporting-data loading and entity transfer, and each one calls the base implementation first.
' The drop-down's tags are datasource objects, so loading selects by tag and writing copies the
' selected tag back into the action.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.DropDownInput

Namespace Services.Management.Ui
Friend Class RebuildDatasourceCacheActionSheet
  Inherits ActionSheet(Of Persistency.Entities.RebuildDatasourceCacheAction)

#Region "Construction"

  Friend Sub New(pRebuildDatasourceCacheAction As RebuildDatasourceCacheAction)

    MyBase.New(Symbol.Datasource, pRebuildDatasourceCacheAction)

    Me.Initialize()

  End Sub

  Friend Sub New()
    ' Passes Nothing as the action to the main constructor.
    Me.New(Nothing)
  End Sub

  Protected Overrides Sub InitializeUi()

    MyBase.InitializeUi()

    Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.RebuildDatasourceCacheActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components.Add(Me.GeneralPage_DatasourceField)

    ' The appearance page is added after the general page, so the general page comes first.
    Me.InitializeAppearancePage()

  End Sub

  Friend Overrides Function GetWindowWidth() As ComponentLength

    Return ComponentLength.FromAbsolute(600)

  End Function

  Friend Overrides Function GetWindowHeight() As ComponentLength

    Return ComponentLength.FromAbsolute(280)

  End Function

#End Region
#Region "User Interface"

#Region "General Page"

  Private ReadOnly Property GeneralPage_DatasourceField As New DropDownField("[@ManagementService.Ui.RebuildDatasourceCacheActionSheet.GeneralPage.DatasourceField.Title@]")

#End Region
#End Region
#Region "Business Logic"
#Region "Supporting Methods"

  Protected Overrides Sub LoadSupportingData()

    MyBase.LoadSupportingData()

    With Me.GeneralPage_DatasourceField.Items
      .Clear()
      ' Items are keyed by the datasource Id as text, captioned by name and tagged with the
      ' datasource object. SelectFirstOrNone then picks the first datasource by name, or none when
      ' the workspace has none.
      For Each qDatasource In Data.WorkspaceContext.GetDatasources().OrderBy(Function(pDatasource) pDatasource.Name)
        .Add(New DropDownItem(qDatasource.Id.ToString, qDatasource.Name, qDatasource))
      Next
    End With
    Me.GeneralPage_DatasourceField.SelectFirstOrNone()

  End Sub

  Protected Overrides Sub LoadEntityIntoUserInterface()

    MyBase.LoadEntityIntoUserInterface()

    ' Matches the action's datasource against the item tags.
    Me.GeneralPage_DatasourceField.SelectItemByTag(Me.Entity.Datasource)

  End Sub

  Protected Overrides Sub WriteEntityFromUserInterface()

    MyBase.WriteEntityFromUserInterface()

    Me.Entity.Datasource = Me.GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)

  End Sub

#End Region
#End Region

End Class
End Namespace
