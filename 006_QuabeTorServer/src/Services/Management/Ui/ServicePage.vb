' Builds the management service's main menu for the current user and maps each menu key to the
' sheet that opens for it. Initialize adds five categories, leaving out some items for
' non-administrators. It then calls UpdateUserInterface, selects the first item and checks the
' license. UpdateUserInterface runs again whenever the page needs it, showing or hiding the
' workspace category and items according to the session's current workspace and the user's
' permissions on it. The string keys given to the menu items must match the Case labels in
' GetSheetByMenuKey and Menu_ItemClicked. Menu_ItemClicked handles the documentation item itself
' and passes every other key to the base page.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Web

Namespace Services.Management.Ui

    ''' <summary>
    ''' Sealed and Friend, so the page can be neither subclassed nor created outside this assembly.
    ''' </summary>
    Friend NotInheritable Class ServicePage

        Inherits Page


        ' ----------------------------------------------------------------------------------------------------------------
        ' Construction
        ' ----------------------------------------------------------------------------------------------------------------

        Friend Sub New()

            ' Only the fixed string "Management" goes to Page here; the menu is built later, in
            ' Initialize.
            MyBase.New("Management")

        End Sub


        ' ----------------------------------------------------------------------------------------------------------------
        ' Events
        ' ----------------------------------------------------------------------------------------------------------------

        Friend Overrides Sub Initialize()

            '
            ' Initialize base
            '
            MyBase.Initialize()

            '
            ' Initialize main menu
            '
            With Menu
                '
                ' Add general content category
                '
                .Categories.Add(New MainMenu.MainMenuCategory("[@ManagementService.Ui.ServicePage.MainMenu.Category.GeneralContent@]"))
                ' Last is the category added on the line above, so these items land in the general
                ' content category.
                With .Categories.Last
                    ' Non-administrators get no Users or User Groups item at all, so the menu
                    ' cannot produce those keys for them. The admin check here is made once, when
                    ' the menu is built.
                    If ServiceRequestContext.User.Type = Security.UserType.Administrator Then
                        '
                        ' Add item "Users"
                        '
                        .Items.Add(New MainMenu.MainMenuItem("MainMenu_Users", Symbol.User, "[@ManagementService.Ui.ServicePage.MainMenu.Category.GeneralContent.Item.Users@]"))
                        '
                        ' Add item "User Groups"
                        '
                        .Items.Add(New MainMenu.MainMenuItem("MainMenu_UserGroups", Symbol.UserGroup, "[@ManagementService.Ui.ServicePage.MainMenu.Category.GeneralContent.Item.UserGroups@]"))
                    End If
                    '
                    ' Add item "Variables"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Variables", Symbol.Variable, "[@ManagementService.Ui.ServicePage.MainMenu.Category.GeneralContent.Item.Variables@]"))
                    '
                    ' Add item "Modules"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Modules", Symbol.CodeModule, "[@ManagementService.Ui.ServicePage.MainMenu.Category.GeneralContent.Item.Modules@]"))
                    '
                    ' Add item "Workspaces"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Workspaces", Symbol.Workspace, "[@ManagementService.Ui.ServicePage.MainMenu.Category.GeneralContent.Item.Workspaces@]"))
                End With
                '
                ' Add workspace content category
                '
                .Categories.Add(New MainMenu.MainMenuCategory("[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent@]"))
                ' This is the second category added, index 1, which UpdateUserInterface hides or
                ' shows by that index. Adding a category before it would make that code toggle the
                ' wrong category.
                With .Categories.Last
                    '
                    ' Add item "Datasources"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Datasources", Symbol.Datasource, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.Datasources@]"))
                    '
                    ' Add item "Reports"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Reports", Symbol.Report, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.Reports@]"))
                    '
                    ' Add item "Tasks"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Tasks", Symbol.Task, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.Tasks@]"))
                    '
                    ' Add item "Alerts"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Alerts", Symbol.Alert, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.Alerts@]"))
                    '
                    ' Add item "Subscriptions"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Subscriptions", Symbol.Subscription, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.Subscriptions@]"))
                    '
                    ' Add item "Value Tables"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_ValueTables", Symbol.Table, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.ValueTables@]"))
                    '
                    ' Add item "Deployments"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Deployments", Symbol.Deployment, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.Deployments@]"))
                    '
                    ' Add item "Connections"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Connections", Symbol.Connection, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.Connections@]"))
                    '
                    ' Add item "Authorizations"
                    '
                    If ServiceRequestContext.User.Type = Security.UserType.Administrator Then .Items.Add(New MainMenu.MainMenuItem("MainMenu_Authorizations", Symbol.Authorization, "[@ManagementService.Ui.ServicePage.MainMenu.Category.WorkspaceContent.Item.Authorizations@]"))
                End With
                '
                ' Add tools category
                '
                .Categories.Add(New MainMenu.MainMenuCategory("[@ManagementService.Ui.ServicePage.MainMenu.Category.Tools@]"))
                ' Tools items are added for every user type. The sheets built for them decide by
                ' user type what data to show.
                With .Categories.Last
                    '
                    ' Add item "Execution Status"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_ExecutionStatus", Symbol.Status, "[@ManagementService.Ui.ServicePage.MainMenu.Category.Tools.Item.ExecutionStatus@]"))
                    '
                    ' Add item "Execution Calendar"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_ExecutionCalendar", Symbol.Calendar, "[@ManagementService.Ui.ServicePage.MainMenu.Category.Tools.Item.ExecutionCalendar@]"))
                End With
                '
                ' Add configuration category
                '
                .Categories.Add(New MainMenu.MainMenuCategory("[@ManagementService.Ui.ServicePage.MainMenu.Category.Configuration@]"))
                ' Configuration category; it always ends up with at least the User Preferences
                ' item.
                With .Categories.Last
                    ' Only administrators get Service Settings. User Preferences below is added
                    ' for everyone.
                    If ServiceRequestContext.User.Type = Security.UserType.Administrator Then
                        '
                        ' Add item "Service Settings"
                        '
                        .Items.Add(New MainMenu.MainMenuItem("MainMenu_Settings", Symbol.Settings, "[@ManagementService.Ui.ServicePage.MainMenu.Category.Configuration.Item.Settings@]"))
                    End If
                    '
                    ' Add item "User Preferences"
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Preferences", Symbol.UserPreferences, "[@ManagementService.Ui.ServicePage.MainMenu.Category.Configuration.Item.Preferences@]"))
                End With
                '
                ' Add help category
                '
                .Categories.Add(New MainMenu.MainMenuCategory("[@ManagementService.Ui.ServicePage.MainMenu.Category.Help@]"))
                ' Help category with a single item that opens external documentation instead of a
                ' sheet.
                With .Categories.Last
                    '
                    ' Add documentation item
                    '
                    .Items.Add(New MainMenu.MainMenuItem("MainMenu_Documentation", Symbol.Manual, "[@ManagementService.Ui.ServicePage.MainMenu.Category.Help.Item.Documentation@]"))
                    ' The documentation item is not meant to become the selected entry. Its click
                    ' is handled in Menu_ItemClicked by a redirect, and GetSheetByMenuKey has no
                    ' case for its key.
                    .Items.Last.SelectOnClick = False
                End With
            End With

            '
            ' Update user interface
            '
            UpdateUserInterface()

            '
            ' Select first menu item
            '
            Menu.Categories.First.Items.First.IsSelected = True

            '
            ' Check whether a valid license is configured
            '
            Try
                ' The menu has already been built, updated and given its first selection by this
                ' point. For an administrator that selection is Users; for anyone else it is
                ' Variables, because the admin-only items come first. An exception from GetLicense
                ' is treated the same as an invalid license, so either way the user sees the
                ' no-valid-license notification.
                If Not Persistency.Entities.LicenseConfiguration.GetLicense.IsValid Then
                    '
                    ' No valid license is configured -> Display notification
                    '
                    DisplayNotificationDialog(New NotificationDialog(Data.Notification.CreateNoValidLicenseNotification))
                End If
            Catch exception As Exception
                '
                ' No valid license is configured -> Display notification
                '
                DisplayNotificationDialog(New NotificationDialog(Data.Notification.CreateNoValidLicenseNotification))
            End Try

        End Sub

        ''' <summary>
        ''' Adds this page's stylesheet to the ones the base page supplies.
        ''' </summary>
        Protected Overrides Function GetCssIncludes() As IEnumerable(Of String)

            ' A new list, so adding the page-specific entry leaves the base result unchanged.
            Dim includes As New List(Of String)

            ' Base entries go first, so the page-specific stylesheet follows them in the returned
            ' order.
            includes.AddRange(MyBase.GetCssIncludes)
            ' The value comes from the ManagementServiceResources resource file.
            includes.Add(My.Resources.ManagementServiceResources.Ui_ActionHierarchyEditor_css)

            Return includes

        End Function

        ''' <summary>
        ''' Works the same way as GetCssIncludes, but for scripts.
        ''' </summary>
        Protected Overrides Function GetJsIncludes() As IEnumerable(Of String)

            ' A new list, so the base result is not changed.
            Dim includes As New List(Of String)

            ' The base scripts come first, followed by this page's script.
            includes.AddRange(MyBase.GetJsIncludes)
            ' Script resource that pairs with the stylesheet added in GetCssIncludes.
            includes.Add(My.Resources.ManagementServiceResources.Ui_ActionHierarchyEditor_js)

            Return includes

        End Function


        ' ----------------------------------------------------------------------------------------------------------------
        ' Methods
        ' ----------------------------------------------------------------------------------------------------------------

        Friend Sub UpdateUserInterface()

            '
            ' Update header data
            '
            Menu.UpdateHeaderData()

            '
            ' Update main menu
            '
            With Menu
                '
                ' Update visibility of workspace content category
                '
                If UiServiceRequestContext.Session.CurrentWorkspace Is Nothing Then
                    ' Index 1 is the workspace content category from Initialize. With no current
                    ' workspace, the whole category is hidden, and the item checks below are
                    ' skipped.
                    Menu.Categories(1).Visible = False
                Else
                    ' With a workspace selected, the category is shown again, and the permission
                    ' checks below then decide which of its items appear.
                    Menu.Categories(1).Visible = True
                End If
                '
                ' Update content items
                '
                If UiServiceRequestContext.Session.CurrentWorkspace IsNot Nothing Then

                    ' This check goes through the user object's own GetWorkspaceAuthorization,
                    ' while the deployment and connection checks go through
                    ' SecuritySupporter.Authorizations. Datasources and Authorizations are not
                    ' toggled here, so their visibility follows the category alone.
                    If ServiceRequestContext.User.GetWorkspaceAuthorization(UiServiceRequestContext.Session.CurrentWorkspace).GrantsPermission(Persistency.Entities.WorkspaceAuthorization.WorkspacePermission.ManageContent) Then
                        ' These five items stand or fall together on the ManageContent permission
                        ' for the current workspace.
                        .GetItemByKey("MainMenu_Reports").Visible = True
                        .GetItemByKey("MainMenu_Tasks").Visible = True
                        .GetItemByKey("MainMenu_Subscriptions").Visible = True
                        .GetItemByKey("MainMenu_Alerts").Visible = True
                        .GetItemByKey("MainMenu_ValueTables").Visible = True
                    Else
                        ' Without ManageContent, all five are hidden. A later call with a
                        ' permitted workspace shows them again.
                        .GetItemByKey("MainMenu_Reports").Visible = False
                        .GetItemByKey("MainMenu_Tasks").Visible = False
                        .GetItemByKey("MainMenu_Subscriptions").Visible = False
                        .GetItemByKey("MainMenu_Alerts").Visible = False
                        .GetItemByKey("MainMenu_ValueTables").Visible = False
                    End If

                End If
                '
                ' Update deployments item
                '
                If UiServiceRequestContext.Session.CurrentWorkspace IsNot Nothing Then

                    ' Deployments depends on its own DeployContent permission, separate from
                    ' ManageContent.
                    If Security.SecuritySupporter.Authorizations.GetWorkspaceAuthorization(ServiceRequestContext.User, UiServiceRequestContext.Session.CurrentWorkspace).GrantsPermission(Persistency.Entities.WorkspaceAuthorization.WorkspacePermission.DeployContent) Then
                        ' Shown when the user may deploy content in the current workspace.
                        .GetItemByKey("MainMenu_Deployments").Visible = True
                    Else
                        ' Hidden otherwise. When no workspace is set, this block is skipped and
                        ' the item keeps its last value while its category is hidden.
                        .GetItemByKey("MainMenu_Deployments").Visible = False
                    End If

                End If
                '
                ' Update connections items
                '
                If UiServiceRequestContext.Session.CurrentWorkspace IsNot Nothing Then

                    ' Connections depends on the ManageConnections permission for the current
                    ' workspace.
                    If Security.SecuritySupporter.Authorizations.GetWorkspaceAuthorization(ServiceRequestContext.User, UiServiceRequestContext.Session.CurrentWorkspace).GrantsPermission(Persistency.Entities.WorkspaceAuthorization.WorkspacePermission.ManageConnections) Then
                        ' Shown when ManageConnections is granted.
                        .GetItemByKey("MainMenu_Connections").Visible = True
                    Else
                        ' Hidden when ManageConnections is not granted.
                        .GetItemByKey("MainMenu_Connections").Visible = False
                    End If

                End If
            End With

        End Sub


        ' ----------------------------------------------------------------------------------------------------------------
        ' Menu
        ' ----------------------------------------------------------------------------------------------------------------

        Protected Overrides Function GetSheetByMenuKey(pKey As String) As PageSheet

            '
            ' Return sheet
            '
            Select Case pKey
                ' Each key is the one given to the matching item in Initialize. Every call builds
                ' a new sheet instance.
                Case "MainMenu_Users"
                    Return New UsersSheet
                Case "MainMenu_UserGroups"
                    ' Same as the other cases apart from the explicit empty parentheses on the
                    ' constructor call.
                    Return New UserGroupsSheet()
                Case "MainMenu_Variables"
                    Return New GlobalVariablesSheet
                Case "MainMenu_Modules"
                    Return New GlobalModulesSheet
                Case "MainMenu_Workspaces"
                    Return New WorkspacesSheet
                Case "MainMenu_Datasources"
                    Return New DatasourcesSheet
                Case "MainMenu_Connections"
                    Return New ConnectionsSheet
                Case "MainMenu_Reports"
                    Return New ReportsSheet
                Case "MainMenu_Tasks"
                    Return New TasksSheet
                Case "MainMenu_Alerts"
                    ' Alerts and Subscriptions both receive the service's shared
                    ' EntityWindowManager and False. The other sheets are built without arguments.
                    Return New AlertsSheet(ManagementService.EntityWindowManager, False)
                Case "MainMenu_Subscriptions"
                    ' Takes the same two arguments as AlertsSheet.
                    Return New SubscriptionsSheet(ManagementService.EntityWindowManager, False)
                Case "MainMenu_ValueTables"
                    Return New ValueTablesSheet
                Case "MainMenu_Deployments"
                    Return New DeploymentsSheet
                Case "MainMenu_Authorizations"
                    Return New AuthorizationsSheet
                Case "MainMenu_ExecutionStatus"
                    ' Data scope is DependingOnUserType, so what the sheet shows depends on the
                    ' user's type rather than being fixed here.
                    Return New ExecutionStatusSheet(ExecutionDataDisplayScope.DependingOnUserType)
                Case "MainMenu_ExecutionCalendar"
                    ' Besides the same scope and True, the third argument is the user's
                    ' ManageContent workspace authorization. It is worked out on each call, so a
                    ' change in permission takes effect the next time the sheet is created.
                    Return New ExecutionCalendarSheet(ExecutionDataDisplayScope.DependingOnUserType, True, ServiceRequestContext.User.PerformWorkspaceAuthorization(Persistency.Entities.WorkspaceAuthorization.WorkspacePermission.ManageContent))
                Case "MainMenu_Settings"
                    Return New SettingsSheet
                Case "MainMenu_Preferences"
                    Return New UserPreferencesSheet
                ' Any other key, including MainMenu_Documentation, has no sheet.
                Case Else
                    ' Nothing is the result for keys without a sheet.
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Intercepts menu clicks so that items which do not open a sheet can be handled here.
        ''' </summary>
        Protected Overrides Sub Menu_ItemClicked(pSender As String)

            '
            ' Process event
            '
            Select Case pSender
                ' The documentation page name is the runtime's VersionDocumentationCaption
                ' followed by ".htm".
                Case "MainMenu_Documentation"
                    '
                    ' Redirect request
                    '
                    UiServiceRequestContext.RedirectionUrl = "https://docs.example/help/" + Runtime.RuntimeContext.VersionDocumentationCaption + ".htm"
                    ' Blank target, so the documentation opens in a new browser window or tab
                    ' instead of replacing the management page.
                    UiServiceRequestContext.RedirectionTarget = HtmlLinkTarget.Blank
                ' Every key other than documentation goes to the base page's normal handling.
                Case Else
                    '
                    ' Forward event
                    '
                    MyBase.Menu_ItemClicked(pSender)
            End Select

        End Sub

    End Class

End Namespace
