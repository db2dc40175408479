' Stand-in for the Microsoft Graph client library (Microsoft.Graph 4.x) that the server's
' SharePoint upload (Connectors/MsGraph) and Microsoft 365 mail server call. The served 4.x package
' needs Microsoft.Graph.Core 2.x, which is not served, and the service cannot be reached here.
' The tenant is a folder on this machine: <root>, named by the environment variable
' GRAPH_LOCAL_ROOT (default: <temp>/msgraph).
'   - Sites are the folders <root>/sites/<site id>, where the site id has the Graph form
'     "<hostname>,<site collection id>,<site id>"; a site's name is the text after the last comma.
'     A site's document libraries are its subfolders; its default library is "Documents".
'   - Uploads write the file to <root>/sites/<site id>/<library>/<path>.
'   - Sent mail is written as JSON to <root>/mail/<sender>/<UTC time>-<n>.json.
' No credential is checked; the authentication provider is called once per request as Graph does.
Imports System.Net.Http
Imports Newtonsoft.Json

Namespace Microsoft.Graph

  ''' <summary>Adds the authentication to a request.</summary>
  Public Interface IAuthenticationProvider
    Function AuthenticateRequestAsync(request As HttpRequestMessage) As Task
  End Interface

  ''' <summary>An authentication provider that calls a delegate for each request.</summary>
  Public Class DelegateAuthenticationProvider
    Implements IAuthenticationProvider

    Private ReadOnly _Authenticate As Func(Of HttpRequestMessage, Task)

    Public Sub New(authenticateRequestAsyncDelegate As Func(Of HttpRequestMessage, Task))
      _Authenticate = authenticateRequestAsyncDelegate
    End Sub

    Public Function AuthenticateRequestAsync(request As HttpRequestMessage) As Task Implements IAuthenticationProvider.AuthenticateRequestAsync
      If _Authenticate Is Nothing Then Return Task.CompletedTask
      Return _Authenticate(request)
    End Function
  End Class

  Public Class QueryOption
    Public Sub New(name As String, value As String)
      Me.Name = name
      Me.Value = value
    End Sub
    Public Property Name As String
    Public Property Value As String
  End Class

  ''' <summary>The local tenant folder and the request authentication.</summary>
  Friend NotInheritable Class LocalTenant
    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property RootPath As String
      Get
        Dim lRoot = Environment.GetEnvironmentVariable("GRAPH_LOCAL_ROOT")
        If String.IsNullOrEmpty(lRoot) Then lRoot = Path.Combine(Path.GetTempPath(), "msgraph")
        Return lRoot
      End Get
    End Property

    Friend Shared ReadOnly Property SitesPath As String
      Get
        Return Path.Combine(RootPath, "sites")
      End Get
    End Property

    Friend Shared Function SafeName(pName As String) As String
      Dim lChars = pName.Select(Function(c) If(Path.GetInvalidFileNameChars().Contains(c), "_"c, c)).ToArray()
      Return New String(lChars)
    End Function

    ''' <summary>Lets the client's authentication run as it would before a real call.</summary>
    Friend Shared Sub Authenticate(pClient As GraphServiceClient)
      Dim lProvider = TryCast(pClient.Authentication, IAuthenticationProvider)
      If lProvider IsNot Nothing Then
        Using lRequest As New HttpRequestMessage(HttpMethod.Get, "https://graph.microsoft.com/v1.0/")
          lProvider.AuthenticateRequestAsync(lRequest).GetAwaiter().GetResult()
        End Using
      End If
    End Sub
  End Class

  Public Class GraphServiceClient

    ''' <param name="authenticationProvider">An IAuthenticationProvider, or a token credential.</param>
    ''' <param name="httpProvider">Not used here.</param>
    Public Sub New(authenticationProvider As Object, Optional httpProvider As Object = Nothing)
      Me.Authentication = authenticationProvider
    End Sub

    Public ReadOnly Property Authentication As Object

    Public ReadOnly Property Sites As GraphServiceSitesCollectionRequestBuilder
      Get
        Return New GraphServiceSitesCollectionRequestBuilder(Me)
      End Get
    End Property

    Public ReadOnly Property Users As GraphServiceUsersCollectionRequestBuilder
      Get
        Return New GraphServiceUsersCollectionRequestBuilder(Me)
      End Get
    End Property

  End Class

End Namespace
