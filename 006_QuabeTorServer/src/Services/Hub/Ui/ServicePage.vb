' Builds the Hub service's page, with a main menu of four categories (general, content, tools,
' configuration) whose items are tied to sheets by string keys. Initialize fills the menu, applies
' visibility through UpdateUserInterface and selects the Workspaces item. UpdateUserInterface
' reads the session's current workspace and the user's authorizations to show or hide content
' entries. GetSheetByMenuKey turns a menu key into a new sheet instance, so the keys used there
' must match those created in Initialize.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Hub.Ui

  Friend NotInheritable Class ServicePage
    Inherits Page

    Friend Sub New()

      MyBase.New("Hub")

    End Sub

    Friend Overrides Sub Initialize()

      ' The base initialization runs first, so the menu below is filled on top of whatever the
      ' base page has prepared.
      MyBase.Initialize()

      ' Each category is added just before its items, because the items are attached through
      ' Categories.Last, which must point at the category just added.
      With Menu
        .Categories.Add(New MainMenu.MainMenuCategory("[@HubService.Ui.ServicePage.MainMenu.Category.General@]"))
        .Categories.Last.Items.Add(New MainMenu.MainMenuItem("MainMenu_Workspaces", Symbol.Workspace, "[@HubService.Ui.ServicePage.MainMenu.Category.General.Item.Workspaces@]"))
        ' UpdateUserInterface addresses this category by position as Categories(1), so it must
        ' remain the second category in the menu.
        .Categories.Add(New MainMenu.MainMenuCategory("[@HubService.Ui.ServicePage.MainMenu.Category.Content@]"))
        With .Categories.Last
          .Items.Add(New MainMenu.MainMenuItem("MainMenu_Reports", Symbol.Report, "[@HubService.Ui.ServicePage.MainMenu.Category.Content.Item.Reports@]"))
          .Items.Add(New MainMenu.MainMenuItem("MainMenu_Library", Symbol.Library, "[@HubService.Ui.ServicePage.MainMenu.Category.Content.Item.Library@]"))
          .Items.Add(New MainMenu.MainMenuItem("MainMenu_Alerts", Symbol.Alert, "[@HubService.Ui.ServicePage.MainMenu.Category.Content.Item.Alerts@]"))
          .Items.Add(New MainMenu.MainMenuItem("MainMenu_Subscriptions", Symbol.Subscription, "[@HubService.Ui.ServicePage.MainMenu.Category.Content.Item.Subscriptions@]"))
          .Items.Add(New MainMenu.MainMenuItem("MainMenu_Tasks", Symbol.Task, "[@HubService.Ui.ServicePage.MainMenu.Category.Content.Item.Tasks@]"))
        End With
        .Categories.Add(New MainMenu.MainMenuCategory("[@HubService.Ui.ServicePage.MainMenu.Category.Tools@]"))
        With .Categories.Last
          .Items.Add(New MainMenu.MainMenuItem("MainMenu_ExecutionStatus", Symbol.Status, "[@HubService.Ui.ServicePage.MainMenu.Category.Tools.Item.ExecutionStatus@]"))
          .Items.Add(New MainMenu.MainMenuItem("MainMenu_ExecutionCalendar", Symbol.Calendar, "[@HubService.Ui.ServicePage.MainMenu.Category.Tools.Item.ExecutionCalendar@]"))
        End With
        .Categories.Add(New MainMenu.MainMenuCategory("[@HubService.Ui.ServicePage.MainMenu.Category.Configuration@]"))
        .Categories.Last.Items.Add(New MainMenu.MainMenuItem("MainMenu_Preferences", Symbol.UserPreferences, "[@HubService.Ui.ServicePage.MainMenu.Category.Configuration.Item.Preferences@]"))
      End With

      ' Visibility is applied right after the menu is built, and Workspaces is then selected
      ' because it sits in the general category, which this class never hides.
      UpdateUserInterface()

      ' Select menu item "Workspaces"
      Menu.GetItemByKey("MainMenu_Workspaces").IsSelected = True

    End Sub

    Protected Overrides Function GetCssIncludes() As IEnumerable(Of String)

      Dim lCssIncludes As New List(Of String)

      ' The base stylesheets come first, followed by the report and task tile styles.
      lCssIncludes.AddRange(MyBase.GetCssIncludes())
      lCssIncludes.Add(My.Resources.HubServiceResources.Ui_ReportTile_css)
      lCssIncludes.Add(My.Resources.HubServiceResources.Ui_TaskTile_css)

      Return lCssIncludes

    End Function

    ''' <summary>
    ''' Recomputes the menu header and which content entries may be seen, based on the current
    ''' session and user.
    ''' </summary>
    Friend Sub UpdateUserInterface()

      Menu.UpdateHeaderData()

      ' With no current workspace the whole content category is hidden, and the per-item flags
      ' keep whatever values they had before.
      If UiServiceRequestContext.Session.CurrentWorkspace Is Nothing Then
        Menu.Categories(1).Visible = False
      Else
        Menu.Categories(1).Visible = True
      End If

      If UiServiceRequestContext.Session.CurrentWorkspace IsNot Nothing Then

        ' Only the five content items are gated by permission here, and each flag is recomputed on
        ' every call against the current workspace.
        Menu.GetItemByKey("MainMenu_Reports").Visible = ServiceRequestContext.User.HasReportAuthorization(UiServiceRequestContext.Session.CurrentWorkspace, ReportAuthorization.ReportPermission.Request, ReportAuthorization.ReportPermission.Subscribe)

        Menu.GetItemByKey("MainMenu_Tasks").Visible = ServiceRequestContext.User.HasTaskAuthorization(UiServiceRequestContext.Session.CurrentWorkspace, TaskAuthorization.TaskPermission.Execute)

        Menu.GetItemByKey("MainMenu_Subscriptions").Visible = ServiceRequestContext.User.HasReportAuthorization(UiServiceRequestContext.Session.CurrentWorkspace, ReportAuthorization.ReportPermission.Subscribe)

        Menu.GetItemByKey("MainMenu_Alerts").Visible = ServiceRequestContext.User.HasDatasourceAuthorization(UiServiceRequestContext.Session.CurrentWorkspace, DatasourceAuthorization.DatasourcePermission.UseAlerting)

        Menu.GetItemByKey("MainMenu_Library").Visible = ServiceRequestContext.User.HasWorkspaceAuthorization(UiServiceRequestContext.Session.CurrentWorkspace, WorkspaceAuthorization.WorkspacePermission.ViewLibrary)

      End If

    End Sub

    ''' <summary>
    ''' An unknown key falls through to Nothing, so a key added to the menu without a matching case
    ''' yields no sheet.
    ''' </summary>
    Protected Overrides Function GetSheetByMenuKey(pKey As String) As PageSheet

      Select Case pKey

        Case "MainMenu_Workspaces"
          Return New WorkspacesSheet
        Case "MainMenu_Reports"
          Return New ReportsSheet
        Case "MainMenu_Library"
          Return New LibrarySheet
        Case "MainMenu_Alerts"
          ' Alerts and Subscriptions share the service's EntityWindowManager.
          Return New AlertsSheet(HubService.EntityWindowManager, True)
        Case "MainMenu_Subscriptions"
          Return New SubscriptionsSheet(HubService.EntityWindowManager, True)
        Case "MainMenu_Tasks"
          Return New TasksSheet
        Case "MainMenu_ExecutionStatus"
          ' Both execution sheets are created with the Own display scope, and the calendar also
          ' receives the workspaces from HubService.GetAvailableWorkspaces.
          Return New ExecutionStatusSheet(ExecutionDataDisplayScope.Own)
        Case "MainMenu_ExecutionCalendar"
          Return New ExecutionCalendarSheet(ExecutionDataDisplayScope.Own, False, HubService.GetAvailableWorkspaces)
        Case "MainMenu_Preferences"
          Return New UserPreferencesSheet

      End Select

      Return Nothing

    End Function

  End Class

End Namespace
