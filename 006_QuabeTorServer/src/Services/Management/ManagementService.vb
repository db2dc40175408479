' Gates a management user interface behind workspace permissions and serves its pages plus one
' fixed installer download. Authorization and session setup both call GetAvailableWorkspaces,
' which asks the user entity for workspaces matching the content, datasource and connection
' management permissions. An empty result denies access, and a single result becomes the session's
' current workspace. Downloads are matched by id: one fixed Guid maps to a zip read from the
' runtime root directory, and every other id goes to the base service.
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services.Management.Ui
Imports QuabeTor.Server.Ui

Namespace Services.Management
  <Service("Management Service", False, HttpAuthenticationMethod.AzureAd, HttpAuthenticationMethod.Custom, HttpAuthenticationMethod.CustomWithLoginPage, HttpAuthenticationMethod.IdentityProvider, HttpAuthenticationMethod.Windows)>
  Friend Class ManagementService
    Inherits UiService

    Private _AllowsCors As Boolean = False

    Friend Overrides ReadOnly Property AllowsCors As Boolean
      Get
        Return Me._AllowsCors
      End Get
    End Property

    Friend Shared ReadOnly Property Designer64BitDownloadId As Guid = New Guid("00000000-0000-0000-0000-000000000001")

    Friend Shared ReadOnly Property EntityWindowManager As Ui.EntityWindowManager = New Ui.EntityWindowManager

    ''' <summary>
    ''' The user type is checked before any workspace lookup, so API users are refused and
    ''' administrators pass without a workspace check. Every other type passes only when at least
    ''' one workspace comes back.
    ''' </summary>
    Friend Overrides Function PerformAuthorization(pUser As User) As Boolean
      If pUser.Type = Security.UserType.ApiUser Then
        Return False
      ElseIf pUser.Type = Security.UserType.Administrator Then
        Return True
      End If

      Dim llAvailableWorkspaces As IEnumerable(Of Workspace) = GetAvailableWorkspaces(pUser)

      If llAvailableWorkspaces.Count = 0 Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' With none or several workspaces, CurrentWorkspace is not assigned here; the session gets a
    ''' default only when there is exactly one choice.
    ''' </summary>
    Protected Overrides Sub InitializeSession(pSession As UiServiceSession)
      Dim lAvailableWorkspaces As IEnumerable(Of Workspace) = GetAvailableWorkspaces(pSession.User)

      If lAvailableWorkspaces.Count = 1 Then
        pSession.CurrentWorkspace = lAvailableWorkspaces.First
      End If

      lAvailableWorkspaces = Nothing
    End Sub

    Friend Overloads Shared Function GetAvailableWorkspaces(pUser As User) As IEnumerable(Of Workspace)
      Return pUser.PerformWorkspaceAuthorization(WorkspaceAuthorization.WorkspacePermission.ManageContent, WorkspaceAuthorization.WorkspacePermission.ManageDatasources, WorkspaceAuthorization.WorkspacePermission.ManageConnections)
    End Function

    ''' <summary>
    ''' Takes the user from ServiceRequestContext, so the result depends on the request being
    ''' handled when it is called.
    ''' </summary>
    Friend Overloads Shared Function GetAvailableWorkspaces() As IEnumerable(Of Workspace)
      Return GetAvailableWorkspaces(ServiceRequestContext.User)
    End Function

    Friend Overrides Function CreatePage() As Page
      Return New ServicePage
    End Function

    Friend Overrides Function GetFileDownloadResponse(pSession As UiServiceSession, pDownloadId As Guid) As HttpResponse
      If pDownloadId = Designer64BitDownloadId Then
        ' The installer is read fully into memory on each matching request and offered to the
        ' client as Designer.zip.
        Dim lFileDownload As HttpFileDownload = HttpFileDownload.CreateFromFile(Io.FileType.ZipFile, System.IO.File.ReadAllBytes(Runtime.RuntimeContext.RootDirectoryPath & "\Data\Designer\Installer.zip"), "Designer.zip")
        Return HttpResponse.FromFileDownload(lFileDownload)
      Else
        Return MyBase.GetFileDownloadResponse(pSession, pDownloadId)
      End If
    End Function

  End Class

End Namespace
