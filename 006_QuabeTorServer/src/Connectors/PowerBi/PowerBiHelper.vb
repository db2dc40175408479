' Lists Power BI workspaces and their datasets with app-only credentials. The constructor stores
' the tenant, client id and secret, and ListWorkspaces uses them to get a client-credential token
' for the Power BI scope. It then calls the groups endpoint once and the datasets endpoint once
' per workspace, all with the same bearer header, and blocks on every call with .Result.
Imports Microsoft.Identity.Client

Imports System.Net

Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers

Namespace Connectors.PowerBi
	Public Class PowerBiHelper

		Private _TenantId As String = String.Empty
		Private ReadOnly Property TenantId As String
			Get
				Return Me._TenantId
			End Get
		End Property

		Private _ClientId As String = String.Empty
		Private ReadOnly Property ClientId As String
			Get
				Return Me._ClientId
			End Get
		End Property

		Private _ClientSecret As String = String.Empty
		Private ReadOnly Property ClientSecret As String
			Get
				Return Me._ClientSecret
			End Get
		End Property

		''' <summary>
		''' The ".default" suffix asks for all application permissions already granted to this
		''' client in the tenant.
		''' </summary>
		Private _Scope As String = "https://analysis.windows.net/powerbi/api/.default"
		Private ReadOnly Property Scope As String
			Get
				Return Me._Scope
			End Get
		End Property

		Public Sub New(pTenantId As String, pClientId As String, pClientSecret As String)
			Me._TenantId = pTenantId
			Me._ClientId = pClientId
			Me._ClientSecret = pClientSecret
		End Sub


		''' <summary>
		''' This is a sample of how to use the PowerBI API through direct API calls.
		''' 
		''' https://powerbi.microsoft.com/en-us/blog/accessing-the-power-bi-admin-api-for-tenant-introspection/#tenancy
		''' 
		''' </summary>
		''' <returns></returns>
		Public Function ListWorkspaces() As List(Of PowerBiWorkspace)

			Dim tReturn As New List(Of PowerBiWorkspace)

			Dim tAuthority = $"https://login.microsoftonline.com/{Me.TenantId}"

			' Set up a token, using an App Secret
			Dim tApp = ConfidentialClientApplicationBuilder.Create(Me.ClientId).WithClientSecret(Me.ClientSecret)

			' The authority is the tenant-specific login URL, so the token is issued by that
			' tenant; True asks MSAL to validate it.
			tApp.WithAuthority(New Uri(tAuthority), True)

			' Build the app
			Dim tConfidentialClientApplication = tApp.Build()

			' This only builds the request; the token is fetched when ExecuteAsync runs below.
			Dim tAuthToken = tConfidentialClientApplication.AcquireTokenForClient(New String() {Me.Scope})

			' Get the (string) JWT auth token from the auth result object
			Dim tJwtAuthToken = tAuthToken.ExecuteAsync().Result.AccessToken

			' Note: IDisposable Objects

			' Use the token to create an authenticated HttpClient
			Using tHttpClient As New HttpClient()

				' The header is set once on the client, so the groups call and every datasets call
				' in the loop send the same token.
				tHttpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", tJwtAuthToken)

				Dim tWorkspaceResponse = tHttpClient.GetAsync("https://api.powerbi.com/v1.0/myorg/groups").Result
				' A non-success status throws here, and no list is returned.
				tWorkspaceResponse.EnsureSuccessStatusCode()

				Dim tWorkspaceResult = tWorkspaceResponse.Content.ReadAsStringAsync().Result

				Dim tWorkspaceRoot As JObject = JObject.Parse(tWorkspaceResult)

				Dim tWorkspaces As JToken = tWorkspaceRoot("value")

				For Each tWorkspace In tWorkspaces

					Dim tWorkspaceObject As New PowerBiWorkspace

					' The object is added before its fields are set; it is a reference, so the
					' later assignments show up in the list.
					tReturn.Add(tWorkspaceObject)

					tWorkspaceObject.Name = tWorkspace("name")
					tWorkspaceObject.Id = tWorkspace("id")
					tWorkspaceObject.IsOnDedicatedCapacity = tWorkspace("isOnDedicatedCapacity")
					tWorkspaceObject.CapacityId = tWorkspace("capacityId")
					tWorkspaceObject.DefaultDatasetStorageFormat = tWorkspace("defaultDatasetStorageFormat")
					tWorkspaceObject.IsReadOnly = tWorkspace("isReadOnly")
					tWorkspaceObject.Type = tWorkspace("type")

					' This call needs the Id assigned just above, so three workspaces cost four
					' requests in total.
					Dim tDatasetResponse = tHttpClient.GetAsync($"https://api.powerbi.com/v1.0/myorg/groups/{tWorkspaceObject.Id}/datasets").Result
					tDatasetResponse.EnsureSuccessStatusCode()
					Dim tDatasetResult = tDatasetResponse.Content.ReadAsStringAsync().Result

					Dim tDatasetRoot = JObject.Parse(tDatasetResult)

					Dim tDatasets = tDatasetRoot("value")

					For Each tDataset In tDatasets

						' Only id, configuredBy and name are kept from each dataset entry.
						Dim tDatasetObject As New PowerBiDataset With {.Id = tDataset("id"), .ConfiguredBy = tDataset("configuredBy"), .Name = tDataset("name")}

						tWorkspaceObject.Datasets.Add(tDatasetObject)

					Next

				Next

			End Using

			Return tReturn

		End Function


	End Class
End Namespace
