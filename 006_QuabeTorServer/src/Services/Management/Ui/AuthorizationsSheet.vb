' Shows the current workspace's authorizations as a management list and lets administrators start
' creating new ones. The constructor fills the table straight away, and ReloadEntitiesTable can
' refill it later. CreateTableColumns and ReloadEntitiesTable must stay aligned: each row gets
' five text cells and then three button cells, in the same order as the eight columns. The create
' button opens a browser for choosing the authorization type and then the create window for that
' type. Clicks on the row buttons are handled by the base class.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Entities.DatasourceAuthorization
Imports QuabeTor.Server.Persistency.Entities.ReportAuthorization
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Table

Namespace Services.Management.Ui
    Friend Class AuthorizationsSheet
        Inherits EntityListSheet(Of Authorization)

#Region "Constructors"

        Friend Sub New()
            ' The title and the button texts are "[@key@]" placeholders, which are passed as they
            ' are for later localization. The window manager is shared through ManagementService.
            MyBase.New(QuabeTor.Server.Ui.Symbol.Authorization, "[@ManagementService.Ui.AuthorizationsSheet.Title@]", ManagementService.EntityWindowManager)

            ' Loads the rows during construction, so the sheet is already populated the first time
            ' it is shown.
            Call ReloadEntitiesTable()
        End Sub

#End Region

