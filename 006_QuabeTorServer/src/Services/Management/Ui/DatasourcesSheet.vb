' Shows the datasources of the current workspace as a table sorted by name, with per-row action
' buttons and a create button. The base list sheet builds the sheet from CreateTableColumns,
' CreateButtons and ReloadEntitiesTable. The constructor fills the rows once, and the
' cache-rebuild handler fills them again. The column set, the create button and the edit,
' authorization and delete cells appear only when the user holds ManageDatasources in the current
' workspace. That check is repeated in each of those places so columns and cells line up. Cell
' buttons report their name as sender and a Guid string as data, and names not handled here go to
' the base class.
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
  Friend Class DatasourcesSheet
    Inherits EntityListSheet(Of Persistency.Entities.Datasource)

#Region "Construction"

    Friend Sub New()
      MyBase.New(QuabeTor.Server.Ui.Symbol.Datasource, "[@ManagementService.Ui.DatasourcesSheet.Title@]", ManagementService.EntityWindowManager)

      ' Rows are filled once here; later refreshes come from explicit ReloadEntitiesTable calls,
      ' such as after a successful cache rebuild.
      ReloadEntitiesTable()
    End Sub

#End Region

#Region "Create Table Columns & Buttons"

    ''' <summary>
    ''' Three text columns split the width 33/33/34, which sums to 100 percent. Three fixed 20-unit
    ''' columns follow for the TestConnection, RebuildCache and ViewDependencies cells every row
    ''' gets. With the permission, three more are added for Edit, ManageAuthorizations and Delete,
    ''' giving 9 columns against 9 cells per row; without it, 6 against 6.
    ''' </summary>
    Protected Overrides Function CreateTableColumns() As IEnumerable(Of QuabeTor.Server.Ui.Table.TableColumn)
      Dim lTableColumns As New List(Of QuabeTor.Server.Ui.Table.TableColumn)

      lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.NameColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(33), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left, True))
      lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.TypeColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(33), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left, True))
      lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.LastCacheRebuildColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(34), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center, True))
      lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center))
      lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center))
      lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center))

      ' This must be the same condition ReloadEntitiesTable checks per row; otherwise the number
      ' of fixed columns and button cells would differ.
      If Security.SecuritySupporter.Authorizations.GetWorkspaceAuthorization(ServiceRequestContext.User, UiServiceRequestContext.Session.CurrentWorkspace) _
         .GrantsPermission(WorkspaceAuthorization.WorkspacePermission.ManageDatasources) Then
        lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center))
        lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center))
        lTableColumns.Add(New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center))
      End If

      ' Returned as an array rather than the list itself.
      Return lTableColumns.ToArray()
    End Function

    ''' <summary>
    ''' Without ManageDatasources an empty list comes back, so the sheet offers no create action at
    ''' all.
    ''' </summary>
    Protected Overrides Function CreateButtons() As IEnumerable(Of QuabeTor.Server.Ui.Button)
      Dim lButton As QuabeTor.Server.Ui.Button = Nothing
      Dim lButtons As New List(Of QuabeTor.Server.Ui.Button)

      If Security.SecuritySupporter.Authorizations.GetWorkspaceAuthorization(ServiceRequestContext.User, UiServiceRequestContext.Session.CurrentWorkspace) _
         .GrantsPermission(WorkspaceAuthorization.WorkspacePermission.ManageDatasources) Then
        lButton = New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Create, "[@ManagementService.Ui.DatasourcesSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.DatasourcesSheet.ListPage.CreateButton.Tooltip@]")
        lButtons.Add(lButton)
        ' Create does not open an entity window directly; it first asks for a datasource type via
        ' ListPage_CreateButton_Clicked.
        AddHandler lButton.Clicked, AddressOf ListPage_CreateButton_Clicked
      End If

      Return lButtons
    End Function

#End Region

