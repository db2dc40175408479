' Lists the workspaces the current user is authorized to manage, sorted by name. Each row has an
' activate button, and administrators also get edit, authorizations, copy and delete buttons plus
' a create button. CreateTableColumns and ReloadEntitiesTable use the same administrator check, so
' the cells in a row match the columns: two for other users, six for administrators. Button clicks
' are dispatched by sender name, and any name not handled here goes to the base class. After a
' delete or save, the session's current workspace is kept in step and the page is refreshed.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class WorkspacesSheet
    Inherits EntityListSheet(Of Entities.Workspace)

#Region "Sheet"

#Region "Constructors"

    Friend Sub New()
      ' The management service's EntityWindowManager is handed to the base list sheet.
      MyBase.New(Symbol.Workspace, "[@ManagementService.Ui.WorkspacesSheet.Title@]", ManagementService.EntityWindowManager)

      ' The table is filled at construction, so the sheet opens with its rows already present.
      ReloadEntitiesTable()
    End Sub

#End Region

#Region "Overrides"

    Protected Overrides Function CreateTableColumns() As IEnumerable(Of Table.TableColumn)
      Dim qColumns As New List(Of Table.TableColumn)

      ' The name column takes the full percentage width, and every button column is a fixed 20
      ' units wide.
      qColumns.Add(
        New Table.TableColumn("[@ManagementService.Ui.WorkspacesSheet.ListPage.WorkspacesTable.NameColumn.Title@]",
                              ComponentLength.FromPercentage(100),
                              ControlHorizontalAlignment.Left,
                              True))

      'Activate workspace button
      qColumns.Add(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))

      ' These four columns pair one-to-one with the four button cells added for administrators in
      ' ReloadEntitiesTable. Changing one side without the other misaligns the rows.
      If ServiceRequestContext.User.Type = Security.UserType.Administrator Then
        'Edit button
        qColumns.Add(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
        'Manage authorizations button
        qColumns.Add(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
        'Copy to workspace
        qColumns.Add(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
        'Delete button
        qColumns.Add(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
      End If

      Return qColumns.ToArray()
    End Function

    Protected Overrides Function CreateButtons() As IEnumerable(Of Button)
      Dim qButtons As New List(Of Button)
      ' For other users the button stays Nothing and an empty list is returned, so no create
      ' button appears.
      Dim qCreateButton As Button = Nothing

      If ServiceRequestContext.User.Type = Security.UserType.Administrator Then
        qCreateButton = New Button(Symbol.Create, "[@ManagementService.Ui.WorkspacesSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.WorkspacesSheet.ListPage.CreateButton.Tooltip@]")
        qButtons.Add(qCreateButton)
        ' Clicking Create opens the base class's create window through
        ' ListPage_CreateButton_Clicked.
        AddHandler qCreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked
      End If

      Return qButtons
    End Function

    Protected Overrides Sub ReloadEntitiesTable()
      ' Rows are cleared first, so each reload rebuilds the table from scratch.
      With ListPage_EntitiesTable.Rows
        .Clear()
        ' Only the workspaces returned by the authorization check for these three permissions are
        ' listed, ordered by Name.
        For Each qCurrentWorkspace In ServiceRequestContext.User.PerformWorkspaceAuthorization(Persistency.Entities.WorkspaceAuthorization.WorkspacePermission.ManageContent,
                                                                                               Persistency.Entities.WorkspaceAuthorization.WorkspacePermission.ManageDatasources,
                                                                                               Persistency.Entities.WorkspaceAuthorization.WorkspacePermission.ManageConnections) _
                                       .Select(Function(qWorkspace) qWorkspace) _
                                       .OrderBy(Function(qWorkspace) qWorkspace.Name)
          ' Each row carries its workspace. The click handler later parses its pData as a Guid to
          ' load the workspace again.
          With .AddItem(New Table.TableRow(qCurrentWorkspace)).Cells
            .AddItems(New Table.TableCell() {
              New Table.TableTextCell(qCurrentWorkspace.Name, False),
              New Table.TableButtonCell("Activate",
                                        Symbol.Activate,
                                        "[@ManagementService.Ui.WorkspacesSheet.ListPage.WorkspacesTable.ActivateButton.Tooltip@]")
            })
            ' The sender names given here, and "Activate" above, must match the Select Case labels
            ' in ListPage_EntitiesTable_CellButtonClicked. "Edit" and "Delete" have no label there
            ' and reach the base class.
            If ServiceRequestContext.User.Type = Security.UserType.Administrator Then
              .AddItems(New Table.TableCell() {
                New Table.TableButtonCell("Edit",
                                          Symbol.Edit,
                                          "[@ManagementService.Ui.WorkspacesSheet.ListPage.WorkspacesTable.EditButton.Tooltip@]"),
                New Table.TableButtonCell("ManageAuthorizations",
                                          Symbol.Authorization,
                                          "[@ManagementService.Ui.WorkspacesSheet.ListPage.WorkspacesTable.ManageAuthorizationsButton.Tooltip@]"),
                New Table.TableButtonCell("CopyToWorkspace",
                                          Symbol.CopyToWorkspace,
                                          "[@ManagementService.Ui.WorkspacesSheet.ListPage.WorkspacesTable.CopyToWorkspaceButton.Tooltip@]"),
                New Table.TableButtonCell("Delete",
                                          Symbol.Delete,
                                          "[@ManagementService.Ui.WorkspacesSheet.ListPage.WorkspacesTable.DeleteButton.Tooltip@]")
              })
            End If
          End With
        Next
      End With
    End Sub

    ''' <summary>
    ''' The base handling runs first. Workspaces are matched by Id, so the check works even when the
    ''' session holds a different instance of the deleted workspace.
    ''' </summary>
    Protected Overrides Sub AfterEntityDeleted(pEntity As Persistency.Entity)
      MyBase.AfterEntityDeleted(pEntity)

      'Check, if the deleted workspace is also the current one; in this case, select no workspace.
      If UiServiceRequestContext.Session.CurrentWorkspace IsNot Nothing AndAlso UiServiceRequestContext.Session.CurrentWorkspace.Id = pEntity.Id Then
        'Seems, so.
        UiServiceRequestContext.Session.CurrentWorkspace = Nothing
        'Update the user-interface.
        Page.CastAs(Of ServicePage).UpdateUserInterface()
      End If
    End Sub

    ''' <summary>
    ''' The session's copy is replaced with the persisted instance, so the page shows the saved
    ''' values. For example, a renamed current workspace shows its new name after the refresh.
    ''' </summary>
    Protected Overrides Sub AfterEntityPersisted(pEntity As Entity)
      MyBase.AfterEntityPersisted(pEntity)

      'Check, if the updated workspace is also the current one; in this case, select the updated one.
      If UiServiceRequestContext.Session.CurrentWorkspace IsNot Nothing AndAlso UiServiceRequestContext.Session.CurrentWorkspace.Id = pEntity.Id Then
        'Seems, so.
        UiServiceRequestContext.Session.CurrentWorkspace = CType(pEntity, Entities.Workspace)
        'Update the user-interface.
        Page.CastAs(Of ServicePage).UpdateUserInterface()
      End If
    End Sub

    Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Activate"
          ' New Guid throws a FormatException if pData is not a valid Guid string. After
          ' activation, the session changes and the page is refreshed.
          UiServiceRequestContext.Session.CurrentWorkspace = Runtime.RuntimeContext.Repository.QueryEntity(Of Entities.Workspace)(New Guid(pData))
          Page.CastAs(Of ServicePage).UpdateUserInterface()

        Case "CopyToWorkspace"
          ' The copy window is opened without a result callback, so this table is not reloaded
          ' afterwards.
          Page.DisplayWindow(New Window(New CopyToWorkspaceSheet(Runtime.RuntimeContext.Repository.QueryEntity(Of Entities.Workspace)(New Guid(pData)))))

        Case "ManageAuthorizations"
          ' The table is reloaded only when the authorization window reports changed data, because
          ' a permission change can add or remove rows.
          Page.DisplayWindow(New Window(New WorkspaceAuthorizationsSheet(Runtime.RuntimeContext.Repository.QueryEntity(Of Entities.Workspace)(New Guid(pData))),
                                        Sub(pResult)
                                          If pResult.HasDataBeenChanged Then
                                            ReloadEntitiesTable()
                                          End If
                                        End Sub))

        Case Else
          ' Edit, Delete and any other sender fall through to the base class handler.
          MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
      End Select
    End Sub

#End Region

#End Region

#Region "UI Events"

    ''' <summary>
    ''' Creation is delegated entirely to the base class's DisplayCreateEntityWindow.
    ''' </summary>
    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      DisplayCreateEntityWindow()
    End Sub

#End Region

  End Class

End Namespace
