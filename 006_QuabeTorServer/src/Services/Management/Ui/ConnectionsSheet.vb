' Lists the current workspace's connections in a table sorted by name, with per-row action
' buttons. The ManageConnections workspace permission is checked separately in the column, button
' and row builders. That check decides whether the create button and the edit and delete columns
' appear. Creating a connection is a two-step flow: a browser window picks a connection type, and
' its close callback opens the create window for that type.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
Friend Class ConnectionsSheet
  Inherits EntityListSheet(Of Connection)

  Friend Sub New()
    MyBase.New(Symbol.Connection, "[@ManagementService.Ui.ConnectionsSheet.Title@]", ManagementService.EntityWindowManager)

    ' The table is filled once at construction. Any later refresh goes through the same method.
    ReloadEntitiesTable()
  End Sub

  Protected Overrides Function CreateTableColumns() As IEnumerable(Of Table.TableColumn)
    Dim vColumns = New List(Of Table.TableColumn)

    vColumns.Add(New Table.TableColumn("[@ManagementService.Ui.ConnectionsSheet.ListPage.ConnectionsTable.NameColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left, True))
    vColumns.Add(New Table.TableColumn("[@ManagementService.Ui.ConnectionsSheet.ListPage.ConnectionsTable.TypeColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left, True))
    ' This narrow column holds the view-dependencies button, which every row gets regardless of
    ' permission.
    vColumns.Add(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))

    ' With the permission there are five columns: name, type, two action columns and the
    ' view-dependencies column. Without it there are three.
    If (SecuritySupporter.Authorizations.GetWorkspaceAuthorization(ServiceRequestContext.User, UiServiceRequestContext.Session.CurrentWorkspace).GrantsPermission(WorkspaceAuthorization.WorkspacePermission.ManageConnections)) Then
      vColumns.Add(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
      vColumns.Add(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
    End If

    Return vColumns.ToArray
  End Function

  Protected Overrides Function CreateButtons() As IEnumerable(Of Button)
    Dim vCreateButton As Button = Nothing
    Dim vButtons = New List(Of Button)

    ' Without the permission an empty list is returned, so no create button is shown at all.
    If (SecuritySupporter.Authorizations.GetWorkspaceAuthorization(ServiceRequestContext.User, UiServiceRequestContext.Session.CurrentWorkspace).GrantsPermission(WorkspaceAuthorization.WorkspacePermission.ManageConnections)) Then
      vCreateButton = New Button(Symbol.Create, "[@ManagementService.Ui.ConnectionsSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.ConnectionsSheet.ListPage.CreateButton.Tooltip@]")
      vButtons.Add(vCreateButton)

      AddHandler vCreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked
    End If

    Return vButtons
  End Function

  Protected Overrides Sub ReloadEntitiesTable()
    Dim vRows As ComponentCollection(Of Table.TableRow) = ListPage_EntitiesTable.Rows

    vRows.Clear()

    ' The Select is an identity projection. OrderBy sorts ascending by Name with the default
    ' string comparison.
    For Each vConnection In WorkspaceContext.GetConnections.Select(Function(qConnection) qConnection).OrderBy(Function(qConnection) qConnection.Name)
      ' Each row carries its connection entity, so row buttons can act on the right entity.
      With vRows.AddItem(New Table.TableRow(vConnection)).Cells
        .Add(New Table.TableTextCell(vConnection.Name, False))

        ' Only AwsS3BucketConnection gets a type label. Because the type is compared exactly, a
        ' subclass of it would not match.
        If (vConnection.GetType = GetType(AwsS3BucketConnection)) Then
          .Add(New Table.TableTextCell("[@Core.Phrase.ConnectionType.AwsS3Bucket@]", False))
        End If

        If (SecuritySupporter.Authorizations.GetWorkspaceAuthorization(ServiceRequestContext.User, UiServiceRequestContext.Session.CurrentWorkspace).GrantsPermission(WorkspaceAuthorization.WorkspacePermission.ManageConnections)) Then
          ' The first string of each button cell ("Edit", "Delete") identifies which button was
          ' pressed. The cells sit in the order of the narrow columns declared in
          ' CreateTableColumns.
          .AddItems(New Table.TableCell() {
                    New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.ConnectionsSheet.ListPage.ConnectionsTable.EditButton.Tooltip@]"),
                    New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.ConnectionsSheet.ListPage.ConnectionsTable.DeleteButton.Tooltip@]")
                    })
        End If

        .AddItems(New Table.TableCell() {
                  New Table.TableButtonCell("ViewDependencies", Symbol.Dependencies, "[@ManagementService.Ui.ConnectionsSheet.ListPage.ConnectionsTable.ViewDependenciesButton.Tooltip@]")
                  })
      End With
    Next
  End Sub

#Region "ListPage"

#Region "Interactions"

  Private Sub ListPage_CreateButton_Clicked(pSender As String)
    ' The browser window's close result is routed to ConnectionTypeBrowserWindow_Closed.
    Page.DisplayWindow(BrowserSheet.CreateConnectionTypeBrowserWindow(AddressOf ConnectionTypeBrowserWindow_Closed))
  End Sub

  Private Sub ConnectionTypeBrowserWindow_Closed(pResult As Window.WindowResult)
    ' A cancelled browser does nothing. Otherwise the result's Tag is expected to hold the chosen
    ' connection Type, and the CType call fails if it holds anything else.
    If Not pResult.HasBeenCancelled Then
      Me.DisplayCreateEntityWindow(CType(pResult.Tag, Type))
    End If
  End Sub

#End Region

#End Region

End Class
End Namespace
