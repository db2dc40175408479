' Lists every authorization of one datasource in a table, with Edit and Delete buttons on each row
' and a Create button below it. The table is rebuilt by ReloadDatasourceAuthorizationsTable: once
' in the constructor, and again after a create, an edit or a delete. Each row's tag holds its
' authorization entity, which the Edit action reads back. The sheet's datasource is passed to both
' create and edit windows, and it is also the query filter for the rows. The single header button
' closes the window.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  ''' <summary>
  ''' Describes a UI sheet for managing datasource authorizations of a datasource.
  ''' </summary>
  Friend Class DatasourceAuthorizationsSheet
    Inherits WindowSheet

#Region "Controls"

    ''' <summary>
    ''' Five columns: user container type, user container name and permissions (30/30/40 percent),
    ''' plus two fixed 20-pixel columns for the Edit and Delete button cells added per row.
    ''' </summary>
    Private ReadOnly Property ListPage_DatasourceAuthorizationsTable As New Table(New Table.TableColumn() {
      New Table.TableColumn("[@ManagementService.Ui.DatasourceAuthorizationsSheet.ListPage.DatasourceAuthorizationsTable.TypeColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left),
      New Table.TableColumn("[@ManagementService.Ui.DatasourceAuthorizationsSheet.ListPage.DatasourceAuthorizationsTable.NameColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left),
      New Table.TableColumn("[@ManagementService.Ui.DatasourceAuthorizationsSheet.ListPage.DatasourceAuthorizationsTable.PermissionsColumn.Title@]", ComponentLength.FromPercentage(40), ControlHorizontalAlignment.Left),
      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})
    Private ReadOnly ListPage_CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.DatasourceAuthorizationsSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.DatasourceAuthorizationsSheet.ListPage.CreateButton.Tooltip@]")

#End Region

    ''' <summary>
    ''' Filters the table query and is handed to each create/edit window as the fixed datasource.
    ''' </summary>
    Private ReadOnly Property Datasource As Datasource = Nothing

#Region "Constructor"

    ''' <summary>
    ''' Creates a new instance of the <see cref="DatasourceAuthorizationsSheet"/> class.
    ''' </summary>
    ''' <param name="pDatasource">
    ''' The datasource of the authorizations to manage.
    ''' </param>
    Friend Sub New(pDatasource As Datasource)
      MyBase.New(Symbol.Authorization, "[@ManagementService.Ui.DatasourceAuthorizationsSheet.Title@]")

      Me.Datasource = pDatasource

      ' Create UI
      ' List Page
      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.DatasourceAuthorizationsSheet.ListPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group).Components

        ' Datasource authorizations table
        .Add(Me._ListPage_DatasourceAuthorizationsTable)
        AddHandler Me.ListPage_DatasourceAuthorizationsTable.CellButtonClicked, AddressOf ListPage_DatasourceAuthorizationsTable_CellButtonClicked

        ' Create button
        .Add(Me.ListPage_CreateButton)
        AddHandler Me.ListPage_CreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked

      End With

      ' Select page and set buttons
      Me.SelectedPage = Me.Pages.First
      ' Use an Okay button to close.
      Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.DatasourceAuthorizationsSheet.HeaderButton.Close.Tooltip@]")) : Me.HeaderButtons.Last.Key = "Close"

      ' The handler ignores which header button was clicked; any click closes the window.
      AddHandler Me.HeaderButtonClicked, Sub() Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, False))

#Region "Load UI data"

      ' Load data for UI
      Me.ReloadDatasourceAuthorizationsTable()

#End Region

    End Sub

#End Region

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(800)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    ''' <summary>
    ''' Clears and refills all rows from the repository, so the table reflects persisted state
    ''' rather than in-memory edits.
    ''' </summary>
    Private Sub ReloadDatasourceAuthorizationsTable()
      Dim lCellListItems As List(Of String) = Nothing
      With Me.ListPage_DatasourceAuthorizationsTable.Rows
        .Clear()

        ' Only authorizations whose Datasource property equals this sheet's datasource are shown,
        ' ordered by user container name.
        For Each lAuth In RuntimeContext.Repository.QueryEntities(Of DatasourceAuthorization)(New EntityPropertyQueryCondition("Datasource", EntityPropertyQueryOperator.Equals, Me.Datasource)).Select(Function(qDatasourceAuthorization) qDatasourceAuthorization).OrderBy(Function(qDatasourceAuthorization) qDatasourceAuthorization.UserContainer.GetName)
          lCellListItems = New List(Of String)
          ' Permissions are sorted by enum value before their localized captions are joined with
          ' ", ", so a set holding values 2 and 1 shows caption 1 first, then caption 2.
          For Each lPermission In lAuth.Permissions.Select(Function(qPermission) qPermission).OrderBy(Function(qPermission) qPermission)
            lCellListItems.Add(lPermission.GetEnumValueCaption.GetLocalizedText)
          Next

          ' The button cells' keys "Edit" and "Delete" arrive as pSender in the cell-click
          ' handler; the cells follow the column order declared above.
          .AddItem(New Table.TableRow(lAuth)).Cells.AddItems(New Table.TableCell() {New Table.TableTextCell(lAuth.UserContainer.GetType.GetEntityTypeSingularName.GetLocalizedText), New Table.TableTextCell(lAuth.UserContainer.GetName), New Table.TableTextCell(String.Join(", ", lCellListItems)), New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.DatasourceAuthorizationsSheet.ListPage.DatasourceAuthorizationsTable.EditButton.Tooltip@]"), New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.DatasourceAuthorizationsSheet.ListPage.DatasourceAuthorizationsTable.DeleteButton.Tooltip@]")})
        Next
      End With
    End Sub

#Region "UI Logic"

    ''' <summary>
    ''' pData identifies the clicked row; it is used both to find the row and, for Delete, parsed as
    ''' a Guid entity id.
    ''' </summary>
    Private Sub ListPage_DatasourceAuthorizationsTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          ' Edits the entity stored in the row's tag; the table reloads unless the window was
          ' cancelled.
          Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(Me.ListPage_DatasourceAuthorizationsTable.GetRow(pData).Tag, Persistency.Entity),
                                                                                   Sub(pResult As Window.WindowResult)
                                                                                     If Not pResult.HasBeenCancelled Then
                                                                                       Me.ReloadDatasourceAuthorizationsTable()
                                                                                     End If
                                                                                   End Sub, Me.Datasource))
        Case "Delete"
          ' New Guid throws if pData is not in Guid format; the entity is re-queried by id, and
          ' the reload runs as the callback after deletion.
          UiSupporter.DeleteEntity(RuntimeContext.Repository.QueryEntity(Of DatasourceAuthorization)(New Guid(pData)), AddressOf ReloadDatasourceAuthorizationsTable)

      End Select
    End Sub

    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(DatasourceAuthorization),
                                                                               Sub(pResult As Window.WindowResult)
                                                                                 ' Unlike Edit, which reloads whenever the window was
                                                                                 ' not cancelled, Create reloads only when the window
                                                                                 ' reports changed data.
                                                                                 If pResult.HasDataBeenChanged Then
                                                                                   Me.ReloadDatasourceAuthorizationsTable()
                                                                                 End If
                                                                               End Sub, Me.Datasource))
    End Sub

#End Region

  End Class

End Namespace