#Region "Reload Entities"

    ''' <summary>
    ''' Every row is discarded and rebuilt, so repeated calls never duplicate entries.
    ''' </summary>
    Protected Overrides Sub ReloadEntitiesTable()
      With ListPage_EntitiesTable.Rows
        .Clear()

        ' Datasources come from the workspace context, not the global repository, so only the
        ' current workspace's entries are listed.
        For Each lDatasource In From qDatasource In Data.WorkspaceContext.GetDatasources()
                                Order By qDatasource.Name
          ' The row carries the datasource object itself, and its cells are appended in column
          ' order.
          With .AddItem(New QuabeTor.Server.Ui.Table.TableRow(lDatasource)).Cells
            .Add(New QuabeTor.Server.Ui.Table.TableTextCell(lDatasource.Name, True))

            ' Matching compares the exact runtime Type, so a subclass of a listed type matches no
            ' case, and an unlisted type adds no cell for the type column.
            Select Case lDatasource.GetType()
              Case GetType(MicrosoftSqlServerDatabaseDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.MicrosoftSqlServerDatabase@]"))
              Case GetType(MySqlDatabaseDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.MySqlDatabase@]"))
              Case GetType(OracleDatabaseDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.OracleDatabase@]"))
              Case GetType(QlikViewLocalDocumentDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.QlikViewLocalDocument@]"))
              Case GetType(QlikViewServerDocumentDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.QlikViewServerDocument@]"))
              Case GetType(QlikSenseSaasAppDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.QlikSenseSaasApp@]"))
              Case GetType(QlikSenseDesktopAppDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.QlikSenseDesktopApp@]"))
              Case GetType(QlikSenseServerAppDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.QlikSenseServerApp@]"))
              Case GetType(SnowflakeDatabaseDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.SnowflakeDatabase@]"))
              Case GetType(BigQueryDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.BigQuery@]"))
              Case GetType(OdbcDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.OdbcSource@]"))
              Case GetType(PowerBiDatasource)
                .Add(New QuabeTor.Server.Ui.Table.TableTextCell("[@Core.Phrase.DatasourceType.PowerBiDataSource@]"))
            End Select

            ' The UTC rebuild time is converted to the user's local time and formatted with a
            ' space (Chr(32)) as the second argument. The local DateTime is passed again alongside
            ' the text.
            .Add(New QuabeTor.Server.Ui.Table.TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(lDatasource.LastCacheRebuildDateTimeUtc), Chr(32)),
                                            ServiceRequestContext.User.ConvertUtcToLclDateTime(lDatasource.LastCacheRebuildDateTimeUtc)))

            ' Evaluated again for every row; it must match the column check in CreateTableColumns.
            If Security.SecuritySupporter.Authorizations.GetWorkspaceAuthorization(ServiceRequestContext.User, UiServiceRequestContext.Session.CurrentWorkspace) _
               .GrantsPermission(WorkspaceAuthorization.WorkspacePermission.ManageDatasources) Then
              ' The first argument of each button cell is the name that later arrives as pSender.
              ' Edit and Delete are not handled in this class and fall through to the base
              ' handler.
              .AddItems({New QuabeTor.Server.Ui.Table.TableButtonCell("Edit",
                                                      QuabeTor.Server.Ui.Symbol.Edit,
                                                      "[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.EditButton.Tooltip@]"),
                         New QuabeTor.Server.Ui.Table.TableButtonCell("ManageAuthorizations",
                                                      QuabeTor.Server.Ui.Symbol.Authorization,
                                                      "[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.ManageAuthorizationsButton.Tooltip@]"),
                         New QuabeTor.Server.Ui.Table.TableButtonCell("Delete",
                                            QuabeTor.Server.Ui.Symbol.Delete,
                                            "[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.DeleteButton.Tooltip@]")})
            End If

            ' These three are added for every user, regardless of permission. ViewDependencies is
            ' left to the base handler.
            .AddItems({New QuabeTor.Server.Ui.Table.TableButtonCell("TestConnection",
                                                    QuabeTor.Server.Ui.Symbol.Test,
                                                    "[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.TestConnectionButton.Tooltip@]"),
                       New QuabeTor.Server.Ui.Table.TableButtonCell("RebuildCache",
                                                    QuabeTor.Server.Ui.Symbol.Refresh,
                                                    "[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.RebuildCacheButton.Tooltip@]"),
                       New QuabeTor.Server.Ui.Table.TableButtonCell("ViewDependencies",
                                                    QuabeTor.Server.Ui.Symbol.Dependencies,
                                                    "[@ManagementService.Ui.DatasourcesSheet.ListPage.DatasourcesTable.ViewDependenciesButton.Tooltip@]")})
          End With
        Next lDatasource
      End With
    End Sub

#End Region

#Region "UI Notifications"

    ''' <summary>
    ''' Packs the exception message and its stack trace into an exception-type notification with an
    ''' empty parameter array.
    ''' </summary>
    Private Function CreateConnectionExceptionUiNotification(pException As Exception) As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Exception, "ManagementService.Ui.DatasourcesSheet.Notification.ConnectionException",
                                   {}, pException.Message, Data.NotificationSupporter.GetStackTrace(pException))
    End Function

    ''' <summary>
    ''' Information notification with empty message and stack trace text.
    ''' </summary>
    Private Function CreateConnectionSuccessfulUiNotification() As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Information, "ManagementService.Ui.DatasourcesSheet.Notification.ConnectionSuccessful",
                                   {}, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Same shape as the connection failure notification, but under the rebuild-failed key.
    ''' </summary>
    Private Function CreateRebuildingCacheFailedUiNotification(pException As Exception) As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Exception, "ManagementService.Ui.DatasourcesSheet.Notification.RebuildingCacheFailed",
                                   {}, pException.Message, Data.NotificationSupporter.GetStackTrace(pException))
    End Function

    Private Function CreateCacheSuccessfullyRebuiltUiNotification() As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Information, "ManagementService.Ui.DatasourcesSheet.Notification.CacheSuccessfullyRebuilt",
                                   {}, String.Empty, String.Empty)
    End Function

#End Region

#Region "Event Handling"

    ''' <summary>
    ''' Opens the datasource-type browser; DatasourceTypeBrowserWindow_Closed decides whether
    ''' creation continues.
    ''' </summary>
    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      Page.DisplayWindow(QuabeTor.Server.Ui.BrowserSheet.CreateDatasourceTypeBrowserWindow(AddressOf DatasourceTypeBrowserWindow_Closed))
    End Sub

    ''' <summary>
    ''' pData is parsed with New Guid. A malformed string throws FormatException, and in the
    ''' ManageAuthorizations branch nothing catches it.
    ''' </summary>
    Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "ManageAuthorizations"
          ' The datasource is queried again from the repository by id instead of using the object
          ' held by the row.
          Page.DisplayWindow(New QuabeTor.Server.Ui.Window(New DatasourceAuthorizationsSheet(Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Datasource)(New Guid(pData))), Nothing))
        Case "TestConnection"
          ' Opening a connector and closing it straight away is the whole test. An exception from
          ' the query, the connect or the close shows the failure dialog, and Return skips the
          ' success dialog.
          Try
            Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Datasource)(New Guid(pData)) _
                                  .CreateConnector(Nothing) _
                                  .CloseConnection()
          Catch lException As Exception
            Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(CreateConnectionExceptionUiNotification(lException), Nothing, Nothing, Nothing))
            Return
          End Try
          Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(CreateConnectionSuccessfulUiNotification(), Nothing, Nothing, Nothing))
        Case "RebuildCache"
          Try
            ' After rebuilding, the table is reloaded so the last-rebuild column shows the new
            ' time. An exception from the reload is also reported as a rebuild failure.
            Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Datasource)(New Guid(pData)) _
                                  .RebuildCache()

            ReloadEntitiesTable()
          Catch lException As Exception
            Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(CreateRebuildingCacheFailedUiNotification(lException), Nothing, Nothing, Nothing))
            Return
          End Try
          Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(CreateCacheSuccessfullyRebuiltUiNotification(), Nothing, Nothing, Nothing))
        Case Else
          ' Edit, Delete, ViewDependencies and any other name are passed to the base class.
          MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
      End Select
    End Sub

    ''' <summary>
    ''' A cancelled browser does nothing. Otherwise the result Tag must hold a Type, because
    ''' DirectCast throws InvalidCastException for anything else, and that Type selects which entity
    ''' window to create.
    ''' </summary>
    Private Sub DatasourceTypeBrowserWindow_Closed(pResult As QuabeTor.Server.Ui.Window.WindowResult)
      If Not pResult.HasBeenCancelled Then DisplayCreateEntityWindow(DirectCast(pResult.Tag, Type))
    End Sub

#End Region

  End Class
End Namespace
