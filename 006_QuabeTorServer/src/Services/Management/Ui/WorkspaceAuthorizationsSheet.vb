' Shows every authorization of one workspace in a window sheet and lets the user create, edit or
' delete them. The constructor builds the table and create button, wires their events, and fills
' the table. Editing and creating open an entity window whose close callback refills the table,
' while deleting refills it through the delete helper's callback. The workspace passed in at
' construction filters the query and is handed to every child window.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Class WorkspaceAuthorizationsSheet
    Inherits WindowSheet

    Private ReadOnly Property ListPage_WorkspaceAuthorizationsTable As Table
    Private ReadOnly ListPage_CreateButton As Button
    ''' <summary>
    ''' Set once in the constructor and never replaced, so every reload and child window uses the
    ''' same workspace.
    ''' </summary>
    Private ReadOnly Property Workspace As Workspace = Nothing

    Friend Sub New(pWorkspace As Workspace)
      MyBase.New(Symbol.Authorization, "[@ManagementService.Ui.WorkspaceAuthorizationsSheet.Title@]")

      ' The five columns match the five cells each row adds: type, name and permissions share the
      ' width 30/30/40 percent, and two fixed 20-wide columns hold the edit and delete buttons.
      ListPage_WorkspaceAuthorizationsTable = New Table(
      {
        New Table.TableColumn("[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.WorkspaceAuthorizationsTable.TypeColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left),
        New Table.TableColumn("[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.WorkspaceAuthorizationsTable.NameColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left),
        New Table.TableColumn("[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.WorkspaceAuthorizationsTable.PermissionsColumn.Title@]", ComponentLength.FromPercentage(40), ControlHorizontalAlignment.Left),
        New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
        New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)
      })
      ListPage_CreateButton = New Button(Symbol.Create, "[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.CreateButton.Tooltip@]")

      Me.Workspace = pWorkspace

      ' Adds one page holding a group, and the table and create button go into that group in
      ' display order.
      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.ListPage_WorkspaceAuthorizationsTable)
        AddHandler Me.ListPage_WorkspaceAuthorizationsTable.CellButtonClicked, AddressOf Me.ListPage_WorkspaceAuthorizationsTable_CellButtonClicked
        .Add(Me.ListPage_CreateButton)
        AddHandler Me.ListPage_CreateButton.Clicked, AddressOf Me.ListPage_CreateButton_Clicked
      End With
      Me.SelectedPage = Me.Pages.First

      Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.WorkspaceAuthorizationsSheet.HeaderButton.Close.Tooltip@]"))
      Me.HeaderButtons.Last.Key = "Close"
      ' Any header button click closes the window, whichever button was clicked; the Close button
      ' is the only one added here.
      AddHandler Me.HeaderButtonClicked, Sub() Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, False))

      ' Runs last because the query filters on Workspace, which must already be assigned.
      Me.ReloadWorkspaceAuthorizationsTable()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(800)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Private Sub ReloadWorkspaceAuthorizationsTable()
      Dim Permissions As List(Of String) = Nothing

      With Me.ListPage_WorkspaceAuthorizationsTable.Rows
        ' Clearing first keeps repeated reloads from piling up duplicate rows.
        .Clear()

        ' Fetches only authorizations whose Workspace property equals this sheet's workspace,
        ' ordered by the user container's name; the Select passes each item through unchanged.
        For Each WorkspaceAuthorization As WorkspaceAuthorization In RuntimeContext.Repository.QueryEntities(Of WorkspaceAuthorization)(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals, Me.Workspace)).Select(Function(qWorkspaceAuthorization) qWorkspaceAuthorization).OrderBy(Function(qWorkspaceAuthorization) qWorkspaceAuthorization.UserContainer.GetName)
          Permissions = New List(Of String)
          ' Permissions are sorted by enum value, not by caption, so the joined text follows enum
          ' order; two permissions become "First, Second" in that order.
          For Each Permission As WorkspaceAuthorization.WorkspacePermission In WorkspaceAuthorization.CastAs(Of WorkspaceAuthorization).Permissions.Select(Function(qPermission) qPermission).OrderBy(Function(qPermission) qPermission)
            Permissions.Add(Permission.GetEnumValueCaption.GetLocalizedText)
          Next

          ' The row's tag holds the authorization entity, which the Edit handler reads back; the
          ' button keys "Edit" and "Delete" arrive as the sender in the click handler.
          .AddItem(New Table.TableRow(WorkspaceAuthorization)).Cells.AddItems(
            New Table.TableTextCell(LocalizationSupporter.GetEntityTypeSingularName(WorkspaceAuthorization.UserContainer.GetType).GetLocalizedText, False),
            New Table.TableTextCell(WorkspaceAuthorization.UserContainer.GetName, False),
            New Table.TableTextCell(String.Join(", ", Permissions), False),
            New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.WorkspaceAuthorizationsTable.EditButton.Tooltip@]"),
            New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.WorkspaceAuthorizationsTable.DeleteButton.Tooltip@]"))
        Next
      End With
    End Sub

    ''' <summary>
    ''' pSender is the clicked cell's button key and pData identifies the row; Edit looks the row up
    ''' by pData, while Delete parses pData as a Guid and queries the entity again, so the row
    ''' identifier must be a Guid string.
    ''' </summary>
    Private Sub ListPage_WorkspaceAuthorizationsTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(Me.ListPage_WorkspaceAuthorizationsTable.GetRow(pData).Tag, Entity), AddressOf Me.WorkspaceAuthorizationWindow_Closed, Me.Workspace))
        Case "Delete"
          UiSupporter.DeleteEntity(RuntimeContext.Repository.QueryEntity(Of WorkspaceAuthorization)(New Guid(pData)), AddressOf Me.ReloadWorkspaceAuthorizationsTable)
      End Select
    End Sub

    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      ' Opens an empty authorization window of the entity type, tied to this workspace, with the
      ' same close callback as editing.
      Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(WorkspaceAuthorization), AddressOf Me.WorkspaceAuthorizationWindow_Closed, Me.Workspace))
    End Sub

    Private Sub WorkspaceAuthorizationWindow_Closed(pResult As Window.WindowResult)
      ' Reloads only when the child window reports changed data, so cancelling leaves the table
      ' untouched.
      If pResult.HasDataBeenChanged Then Me.ReloadWorkspaceAuthorizationsTable()
    End Sub
  End Class
End Namespace