#Region "Overriden parent methods"

        Protected Overrides Function CreateTableColumns() As IEnumerable(Of TableColumn)
            ' The five text columns take 8 + 15 + 10 + 20 + 47 = 100 percent of the width. The
            ' three untitled fixed-width columns hold the Edit, CreateCopy and Delete button cells
            ' added at the end of each row.
            Dim tableColumns As IEnumerable(Of TableColumn) = New List(Of TableColumn) From {
                    New TableColumn("[@ManagementService.Ui.AuthorizationsSheet.ListPage.AuthorizationsTable.TargetTypeColumn.Title@]", ComponentLength.FromPercentage(8), ControlHorizontalAlignment.Left, True),
                    New TableColumn("[@ManagementService.Ui.AuthorizationsSheet.ListPage.AuthorizationsTable.TargetColumn.Title@]", ComponentLength.FromPercentage(15), ControlHorizontalAlignment.Left, True),
                    New TableColumn("[@ManagementService.Ui.AuthorizationsSheet.ListPage.AuthorizationsTable.ResourceTypeColumn.Title@]", ComponentLength.FromPercentage(10), ControlHorizontalAlignment.Left, True),
                    New TableColumn("[@ManagementService.Ui.AuthorizationsSheet.ListPage.AuthorizationsTable.ResourceColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left, True),
                    New TableColumn("[@ManagementService.Ui.AuthorizationsSheet.ListPage.AuthorizationsTable.PermissionsColumn.Title@]", ComponentLength.FromPercentage(47), ControlHorizontalAlignment.Left, True),
                    New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                    New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                    New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)
                }.ToArray

            Return tableColumns
        End Function

        Protected Overrides Function CreateButtons() As IEnumerable(Of QuabeTor.Server.Ui.Button)
            Dim lCreateButton As QuabeTor.Server.Ui.Button = Nothing
            Dim lButtons As New List(Of QuabeTor.Server.Ui.Button)

            ' Only administrators get the create button. Any other user type receives an empty
            ' list, so the sheet shows no create action.
            If (ServiceRequestContext.User.Type = Security.UserType.Administrator) Then
                lCreateButton = New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Create, "[@ManagementService.Ui.AuthorizationsSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.AuthorizationsSheet.ListPage.CreateButton.Tooltip@]")
                lButtons.Add(lCreateButton)

                ' The handler is attached to this new button instance, so each call to
                ' CreateButtons wires up its own button.
                AddHandler lCreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked
            End If

            Return lButtons
        End Function

        Protected Overrides Sub ReloadEntitiesTable()
            Dim lPermissionNames As List(Of String) = Nothing
            Dim lTableRow As QuabeTor.Server.Ui.Table.TableRow = Nothing
            Dim lCells As ComponentCollection(Of QuabeTor.Server.Ui.Table.TableCell) = Nothing

            With Me.ListPage_EntitiesTable.Rows
                ' Clearing first lets a reload replace the rows instead of adding duplicates after
                ' the existing ones.
                Call .Clear()

                ' Each authorization becomes one row, and the row is built with the authorization
                ' object itself. If there are no authorizations, the table stays empty after the
                ' clear.
                For Each lAuthorization As Authorization In WorkspaceContext.GetAuthorizations().Select(Function(qAuthorization) qAuthorization)
                    lTableRow = .AddItem(New TableRow(lAuthorization))
                    lCells = lTableRow.Cells

                    ' The first two cells describe who the authorization is for: the localized
                    ' singular entity-type name of the user container, then the container's name.
                    Call lCells.Add(New TableTextCell(lAuthorization.UserContainer.GetType().GetEntityTypeSingularName().GetLocalizedText))
                    Call lCells.Add(New TableTextCell(lAuthorization.UserContainer.GetName))

                    ' This matches the exact runtime type of the authorization. A type not listed
                    ' in these four cases gets no resource or permission cells, so its button
                    ' cells end up in earlier columns.
                    Select Case lAuthorization.GetType
                        Case GetType(DatasourceAuthorization)
                            Call lCells.Add(New TableTextCell(GetType(Datasource).GetEntityTypeSingularName.GetLocalizedText))
                            Call lCells.Add(New TableTextCell(lAuthorization.CastAs(Of DatasourceAuthorization).Datasource.Name))

                            ' A fresh list is used for each row, so names from the previous row
                            ' never carry over.
                            lPermissionNames = New List(Of String)
                            ' OrderBy on enum values sorts by their underlying numbers, so
                            ' permissions with values 3 and 1 are listed as 1 then 3. Each value
                            ' is then turned into its localized caption.
                            For Each lPermission As DatasourcePermission In lAuthorization.CastAs(Of DatasourceAuthorization).Permissions.Select(Function(qPermission) qPermission).OrderBy(Function(qPermission) qPermission)
                                lPermissionNames.Add(lPermission.GetEnumValueCaption().GetLocalizedText)
                            Next
                            ' The captions are joined with ", ". An authorization without
                            ' permissions gets an empty text cell, because joining an empty list
                            ' gives an empty string.
                            Call lCells.Add(New TableTextCell(String.Join(", ", lPermissionNames)))
                        Case GetType(ReportAuthorization)
                            Call lCells.Add(New TableTextCell(GetType(Report).GetEntityTypeSingularName.GetLocalizedText))
                            Call lCells.Add(New TableTextCell(lAuthorization.CastAs(Of ReportAuthorization).Report.Name))

                            lPermissionNames = New List(Of String)
                            For Each lPermission As ReportPermission In lAuthorization.CastAs(Of ReportAuthorization).Permissions.Select(Function(qPermission) qPermission).OrderBy(Function(qPermission) qPermission)
                                lPermissionNames.Add(lPermission.GetEnumValueCaption().GetLocalizedText)
                            Next
                            Call lCells.Add(New TableTextCell(String.Join(", ", lPermissionNames)))
                        Case GetType(TaskAuthorization)
                            ' Task authorizations follow the same pattern as above, but use the
                            ' TaskPermission enum nested in TaskAuthorization.
                            Call lCells.Add(New TableTextCell(GetType(Task).GetEntityTypeSingularName.GetLocalizedText))
                            Call lCells.Add(New TableTextCell(lAuthorization.CastAs(Of TaskAuthorization).Task.Name))

                            lPermissionNames = New List(Of String)
                            For Each lPermission As TaskAuthorization.TaskPermission In lAuthorization.CastAs(Of TaskAuthorization).Permissions.Select(Function(qPermission) qPermission).OrderBy(Function(qPermission) qPermission)
                                lPermissionNames.Add(lPermission.GetEnumValueCaption().GetLocalizedText)
                            Next
                            Call lCells.Add(New TableTextCell(String.Join(", ", lPermissionNames)))
                        Case GetType(WorkspaceAuthorization)
                            ' Workspace authorizations use the nested WorkspacePermission enum and
                            ' show the workspace's own name as the resource.
                            Call lCells.Add(New TableTextCell(GetType(Workspace).GetEntityTypeSingularName.GetLocalizedText))
                            Call lCells.Add(New TableTextCell(lAuthorization.CastAs(Of WorkspaceAuthorization).Workspace.Name))

                            lPermissionNames = New List(Of String)
                            For Each lPermission As WorkspaceAuthorization.WorkspacePermission In lAuthorization.CastAs(Of WorkspaceAuthorization).Permissions.Select(Function(qPermission) qPermission).OrderBy(Function(qPermission) qPermission)
                                lPermissionNames.Add(lPermission.GetEnumValueCaption().GetLocalizedText)
                            Next
                            Call lCells.Add(New TableTextCell(String.Join(", ", lPermissionNames)))
                    End Select

                    ' The button ids "Edit", "CreateCopy" and "Delete" are what the cell-button
                    ' click handling receives. Their order matches the three fixed-width columns.
                    Call lCells.AddItems({
                                         New TableButtonCell("Edit", QuabeTor.Server.Ui.Symbol.Edit, "[@ManagementService.Ui.AuthorizationsSheet.ListPage.AuthorizationsTable.EditButton.Tooltip@]"),
                                         New TableButtonCell("CreateCopy", QuabeTor.Server.Ui.Symbol.Clone, "[@ManagementService.Ui.AuthorizationsSheet.ListPage.AuthorizationsTable.CreateCopyButton.Tooltip@]"),
                                         New TableButtonCell("Delete", QuabeTor.Server.Ui.Symbol.Delete, "[@ManagementService.Ui.AuthorizationsSheet.ListPage.AuthorizationsTable.DeleteButton.Tooltip@]")
                                         })
                Next
            End With
        End Sub

        Private Function CreateConnectionExceptionUiNotification(pException As Exception) As Data.Notification
            ' Builds an exception notification that carries the exception's message and stack
            ' trace. An empty LocalizableString array means the key gets no arguments.
            Return New Data.Notification(Data.Notification.NotificationType.Exception, "ManagementService.Ui.DatasourcesSheet.Notification.ConnectionException", New LocalizableString() {}, pException.Message, Data.NotificationSupporter.GetStackTrace(pException))
        End Function

        Private Function CreateConnectionSuccessfulUiNotification() As Data.Notification
            ' An information notification with the same key layout. Its detail and stack trace
            ' fields are empty strings.
            Return New Data.Notification(Data.Notification.NotificationType.Information, "ManagementService.Ui.DatasourcesSheet.Notification.ConnectionSuccessful", New LocalizableString() {}, String.Empty, String.Empty)
        End Function

        Private Function CreateRebuildingCacheFailedUiNotification(pException As Exception) As Data.Notification
            ' Same structure as the connection exception notification, but with the cache-rebuild
            ' failure key.
            Return New Data.Notification(Data.Notification.NotificationType.Exception, "ManagementService.Ui.DatasourcesSheet.Notification.RebuildingCacheFailed", New LocalizableString() {}, pException.Message, Data.NotificationSupporter.GetStackTrace(pException))
        End Function

        Private Function CreateCacheSuccessfullyRebuiltUiNotification() As Data.Notification
            ' An information notification for a successful cache rebuild, with no details.
            Return New Data.Notification(Data.Notification.NotificationType.Information, "ManagementService.Ui.DatasourcesSheet.Notification.CacheSuccessfullyRebuilt", New LocalizableString() {}, String.Empty, String.Empty)
        End Function

        Private Sub ListPage_CreateButton_Clicked(pSender As String)
            ' The browser window reports its result through the callback. The result's Tag holds
            ' the chosen authorization type.
            Page.DisplayWindow(
            BrowserSheet.CreateAuthorizationTypeBrowserWindow(
            Sub(pResult)
                ' If the browser was cancelled, the callback does nothing and no create window
                ' opens.
                If (pResult.HasBeenCancelled = False) Then
                    If (pResult.Tag = GetType(WorkspaceAuthorization)) Then
                        ' Only workspace authorizations receive the session's current workspace as
                        ' an extra argument for the create window. All other types open with the
                        ' type alone.
                        Call Me.DisplayCreateEntityWindow(pResult.Tag, UiServiceRequestContext.Session.CurrentWorkspace)
                    Else
                        Call Me.DisplayCreateEntityWindow(pResult.Tag)
                    End If
                End If
            End Sub))
        End Sub

        Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)
            ' Every id currently falls through to Case Else and goes to the base handler
            ' unchanged. A custom row button would need its own Case above Case Else.
            Select Case pSender
                Case Else
                    Call MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
            End Select
        End Sub

#End Region

    End Class
End Namespace
