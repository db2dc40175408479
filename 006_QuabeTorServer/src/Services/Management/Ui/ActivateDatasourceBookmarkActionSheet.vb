' Edits an action that pairs a datasource with a bookmark name, in a dialog with one general page
' followed by the appearance page. The datasource dropdown is filled from the workspace's
' datasources, and each item is tagged with the datasource object itself. Loading selects the item
' whose tag is the entity's datasource, and writing reads that tag back. The bookmark name is held
' as a dynamic expression rather than as plain text.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Ui


Namespace Services.Management.Ui
  Friend Class ActivateDatasourceBookmarkActionSheet
    Inherits ActionSheet(Of ActivateDatasourceBookmarkAction)


#Region "Construction"

    Friend Sub New(pActivateDatasourceBookmarkAction As ActivateDatasourceBookmarkAction)
      MyBase.New(Symbol.Filter, pActivateDatasourceBookmarkAction)


      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "UI"

#Region "Components"

#Region "Page: Basic"


    Private ReadOnly Property GeneralPage_DatasourceField As New DropDownField("[@ManagementService.Ui.ActivateDatasourceBookmarkActionSheet.GeneralPage.DatasourceField.Title@]")
    Private ReadOnly Property GeneralPage_BookmarkNameField As New ExpressionField("[@ManagementService.Ui.ActivateDatasourceBookmarkActionSheet.GeneralPage.BookmarkNameField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)


#End Region


#End Region


    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ActivateDatasourceBookmarkActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_DatasourceField)
        .Add(GeneralPage_BookmarkNameField)
      End With

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

#End Region

#Region "Control"

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()


      With GeneralPage_DatasourceField.Items
        .Clear()

        ' Each item is keyed by the datasource Id as a string, shown by its Name and tagged with
        ' the object. Sorting by Name makes the list alphabetical whatever order the workspace
        ' returns.
        For Each lDatasource In WorkspaceContext.GetDatasources.OrderBy(Function(qDatasource) qDatasource.Name)
          .Add(New DropDownInput.DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
        Next
      End With


      ' Gives a default selection: the first datasource, or nothing when the workspace has none.
      GeneralPage_DatasourceField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()


      GeneralPage_DatasourceField.SelectItemByTag(Entity.Datasource)
      GeneralPage_BookmarkNameField.Expression = Entity.BookmarkName
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()


      ' With nothing selected, the tag falls back to Nothing, so the action is stored without a
      ' datasource.
      Entity.Datasource = GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)(Nothing)
      Entity.BookmarkName = GeneralPage_BookmarkNameField.Expression
    End Sub

#End Region

  End Class
End Namespace
