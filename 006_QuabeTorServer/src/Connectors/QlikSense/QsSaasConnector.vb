' Connects to a Qlik Sense SaaS tenant: it lists apps with their space names through the REST API,
' builds browser URL templates, and opens JSON-RPC web socket connections to the engine. Requests
' use the API key as bearer token unless an identity and a PEM private key are set; then every
' BuildEffectiveJwt call looks the user up over REST and signs a fresh RS256 JWT. In JWT mode the
' first engine connection posts the token to /login/jwt-session, and the cookies and CSRF token it
' returns are kept on the instance for later connections and for CreateAppWebBrowser.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports JWT
Imports Org.BouncyCastle.OpenSsl
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Rpc
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense
	Friend Class QsSaasConnector
		Inherits QsConnector

		Private _TenantUrl As String = String.Empty

		Friend ReadOnly Property TenantUrl As String
			Get
				Return _TenantUrl
			End Get
		End Property

		Private _ApiKey As String = String.Empty

		Friend ReadOnly Property ApiKey As String
			Get
				Return _ApiKey
			End Get
		End Property

		''' <summary>
		''' Stays empty until a JWT login has succeeded; a non-empty value marks the login as done,
		''' and nothing here resets it.
		''' </summary>
		Private Property CsrfToken As String = String.Empty

		''' <summary>
		''' Cookies returned by the JWT login, added to every later engine connection and copied
		''' into each app browser.
		''' </summary>
		Private Property AuthenticationCookies As JsonRpcCookie() = {}

		Private _Identity As UserIdentity = Nothing

		Private ReadOnly Property Identity As UserIdentity
			Get
				Return _Identity
			End Get
		End Property

		Private _JwtKeyId As String = String.Empty

		Private ReadOnly Property JwtKeyId As String
			Get
				Return _JwtKeyId
			End Get
		End Property

		Private _JwtIssuer As String = String.Empty

		Private ReadOnly Property JwtIssuer As String
			Get
				Return _JwtIssuer
			End Get
		End Property

		Private _JwtPrivateKeyPem As String = String.Empty

		Private ReadOnly Property JwtPrivateKeyPem As String
			Get
				Return _JwtPrivateKeyPem
			End Get
		End Property

		''' <summary>
		''' pTenantUrl must not be Nothing and is expected to start with "https", because the engine
		''' URIs replace its first five characters with "wss". Only one trailing "/" is trimmed, so
		''' paths appended later such as "/app" don't produce a double slash.
		''' </summary>
		Friend Sub New(pTenantUrl As String, pApiKey As String, pIdentity As UserIdentity, pJwtKeyId As String, pJwtIssuer As String, pJwtPrivateKeyPem As String)
			MyBase.New()
			_TenantUrl = If(pTenantUrl.EndsWith("/"), pTenantUrl.Substring(0, pTenantUrl.Length - 1), pTenantUrl)
			_ApiKey = pApiKey
			_Identity = pIdentity
			_JwtKeyId = pJwtKeyId
			_JwtIssuer = pJwtIssuer
			_JwtPrivateKeyPem = pJwtPrivateKeyPem
		End Sub

		''' <summary>
		''' Resolves a subject to (name, e-mail, groups) in two REST calls: a filtered user search
		''' that must match exactly one user, then a fetch of that user's full record for its group
		''' memberships.
		''' </summary>
		Private Function GetUserData(pSubject As String) As Tuple(Of String, String, String())
			Dim aUserIdJson As JsonObject = Nothing
			Dim aUserId As String = String.Empty
			Dim aUserName As String = String.Empty
			Dim aUserEMailAddress As String = String.Empty
			Dim aGroups As New List(Of String)

			Using aHttpClient As New HttpClient()
				aHttpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", ApiKey)
				' The subject becomes a quoted JSON string literal inside the filter expression,
				' and the whole expression is URL-encoded, so quotes or backslashes in a subject
				' can't break the filter.
				Dim aHttpResponseMessage As HttpResponseMessage = aHttpClient.GetAsync($"https://{New Uri(TenantUrl).Host}/api/v1/users?filter=" & System.Net.WebUtility.UrlEncode($"subject eq {JsonSupporter.GetStringLiteral(pSubject)}")).Await()
				If aHttpResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
					Throw New Exception($"The Qlik SaaS instance returned HTTP status '{aHttpResponseMessage.StatusCode.ToString()}'.")
				End If
				aUserIdJson = JsonObject.FromJsonString(aHttpResponseMessage.Content.ReadAsStringAsync().Await())
				Dim aData As JsonArray = aUserIdJson.GetArray("data", New JsonArray())
				If aData.Count <> 1 Then
					Throw New Exception($"Qlik Saas has returned zero or more than one users for subject '{pSubject}'.")
				End If
				aUserId = aData(0).GetString("id", "")
				aUserName = aData(0).GetString("name", "")
				aUserEMailAddress = aData(0).GetString("email", "")
			End Using

			Using aHttpClient As New HttpClient()
				aHttpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", ApiKey)
				Dim aHttpResponseMessage As HttpResponseMessage = aHttpClient.GetAsync($"https://{New Uri(TenantUrl).Host}/api/v1/users/{aUserId}").Await()
				If aHttpResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
					Throw New Exception($"The Qlik SaaS instance returned HTTP status '{aHttpResponseMessage.StatusCode.ToString()}'.")
				End If
				aUserIdJson = JsonObject.FromJsonString(aHttpResponseMessage.Content.ReadAsStringAsync().Await())
				' Plain "groups" entries are taken as they are; only the "assignedGroups" names
				' below are checked against entries already collected.
				For Each aGroup As JsonNode In aUserIdJson.GetArray("groups", New JsonArray())
					aGroups.Add(aGroup.GetString())
				Next
				For Each aGroup As JsonObject In aUserIdJson.GetArray("assignedGroups", New JsonArray())
					' The tenant-wide "com.qlik.Everyone" group is left out, and names already
					' taken from "groups" are not added twice.
					If Not aGroup.GetString("name", "") = "com.qlik.Everyone" AndAlso Not aGroups.Contains(aGroup.GetString("name", "")) Then
						aGroups.Add(aGroup.GetString("name", ""))
					End If
				Next
			End Using


			Return New Tuple(Of String, String, String())(aUserName, aUserEMailAddress, aGroups.ToArray())
		End Function

		''' <summary>
		''' Uses the same filter pattern as GetUserData but matches on e-mail; it throws unless
		''' exactly one user matches and returns "" if that record has no subject.
		''' </summary>
		Friend Function GetUserSubjectByEMailAddress(pEMailAddress As String) As String
			Using aHttpClient As New HttpClient()
				aHttpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", ApiKey)
				Dim aHttpResponseMessage As HttpResponseMessage = aHttpClient.GetAsync($"https://{New Uri(TenantUrl).Host}/api/v1/users?filter=" & System.Net.WebUtility.UrlEncode($"email eq {JsonSupporter.GetStringLiteral(pEMailAddress)}")).Await()
				If aHttpResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
					Throw New Exception($"The Qlik SaaS instance returned HTTP status '{aHttpResponseMessage.StatusCode.ToString()}'.")
				End If
				Dim aUserIdJson = JsonObject.FromJsonString(aHttpResponseMessage.Content.ReadAsStringAsync().Await())
				Dim aData As JsonArray = aUserIdJson.GetArray("data", New JsonArray())
				If aData.Count <> 1 Then
					Throw New Exception($"Qlik Saas has returned zero or more than one users for e-mail address '{pEMailAddress}'.")
				End If
				Return aData(0).GetString("subject", "")
			End Using
		End Function

		''' <summary>
		''' Makes two paged passes, 100 items per page, each following links/next/href until it is
		''' empty: first it builds a space id to name map, then it lists every app item and labels
		''' it with its space name.
		''' </summary>
		Friend Overrides Function GetAppIdentifiers() As IEnumerable(Of QsAppIdentifier)
			Dim aNextUrl As String = String.Empty
			Dim aBaseUrl As String = String.Empty
			Dim aResponseJson As JsonObject = Nothing
			Dim aAppIds As New List(Of QsAppIdentifier)
			Dim aSpaceNames As New Dictionary(Of String, String)
			aBaseUrl = $"https://{New Uri(TenantUrl).Host}/api/v1"
			' Seeding the empty key means apps without a spaceId get an empty space name, not
			' "spaceId-".
			aSpaceNames.Add(String.Empty, String.Empty)
			Using aHttpClient As New HttpClient()
				aHttpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", ApiKey)
				aNextUrl = $"{aBaseUrl}/spaces?limit=100"
				Do
					Dim aHttpResponseMessage As HttpResponseMessage = aHttpClient.GetAsync(aNextUrl).Await()
					If aHttpResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
						Throw New Exception($"The Qlik SaaS instance returned HTTP status '{aHttpResponseMessage.StatusCode.ToString()}'.")
					End If
					aResponseJson = JsonObject.FromJsonString(aHttpResponseMessage.Content.ReadAsStringAsync().Await())
					For Each aItem In aResponseJson.GetArray("data", Nothing)
						aSpaceNames.Add(aItem.GetString("id", ""), aItem.GetString("name", ""))
					Next
					aNextUrl = aResponseJson.GetString("links/next/href", "")
				Loop While aNextUrl <> String.Empty
				aNextUrl = $"{aBaseUrl}/items?resourceType=app&limit=100"
				Do
					Dim aHttpResponseMessage As HttpResponseMessage = aHttpClient.GetAsync(aNextUrl).Await()
					If aHttpResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
						Throw New Exception($"The Qlik SaaS instance returned HTTP status '{aHttpResponseMessage.StatusCode.ToString()}'.")
					End If
					aResponseJson = JsonObject.FromJsonString(aHttpResponseMessage.Content.ReadAsStringAsync().Await())
					For Each aItem In aResponseJson.GetArray("data", Nothing)
						Dim aSpaceId As String = aItem.GetString("spaceId", "")
						' Space name precedence: a name from the map wins, then the literal
						' "Personal", then a fallback. Example: spaceId "abc" missing from the map
						' gives "spaceId-abc", and "" gives "" through the seeded entry.
						Dim aSpaceName As String = $"spaceId-{aSpaceId}"
						If aSpaceId = "Personal" Then
							aSpaceName = "Personal"
						End If
						If aSpaceNames.ContainsKey(aSpaceId) Then
							aSpaceName = aSpaceNames(aSpaceId)
						End If
						aAppIds.Add(New QsAppIdentifier(aItem.GetString("resourceId", ""), aItem.GetString("name", ""), aSpaceName))
					Next
					aNextUrl = aResponseJson.GetString("links/next/href", "")
				Loop While aNextUrl <> String.Empty
			End Using
			Return aAppIds.AsReadOnly()
		End Function

		Friend Overrides Function GetAppSettings(pAppId As String) As QsAppSettings
			' Returns URL templates whose %%AppId%%, %%SheetId%% and %%VisualizationId%%
			' placeholders are filled in elsewhere; the sheet URL opens the analysis view, the two
			' single-object URLs turn off interaction and selections.
			Return New QsAppSettings(pAppId, TenantUrl & "/sense/app/%%AppId%%/sheet/%%SheetId%%/state/analysis", TenantUrl & "/single/?appid=%%AppId%%&sheet=%%VisualizationId%%&opt=nointeraction,noselections", TenantUrl & "/single/?appid=%%AppId%%&obj=%%VisualizationId%%&opt=nointeraction,noselections")
		End Function

		''' <summary>
		''' Opens a web socket connection to the tenant's engine without an app.
		''' </summary>
		Protected Overrides Function EstablishRpcConnection() As JsonRpcConnection
			Return EstablishRpcConnection(New Uri("wss" & TenantUrl.Substring(5) & "/app"), {}, {})
		End Function

		''' <summary>
		'''    Establishes a separate web socket connection to the Qlik engine associated with App <paramref name="pAppId"/>.
		''' </summary>
		''' <returns></returns>
		Friend Overrides Function EstablishRpcConnection(pAppId As String, ByRef pEngineSessionId As String) As JsonRpcConnection
			' A new session id is made for each connection and returned through ByRef, so the
			' caller can hand it to CreateAppWebBrowser and send the same X-Qlik-Session header
			' there.
			pEngineSessionId = "quabetor_" & Guid.NewGuid.ToString()
			Return EstablishRpcConnection(New Uri("wss" & TenantUrl.Substring(5) & "/app/" & pAppId), {}, {New JsonRpcHeader("X-Qlik-Session", pEngineSessionId)})
		End Function

		''' <summary>
		''' Adds tenant authentication to the connection: the bearer token on every call, plus, in
		''' JWT mode, the login cookies and CSRF header; it then checks the engine's first message
		''' before handing the connection back.
		''' </summary>
		Protected Overrides Function EstablishRpcConnection(pUri As Uri, pCookies() As JsonRpcCookie, pHeaders() As JsonRpcHeader) As JsonRpcConnection
			Dim aHeaders As New List(Of JsonRpcHeader)
			Dim aCookies As New List(Of JsonRpcCookie)
			Dim aResponseUrl As String = String.Empty
			Dim aResponse As HttpResponseMessage = Nothing
			Dim aDetails As String = String.Empty
			' The effective token differs from the API key only in JWT mode. Each
			' BuildEffectiveJwt call here repeats the user lookups and signs a new token.
			If BuildEffectiveJwt() <> ApiKey Then
				' The login runs once per connector instance; later connections reuse the stored
				' token and cookies.
				If CsrfToken = String.Empty Then
					Using aHttpClientHandler As New HttpClientHandler
						aHttpClientHandler.CookieContainer = New Net.CookieContainer()
						Using aHttpClient As New HttpClient(aHttpClientHandler)
							aHttpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", BuildEffectiveJwt())
							aResponseUrl = $"https://{pUri.Host}/login/jwt-session"
							aResponse = aHttpClient.PostAsync(aResponseUrl, New StringContent(String.Empty)).Await()
							If Not aResponse.IsSuccessStatusCode Then
								aDetails = aResponse.Content.ReadAsStringAsync.Await()
								Throw New Exception($"Error establishing RPC connection to '{aResponseUrl}'. HTTP response code was '{aResponse.StatusCode}/{CInt(aResponse.StatusCode)}'. Response body was '{aDetails}'")
							Else
								' Every cookie set for the host is kept; "_csrfToken" is also
								' copied out because the engine expects it as the qlik-csrf-token
								' header.
								For Each aCookie In aHttpClientHandler.CookieContainer.GetCookies(New Uri($"https://{pUri.Host}"))
									If aCookie.Name = "_csrfToken" Then
										CsrfToken = aCookie.Value
									End If
									aCookies.Add(New JsonRpcCookie(aCookie.Name, aCookie.Value))
								Next
								AuthenticationCookies = aCookies.ToArray()
								' Clearing the list keeps the login cookies from being added
								' twice, since AuthenticationCookies are appended again below.
								aCookies.Clear()
							End If
						End Using
					End Using
				End If
				aHeaders.Add(New JsonRpcHeader("qlik-csrf-token", CsrfToken))
			End If
			' Caller-supplied headers and cookies come after the authentication entries.
			aHeaders.Add(New JsonRpcHeader("Authorization", $"Bearer {BuildEffectiveJwt()}"))
			aHeaders.AddRange(pHeaders)
			aCookies.AddRange(AuthenticationCookies)
			aCookies.AddRange(pCookies)
			Dim aNewJsonRpcConnection As New JsonRpcConnection(pUri, aCookies.ToArray(), aHeaders.ToArray())
			Try
				' The engine's first message has to arrive within 30 seconds and be "OnConnected";
				' the attempt is counted as failed or successful in the monitoring metrics.
				Dim aOnConnectedMessage As JsonRpcRequest = aNewJsonRpcConnection.Receive(TimeSpan.FromSeconds(30), "Unknown", -1, True).AsRequest()
				If aOnConnectedMessage.Method <> "OnConnected" Then
					Monitoring.Instance.IncrementQsWsConnectionAttempt(0, False)
					Throw New Exception($"JSON RPC request method 'OnConnected' was expected, but '{aOnConnectedMessage.Method}' has been received.")
				Else
					Monitoring.Instance.IncrementQsWsConnectionAttempt(0, True)
					Return aNewJsonRpcConnection
				End If
			Catch
				' On any failure, including a timeout or an unexpected method, the half-open
				' socket is disposed before the exception is rethrown.
				aNewJsonRpcConnection.Dispose()
				Throw
			End Try
		End Function

		Private Function BuildEffectiveJwt() As String
			If Identity IsNot Nothing AndAlso JwtPrivateKeyPem <> String.Empty Then
				Dim aGroups = GetUserData(Identity.UserDirectory & If(Identity.UserDirectory = String.Empty, String.Empty, "\") & Identity.UserId)
				Return GenerateJwtToken(Identity.UserDirectory & If(Identity.UserDirectory = String.Empty, String.Empty, "\") & Identity.UserId, aGroups.Item1, aGroups.Item2, aGroups.Item3, JwtKeyId, JwtIssuer, JwtPrivateKeyPem)
			End If
			Return ApiKey
		End Function

		Protected Overrides Function CreateAppWebBrowser(pEngineSessionId As String) As WebBrowser
			Dim aAppWebBrowser = WebBrowser.CreateInstance()
			' The headers come from a callback, so each browser request gets a freshly signed JWT;
			' the CSRF header is sent only after a JWT login has stored a token.
			aAppWebBrowser.HeaderProvider = Function()
												Dim aHeaders As New List(Of WebBrowserHttpHeader)
												aHeaders.Add(New WebBrowserHttpHeader("Authorization", $"Bearer {BuildEffectiveJwt()}"))
												aHeaders.Add(New WebBrowserHttpHeader("X-Qlik-Session", pEngineSessionId))
												If CsrfToken <> String.Empty Then
													aHeaders.Add(New WebBrowserHttpHeader("qlik-csrf-token", CsrfToken))
												End If
												Return aHeaders
											End Function
			' Cookies are copied once, when the browser is created, so a login that happens later
			' does not reach this browser.
			For Each aCookie In AuthenticationCookies
				aAppWebBrowser.SetCookie(New WebBrowserCookie(TenantUrl, aCookie.Name, aCookie.Value))
			Next
			Return aAppWebBrowser
		End Function

		''' <summary>
		''' Signs an RS256 JWT for the Qlik login/jwt-session audience, carrying the user's name and
		''' groups and a "kid" header naming the tenant's registered key.
		''' </summary>
		Private Shared Function GenerateJwtToken(pSubject As String, pName As String, pEMailAddress As String, pGroups As String(), pKeyId As String, pIssuer As String, pPrivateKey As String) As String
			Dim aPrivateKeyClear() As Byte = Nothing
			Dim aPayload As New Dictionary(Of String, Object)
			Dim aExtraHeaders As New Dictionary(Of String, Object)
			Dim aPrivateKeyObject As Object = Nothing
			Dim aCryptoProvider As New System.Security.Cryptography.RSACryptoServiceProvider()
			aPrivateKeyClear = System.Text.Encoding.ASCII.GetBytes(pPrivateKey)
			aPayload.Add("jti", Guid.NewGuid().ToString())
			aPayload.Add("iat", DateTimeOffset.UtcNow.ToUnixTimeSeconds())
			aPayload.Add("sub", pSubject)
			aPayload.Add("subType", "user")
			aPayload.Add("iss", pIssuer)
			aPayload.Add("aud", "qlik.api/login/jwt-session")
			aPayload.Add("name", pName)
			aPayload.Add("groups", pGroups)
			' The email and email_verified claims are added only when an address is known.
			If pEMailAddress <> String.Empty Then
				aPayload.Add("email", pEMailAddress)
				aPayload.Add("email_verified", True)
			End If
			' The token is valid from now (nbf equals iat) until 55 minutes later.
			aPayload.Add("exp", DateTimeOffset.UtcNow.AddMinutes(55).ToUnixTimeSeconds())
			aPayload.Add("nbf", DateTimeOffset.UtcNow.ToUnixTimeSeconds())
			aExtraHeaders.Add("kid", pKeyId)
			' The PEM text is read with BouncyCastle's PemReader and turned into .NET
			' RSAParameters for the crypto provider.
			Using aStream = New System.IO.MemoryStream(aPrivateKeyClear)
				Using aStreamReader As New System.IO.StreamReader(aStream)
					Dim aPemReader As New PemReader(aStreamReader)
					aPrivateKeyObject = Org.BouncyCastle.Security.DotNetUtilities.ToRSAParameters(aPemReader.ReadObject())
				End Using
			End Using
			Try
				aCryptoProvider.ImportParameters(If(aPrivateKeyObject Is Nothing, Nothing, CType(aPrivateKeyObject, System.Security.Cryptography.RSAParameters)))
				' The provider holding the imported key serves as both signer and verifier for
				' RS256; the Finally block disposes it once the token has been encoded.
				Return New JWT.JwtEncoder(New Algorithms.RS256Algorithm(aCryptoProvider, aCryptoProvider), New Serializers.JsonNetSerializer, New JwtBase64UrlEncoder).Encode(aExtraHeaders, aPayload, aPrivateKeyClear)
			Finally
				aCryptoProvider.Dispose()
			End Try
		End Function

	End Class

End Namespace
