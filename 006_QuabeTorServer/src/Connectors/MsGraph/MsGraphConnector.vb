Imports QuabeTor.Server.Logging

Imports Microsoft.Identity.Client
Imports Microsoft.Graph
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json.Nodes

Namespace Connectors.MsGraph
	''' <summary>
	''' Wraps Microsoft Graph calls for SharePoint sites. An instance holds either a fixed access
	''' token or a delegate that supplies tokens on demand.
	''' </summary>
	Friend Class MsGraphConnector

		Private Shared _LogWriter As New RawLogWriter("MsGraphConnector")
		Private Shared ReadOnly Property LogWriter As RawLogWriter
			Get
				Return MsGraphConnector._LogWriter
			End Get
		End Property


		''' <summary>
		''' Exactly one of these is set, depending on the constructor used. CreateClient prefers
		''' AccessTokenProvider when it is present.
		''' </summary>
		Private ReadOnly Token As String = String.Empty
		Private ReadOnly AccessTokenProvider As GetAccessTokenDelegate = Nothing

		' This constructor is called (indiirectly) via Create()
		Private Sub New(pToken As String)
			Me.Token = pToken
		End Sub

		' This constructor is called (indiirectly) via CreateFromRefreshToken
		Private Sub New(pAccessTokenProvider As GetAccessTokenDelegate)
			Me.AccessTokenProvider = pAccessTokenProvider
		End Sub


		''' <summary>
		''' Creates an MsGraphConnector that uses Client Access in a daemon-type scenario
		''' </summary>
		''' <param name="pTenantId"></param>
		''' <param name="pClientId"></param>
		''' <param name="pClientSecret"></param>
		''' <returns></returns>
		Friend Shared Function Create(pTenantId As String, pClientId As String, pClientSecret As String) As MsGraphConnector

			' Client-credential (daemon) flow. The token acquired here is stored once and sent
			' with every request; nothing renews it.
			Dim tBuild = ConfidentialClientApplicationBuilder.Create(pClientId).WithTenantId(pTenantId)

			' This is for a client credential element
			tBuild.WithClientSecret(pClientSecret)

			' Build the confidential application
			Dim tApp = tBuild.Build()

			' Configure the scopes
			Dim tScopes = New String() {"https://graph.microsoft.com/.default"}

			' Get the token
			Dim tResult = tApp.AcquireTokenForClient(tScopes).ExecuteAsync().Await

			Return New MsGraphConnector(tResult.AccessToken)
		End Function


		''' <summary>
		''' Creates an MsGraphConnector object that operates based on the use of an OAuth Refresh Token. It will
		'''   automatically fetch access tokens to keep your app togging.
		''' </summary>
		''' <param name="pTenantId"></param>
		''' <param name="pClientId"></param>
		''' <param name="pClientSecret"></param>
		''' <param name="pRefreshToken"></param>
		''' <returns></returns>
		Friend Shared Function CreateFromRefreshToken(pTenantId As String, pClientId As String, pClientSecret As String,
																									pRefreshToken As String, pUpdateRefreshToken As Action(Of String)) As MsGraphConnector

			' Both are captured by the lambda below, so the cached access token and its expiry
			' persist between calls to the provider.
			Dim tAccessToken As String = String.Empty
			Dim tExpirationDate As DateTime = Date.MinValue
			Dim tClient = New HttpClient()

			' Define a local (private) delegate that returns a valid access token on request. It will request a new
			'  access token only when the current one expires.
			Dim tTokenFromRefresh = Function() As String

				Dim tResponseData As JsonObject = Nothing
				Dim tFormValues = New Dictionary(Of String, String)()

				' Configure the scopes
				Dim tScopes = New String() {"Sites.ReadWrite.All", "Files.ReadWrite.All"}

				Dim tRefreshToken As String = String.Empty

				' Reuse the cached token until its expiry time. The first call always requests a
				' token because tAccessToken starts empty.
				If tAccessToken <> String.Empty And DateTime.Now < tExpirationDate Then
					Return tAccessToken
				End If

				' OAuth 2.0 refresh_token grant against the tenant's v2.0 token endpoint, asking
				' for the SharePoint site and file scopes.
				tFormValues("client_id") = pClientId
				tFormValues("client_secret") = pClientSecret
				tFormValues("grant_type") = "refresh_token"
				tFormValues("refresh_token") = pRefreshToken
				tFormValues("scope") = String.Join(" ", tScopes)

				Dim tRequestToken = tClient.PostAsync($"https://login.microsoftonline.com/{pTenantId}/oauth2/v2.0/token", New FormUrlEncodedContent(tFormValues))

				' Blocks the calling thread until the HTTP call completes.
				tRequestToken.Wait()

				Dim tResponse = tRequestToken.Result

				Dim tResponseStringOp = tResponse.Content.ReadAsStringAsync()

				tResponseStringOp.Wait()

				tResponse.Dispose()

				' Any non-200 reply throws with the raw response body as the message, so the token
				' endpoint's error JSON reaches the caller.
				If tResponse.StatusCode <> System.Net.HttpStatusCode.OK Then
					Throw New Exception(tResponseStringOp.Result)
				End If

				tResponseData = CType(JsonNode.Parse(tResponseStringOp.Result), JsonObject)

				tAccessToken = CStr(tResponseData("access_token"))

				tRefreshToken = CStr(tResponseData("refresh_token"))

				' A response without refresh_token only logs a warning; the new access token is
				' still cached and returned.
				If String.IsNullOrEmpty(tRefreshToken) = True Then

					LogWriter.WriteWarning("No updated refresh_token returned during access token request")

				Else ' Refresh token has been updated, notify the caller
					pRefreshToken = tRefreshToken
					pUpdateRefreshToken(tRefreshToken)
				End If


				' expires_in is in seconds. For example, 3599 sets the expiry just under an hour
				' after DateTime.Now.
				Dim tExpirationDuration = Double.Parse(tResponseData("expires_in").ToString())

				tExpirationDate = DateTime.Now.AddSeconds(tExpirationDuration)

				tResponseStringOp = Nothing

				Return tAccessToken

			End Function

			Return New MsGraphConnector(tTokenFromRefresh)

		End Function


		Private Function CreateClient() As GraphServiceClient
			Dim tAuthProvider As IAuthenticationProvider

			' Runs for every Graph request. A refresh-based connector therefore renews an expired
			' token before the call without the caller doing anything.
			tAuthProvider = New DelegateAuthenticationProvider(Function(pRequest)

																													 Dim tTokenString = String.Empty

																													 If Me.AccessTokenProvider Is Nothing = False Then
																														 tTokenString = Me.AccessTokenProvider.Invoke()
																													 Else
																														 tTokenString = Me.Token
																													 End If

																													 pRequest.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("bearer", tTokenString)

																													 Return Task.CompletedTask

																												 End Function)

			Return New GraphServiceClient(tAuthProvider, Nothing)
		End Function



		''' <summary>
		''' Returns information about sites in the tenant. You can supply pFilter to restrict the response to sites that match pFilter.
		''' </summary>
		''' <param name="pFilter"></param>
		''' <returns></returns>
		Friend Function GetSites(Optional pFilter As String = "*") As IEnumerable(Of MsGraphSite)
			' Documentation: https://learn.microsoft.com/en-us/graph/search-query-parameter?tabs=http

			' This method returns an array of sites
			' Request example: pClient.Sites.Request().Search("TestSite1").Select("siteCollection,id,name").
			' https://learn.microsoft.com/en-us/graph/search-query-parameter?tabs=http

			If String.IsNullOrWhiteSpace(pFilter) = True Then
				' A blank or Nothing filter becomes the wildcard, so GetSites() and GetSites("")
				' both search all sites.
				pFilter = "*"
			End If

			Dim tSites = New List(Of Site)()

			Dim tReturnSites = New List(Of MsGraphSite)()

			Dim tPage As IGraphServiceSitesCollectionPage = Nothing

			Dim tSitesRequest = Me.CreateClient().Sites.Request()

			' The filter is sent as the search query option. Only siteCollection, id and name are
			' requested, so only those Site properties are fetched.
			tSitesRequest.QueryOptions.Add(New QueryOption("search", pFilter))

			tPage = tSitesRequest.Select("siteCollection,id,name").GetAsync().Await()

			tSites.AddRange(tPage.CurrentPage)

			' Follow NextPageRequest until Graph reports no further page, so the result holds
			' every match and not just the first page.
			Do While tPage.NextPageRequest Is Nothing = False

				tPage = tPage.NextPageRequest.GetAsync().Await()

				tSites.AddRange(tPage.CurrentPage)

			Loop


			For Each tSite In tSites

				tReturnSites.Add(MsGraphSite.FromSite(tSite))

			Next

			' Returned as a read-only view so callers cannot change the list.
			Return tReturnSites.AsReadOnly

		End Function


		''' <summary>
		''' Upload a file to a designated SharePoint site 
		''' </summary>
		''' <param name="pSiteId"></param>
		''' <param name="pDocumentLibrary">The name of the document library in the SharePoint site</param>
		''' <param name="pRemotePath">Site relative path of file in the doc library (e.g. Files\MyFiles\Document1.docx</param>
		''' <param name="pContent">Binary content of file</param>
		Friend Sub UploadToSite(pSiteId As String, pDocumentLibrary As String, pRemotePath As String, pContent() As Byte)

			Dim tChunkSize As Integer = Integer.MinValue

			Dim tSession As UploadSession = Nothing

			'	See examples at https://learn.microsoft.com/en-us/onedrive/developer/rest-api/api/driveitem_uploadcreatesession?view=odsp-graph-online#create-an-upload-session

			Dim tRequestBuilder As ISiteRequestBuilder = Nothing

			' make the chunks 5mb
			tChunkSize = 5 * 1024 * 1024

			' https://learn.microsoft.com/en-us/graph/api/site-post?view=graph-rest-1.0&tabs=http#code-try-2

			Dim tSiteParts = pSiteId.Split(",")

			' A Graph site id has three comma-separated parts: hostname, site collection id and
			' site id. Anything else is rejected before any request is made. pSiteId must not be
			' Nothing, since Split is called on it.
			If tSiteParts.Length <> 3 Then
				Throw New Exception($"Expecting an ID in the format: {{hostname}},{{siteCollectionId}},{{siteId}}")
			End If

			tRequestBuilder = Me.CreateClient().Sites(pSiteId)

			' No library name means the site's default drive.
			If String.IsNullOrEmpty(pDocumentLibrary) = True Then

				' To open a file in the root of the site root drive, you can long use https://graph.microsoft.com/v1.0/drive/root:/{item-path} in Graph Explorer

				tSession = tRequestBuilder.Drive.Root.ItemWithPath(pRemotePath).CreateUploadSession().Request().PostAsync().Await

			Else ' We need to get a DriveId

				' https://learn.microsoft.com/en-us/graph/api/drive-get?view=graph-rest-1.0&tabs=http
				' "get drive by path"
				Dim tDriveList = tRequestBuilder.Drives.Request().GetAsync().Await()

				' Library names are matched exactly and case-sensitively. Zero matches and several
				' matches both throw.
				Dim tDrives = tDriveList.Where(Function(pDoc) pDoc.Name = pDocumentLibrary)

				If tDrives.Count <> 1 Then
					Throw New Exception($"Found {tDrives.Count} document libraries with name '{pDocumentLibrary}' but expected one.")
				End If

				tSession = tRequestBuilder.Drives(tDrives.Single.Id).Root.ItemWithPath(pRemotePath).CreateUploadSession().Request().PostAsync().Await()

			End If

			' The whole file is already in memory. LargeFileUploadTask sends it in 5 MB slices;
			' for example, a 12 MB file goes as 5, 5 and 2 MB.
			Using tStream As New MemoryStream(pContent)

				Dim tLargeTask As New LargeFileUploadTask(Of DriveItem)(tSession, tStream, tChunkSize)

				Dim tUploadResult = tLargeTask.UploadAsync().Await()

				' A failed upload surfaces only as this generic message; no detail from the result
				' is included.
				If tUploadResult.UploadSucceeded = False Then
					Throw New Exception($"An unknown exception occurred when uploading content to the site.")
				End If

			End Using

		End Sub


		' Human-readable definitions
		' https://learn.microsoft.com/en-us/graph/permissions-reference

		' Here is the detailed discussion of the permission scopes
		' https://learn.microsoft.com/en-us/dotnet/api/microsoft.graph.serviceprincipaloauth2permissiongrant?view=msgraph-dotnet-stable#properties

		' Here are all of the application permissions including descriptions, by item, and shows Sites.ReadWrite.All
		' https://learn.microsoft.com/en-us/graph/permissions-reference#application-permissions-1

		' https://learn.microsoft.com/en-us/graph/api/resources/site?view=graph-rest-1.0
		' https://learn.microsoft.com/en-us/dotnet/api/microsoft.graph.searchquery?view=msgraph-dotnet-stable   <-- Shows a dotnet example
		' https://stackoverflow.com/questions/50786825/vb-net-oauth-with-microsoft-azure-3/53379097#53379097  <-- Shows audience "common" for personal domain; can adopt for our purposes?
		' https://www.c-sharpcorner.com/article/connect-microsoft-graph-api-with-asp-net-mvc-web-application-using-azure-ad/

		Public Delegate Function GetAccessTokenDelegate() As String


	End Class
End Namespace
