' Gates the hub user interface and prepares each session for it. PerformAuthorization and
' InitializeSession both build on GetAvailableWorkspaces, so the permission set listed there
' decides who may enter and whether a workspace is preselected. One EntityWindowManager is shared
' by every instance, and the hub's sheets and tiles use it to create entity windows.
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Hub

  <Service("Hub Service", False, HttpAuthenticationMethod.AzureAd, HttpAuthenticationMethod.Custom, HttpAuthenticationMethod.CustomWithLoginPage, HttpAuthenticationMethod.IdentityProvider, HttpAuthenticationMethod.Windows)>
  Friend Class HubService
    Inherits UiService

    ''' <summary>
    ''' Shared, so all sessions use the same manager instance.
    ''' </summary>
    Private Shared _EntityWindowManager As Ui.EntityWindowManager = New Ui.EntityWindowManager
    Private _AllowsCors As Boolean = False

    Friend Overrides ReadOnly Property AllowsCors As Boolean
      Get
        Return _AllowsCors
      End Get
    End Property

    Friend Shared ReadOnly Property EntityWindowManager As Ui.EntityWindowManager
      Get
        Return _EntityWindowManager
      End Get
    End Property

    Friend Overrides Function PerformAuthorization(pUser As User) As Boolean

      ' API users are refused before any workspace lookup, and administrators are admitted without
      ' one. Everyone else needs at least one workspace from GetAvailableWorkspaces.
      If pUser.Type = UserType.ApiUser Then
        Return False
      ElseIf pUser.Type = UserType.Administrator Then
        Return True
      ElseIf GetAvailableWorkspaces(pUser).Count = 0 Then
        Return False
      End If

      Return True

    End Function

    Protected Overrides Sub InitializeSession(pSession As UiServiceSession)

      With GetAvailableWorkspaces(pSession.User)
        ' A workspace is chosen for the user only when there is exactly one. With zero or several
        ' workspaces, CurrentWorkspace is not assigned here.
        If .Count = 1 Then
          pSession.CurrentWorkspace = .First
        End If
      End With

    End Sub

    Friend Shared Function GetAvailableWorkspaces(pUser As User) As IEnumerable(Of Workspace)

      Return pUser.PerformWorkspaceAuthorization({DatasourceAuthorization.DatasourcePermission.UseAlerting}, {ReportAuthorization.ReportPermission.Request, ReportAuthorization.ReportPermission.Subscribe}, {TaskAuthorization.TaskPermission.Execute}, {WorkspaceAuthorization.WorkspacePermission.ViewLibrary})

    End Function

    Friend Shared Function GetAvailableWorkspaces() As IEnumerable(Of Workspace)

      Return GetAvailableWorkspaces(ServiceRequestContext.User)

    End Function

    Friend Overrides Function CreatePage() As Server.Ui.Page

      Return New Ui.ServicePage()

    End Function

  End Class

End Namespace
