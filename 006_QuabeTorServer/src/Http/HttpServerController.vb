' Serves every path and verb through one action. The first folder of the path picks an endpoint
' configuration, and that endpoint's authentication method finds or refuses the user. The user is
' then checked for authorization. Query, form and body values become parameters of an HttpRequest,
' the endpoint's service answers it, and the service's HttpResponse becomes a HttpResponseMessage.
' Only the service's response and the response to an unexpected exception receive the default
' security headers; responses returned earlier in ProcessRequest leave without them.
Imports System.Net
Imports System.Net.Http
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Xml
Imports QuabeTor.Server.Ui.Modules
Imports QuabeTor.Server.Shutdown.ShutdownManager
Imports System.Web.Http.Controllers
Imports QuabeTor.Server.FeatureFlags

Namespace Http
Public Class HttpServerController
    Inherits ApiController

    Friend Enum HttpRequestContentType As Byte
        FormData = 0
        StringData = 1
    End Enum

    ''' <summary>
    ''' Reads the body synchronously by waiting on the async read. A form body becomes a
    ''' NameValueCollection and any other body becomes one string.
    ''' </summary>
    Private Class HttpRequestContent

        Friend ReadOnly Property Type As HttpRequestContentType = HttpRequestContentType.StringData

        Friend ReadOnly Property FormData As Specialized.NameValueCollection = Nothing

        Friend ReadOnly Property StringData As String = String.Empty

        Friend Sub New(pRequest As HttpRequestMessage)

            Dim vContent As HttpContent = pRequest.Content

            If vContent.IsFormData Then
                Me.Type = HttpRequestContentType.FormData

                With vContent.ReadAsFormDataAsync
                    Call .Wait()

                    Me.FormData = .Result
                End With
            Else
                Me.Type = HttpRequestContentType.StringData

                With vContent.ReadAsStringAsync
                    Call .Wait()

                    Me.StringData = .Result
                End With
            End If
        End Sub

    End Class

    ''' <summary>
    ''' This is evaluated once, when the class is first used, from the instance configuration's
    ''' edition.
    ''' </summary>
    Private Shared ReadOnly Property m_IsSaas As Boolean = RuntimeContext.InstanceConfiguration.Edition = Data.Edition.Saas

    ''' <summary>
    ''' Each key is added once, so Dictionary.Add cannot meet a duplicate here.
    ''' </summary>
    Private Sub AddDefaultSecureHeaders(pIsHttpsRequest As Boolean, pHeaders As Dictionary(Of String, String))
        pHeaders.Add("X-Content-Type-Options", "nosniff")

        ' With the feature flag on, the full policy is sent, joined by ";"; with it off, the
        ' policy only forbids framing.
        If FeatureFlagService.Instance.EnableElevatedCsp Then
            Dim vCspElements As New List(Of String)
            vCspElements.Add("default-src 'self'")
            vCspElements.Add("script-src 'self' 'unsafe-inline' 'unsafe-eval'")
            vCspElements.Add("style-src 'self' 'unsafe-inline'")
            vCspElements.Add("img-src 'self' data:")
            vCspElements.Add("font-src 'self' data:")

            vCspElements.Add("frame-ancestors 'none'")
            vCspElements.Add("base-uri 'self'")
            vCspElements.Add("form-action 'self'")
            pHeaders.Add("Content-Security-Policy", String.Join(";", vCspElements))
        Else
            pHeaders.Add("Content-Security-Policy", "frame-ancestors 'none'")
        End If

        pHeaders.Add("Referrer-Policy", "strict-origin")

        ' This header is sent only for an HTTPS request on the Saas edition.
        If pIsHttpsRequest AndAlso m_IsSaas Then
            pHeaders.Add("Strict-Transport-Security", "max-age= 31536000")
        End If
    End Sub

    Private Function CreateResponse(pResponse As HttpResponse) As HttpResponseMessage
        Dim vResponseMessage As HttpResponseMessage = Nothing

        vResponseMessage = New HttpResponseMessage(pResponse.HttpStatusCode)

        With vResponseMessage
            .Content = New ByteArrayContent(pResponse.Content)
            ' The charset is always set to utf-8, whatever the service's ContentType says.
            .Content.Headers.ContentType = New Headers.MediaTypeHeaderValue(pResponse.ContentType)
            .Content.Headers.ContentType.CharSet = "utf-8"

            For Each vCustomHeader As KeyValuePair(Of String, String) In pResponse.CustomHeaders
                ' Content.Headers.Add checks header names, so a standard header that is not a
                ' content header throws, and ProcessRequest answers with a 500.
                .Content.Headers.Add(vCustomHeader.Key, vCustomHeader.Value)
            Next
        End With

        Return vResponseMessage
    End Function

    Private Function CreateReloadResponse() As HttpResponseMessage

        ' This response has no body. ProcessRequest returns it when an HttpException reports an
        ' expired session.
        Dim vResponseMessage As New HttpResponseMessage(CType(498, HttpStatusCode))

        Return vResponseMessage
    End Function

    Private Function CreateFinalUnauthorizedResponse() As HttpResponseMessage
        Dim vResponseMessage As New HttpResponseMessage(HttpStatusCode.Unauthorized)

        ' Unlike the Basic challenge in the Custom branch, no WWW-Authenticate header is attached;
        ' the marker header is the same on 401 and 403.
        vResponseMessage.Headers.Add("IsFinalQuabeTorUnauthorized", True.ToString)

        Return vResponseMessage
    End Function

    Private Function CreateFinalForbiddenResponse() As HttpResponseMessage
        Dim vResponseMessage As New HttpResponseMessage(HttpStatusCode.Forbidden)

        vResponseMessage.Headers.Add("IsFinalQuabeTorUnauthorized", True.ToString)

        Return vResponseMessage
    End Function

    Private Shared Function IsAzureAdCallbackRequest(pUrlFolder As String) As Boolean

        ' Matches the folder, ignoring case, against the callback folder of each AzureAd endpoint.
        For Each vServiceEndpointConfiguration As HttpServiceEndpointConfiguration In HttpServer.Configuration.ServiceEndpointConfigurations
            If (
                vServiceEndpointConfiguration.AuthenticationMethod = HttpAuthenticationMethod.AzureAd AndAlso
                pUrlFolder.ToLower = CType(vServiceEndpointConfiguration.AuthenticationUserDirectory, AzureAdUserDirectory).CallbackUrlFolder.ToLower
            ) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The action of the catch-all route, for every HTTP verb. The first folder of the path names
    ''' the endpoint; its authentication method finds the user, and its service answers the request
    ''' with the query, form and body values as parameters (a body that is no form is RequestData).
    ''' </summary>
    <AcceptVerbs("GET", "POST", "PUT", "DELETE", "PATCH", "HEAD", "OPTIONS")>
    Public Function ProcessRequest() As HttpResponseMessage
        ' For example, "/Reports/run/" becomes "Reports/run", and the root "/" becomes an empty
        ' string.
        Dim vPath As String = Uri.UnescapeDataString(Me.Request.RequestUri.AbsolutePath).Trim("/"c)
        Dim vUrlFolder As String = vPath.Split("/"c).First
        Dim vConfiguration As HttpServiceEndpointConfiguration = HttpServer.GetEndpointConfiguration(vUrlFolder)
        ' With no principal, vIdentity stays Nothing, and every identity check below fails.
        Dim vIdentity As System.Security.Principal.IIdentity = If(Me.User Is Nothing, Nothing, Me.User.Identity)
        Dim vUser As User = Nothing
        ' Query pairs come first; form fields appended later override them when HttpRequest builds
        ' its dictionary.
        Dim vParameters As New List(Of KeyValuePair(Of String, String))(Me.Request.GetQueryNameValuePairs)
        Dim vResponseMessage As HttpResponseMessage = Nothing

        Try
            If vConfiguration Is Nothing Then
                ' After a sign-in the identity provider's callback redirects to the page that asked for it.
                For Each vCandidate As HttpServiceEndpointConfiguration In HttpServer.Configuration.ServiceEndpointConfigurations
                    ' The whole path, not only the first folder, is compared with the provider's
                    ' callback folder, and only an authenticated identity is redirected.
                    If vCandidate.AuthenticationIdentityProvider IsNot Nothing AndAlso String.Compare(vCandidate.AuthenticationIdentityProvider.GetCallbackUrlFolder, vPath, True) = 0 AndAlso vIdentity IsNot Nothing AndAlso vIdentity.IsAuthenticated Then Return vCandidate.AuthenticationIdentityProvider.GetAuthenticationRedirectResponse(Me.Request, vIdentity)
                Next

                If IsAzureAdCallbackRequest(vUrlFolder) AndAlso TypeOf vIdentity Is System.Security.Claims.ClaimsIdentity Then
                    Dim vClaim As System.Security.Claims.Claim = CType(vIdentity, System.Security.Claims.ClaimsIdentity).FindFirst(HttpServer.GetAzureAdOriginalServiceUrlClaimName)
                    ' Without the claim, the request falls through to the root check and ends as
                    ' 404 unless the path is empty.
                    If vClaim IsNot Nothing Then vResponseMessage = New HttpResponseMessage(HttpStatusCode.Found) : vResponseMessage.Headers.Location = New Uri(vClaim.Value) : Return vResponseMessage
                End If

                ' The root goes to the default folder; any other folder has no service.
                If vPath <> String.Empty Then Return New HttpResponseMessage(HttpStatusCode.NotFound)
                vResponseMessage = New HttpResponseMessage(HttpStatusCode.Found)
                ' The Location is relative and ends with "/", so the browser asks for the default
                ' folder, which then matches an endpoint.
                vResponseMessage.Headers.Location = New Uri("/" & ServerConfiguration.Read.DefaultUrlFolder & "/", UriKind.Relative)
                Return vResponseMessage
            End If

            ' Each branch either sets vUser or returns a refusal or challenge. Only
            ' CustomWithLoginPage continues with no user, so its service can show its own login
            ' page.
            Select Case vConfiguration.AuthenticationMethod
                Case HttpAuthenticationMethod.AccessKey
                    ' The key made from a user's credentials (the API client and the deployment send it under two
                    ' names), or the credentials themselves ("Authentication: Basic ...").
                    ' A key or header that cannot be read finds no user.
                    Try
                        ' When both names are present, "QuabeTorAccessKey" is chosen because it is
                        ' tested first.
                        Dim vKeyHeader As String = {"QuabeTorAccessKey", "AccessKey"}.FirstOrDefault(Function(pName) Me.Request.Headers.Contains(pName))
                        If vKeyHeader IsNot Nothing Then
                            With Credentials.FromAccessKey(Me.Request.Headers.GetValues(vKeyHeader).First)
                                ' Windows-type credentials are checked by user name alone; others
                                ' by user name and plain-text password.
                                vUser = If(.Type = Credentials.CredentialsType.Windows, QuabeTor.Server.Security.SecuritySupporter.AuthenticateWindowsAccount(.Username), QuabeTor.Server.Security.SecuritySupporter.AuthenticateCustomCredentials(.Username, .Password.PlainText))
                            End With
                        ElseIf Me.Request.Headers.Contains("Authentication") Then
                            ' The last space-separated token is read as Base64 and then as UTF-8,
                            ' and split at the first colon only. So "user:pa:ss" gives user "user"
                            ' and password "pa:ss"; without a colon, First and Last are the same
                            ' string.
                            Dim vCredentials As String() = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Me.Request.Headers.GetValues("Authentication").First.Split(" "c).Last)).Split(New Char() {":"c}, 2)
                            vUser = QuabeTor.Server.Security.SecuritySupporter.AuthenticateCustomCredentials(vCredentials.First, vCredentials.Last)
                        End If
                    Catch
                    End Try
                    ' Any exception above is swallowed and leaves vUser Nothing, which ends in the
                    ' final 401.
                    If vUser Is Nothing Then Return CreateFinalUnauthorizedResponse()

                Case HttpAuthenticationMethod.ServiceToken, HttpAuthenticationMethod.Windows
                    ' A Windows identity is tried first; the token header is consulted only when
                    ' it yields no user.
                    If TypeOf vIdentity Is System.Security.Principal.WindowsIdentity AndAlso vIdentity.IsAuthenticated Then vUser = QuabeTor.Server.Security.SecuritySupporter.AuthenticateWindowsAccount(vIdentity.Name)
                    If vUser Is Nothing AndAlso Me.Request.Headers.Contains("QuabeTorServiceToken") Then
                        vConfiguration.Service.UpdateServiceTokens()
                        ' UpdateServiceTokens runs on every request that carries a token, before
                        ' the lookup.
                        Dim vToken As Services.ServiceToken = vConfiguration.Service.GetServiceToken(Me.Request.Headers.GetValues("QuabeTorServiceToken").First)
                        If vToken IsNot Nothing Then vUser = vToken.User
                    End If
                    ' Windows sign-in is not to be had under every host: without it, a token the service knows
                    ' stands in for it; a request with neither is refused as the endpoint's sign-in would.
                    If vUser Is Nothing Then Return CreateFinalUnauthorizedResponse()

                Case HttpAuthenticationMethod.Custom, HttpAuthenticationMethod.CustomSaasEditionAdmin, HttpAuthenticationMethod.CustomWithLoginPage
                    ' Credentials that cannot be checked, such as an empty user name or password, find no user.
                    If TypeOf vIdentity Is HttpListenerBasicIdentity Then
                        Try
                            With CType(vIdentity, HttpListenerBasicIdentity)
                                vUser = If(vConfiguration.AuthenticationMethod = HttpAuthenticationMethod.CustomSaasEditionAdmin, EditionSupporter.AuthenticateSaasEditionAdminUser(.Name, .Password), QuabeTor.Server.Security.SecuritySupporter.AuthenticateCustomCredentials(.Name, .Password))
                            End With
                        Catch
                        End Try
                    End If
                    ' The login page of a tenant is the service's own; elsewhere the browser asks again.
                    If vUser Is Nothing AndAlso vConfiguration.AuthenticationMethod <> HttpAuthenticationMethod.CustomWithLoginPage Then
                        vResponseMessage = New HttpResponseMessage(HttpStatusCode.Unauthorized)
                        ' The realm is the URL folder, so folder "Reports" sends realm="Reports".
                        vResponseMessage.Headers.WwwAuthenticate.Add(New Headers.AuthenticationHeaderValue("Basic", "realm=""" & vUrlFolder & """"))
                        Return vResponseMessage
                    End If

                Case HttpAuthenticationMethod.AzureAd
                    If TypeOf vIdentity Is System.Security.Claims.ClaimsIdentity AndAlso vIdentity.IsAuthenticated Then vUser = CType(vConfiguration.AuthenticationUserDirectory, AzureAdUserDirectory).GetUser(CType(vIdentity, System.Security.Claims.ClaimsIdentity))
                    If vUser Is Nothing Then
                        ' The OWIN OpenIdConnect middleware acts on the 401 returned next, which
                        ' carries this challenge.
                        CType(Me.Request.Properties("MS_OwinContext"), Microsoft.Owin.IOwinContext).Authentication.Challenge(New Microsoft.Owin.Security.AuthenticationProperties(), "OpenIdConnect")
                        Return New HttpResponseMessage(HttpStatusCode.Unauthorized)
                    End If

                Case HttpAuthenticationMethod.IdentityProvider
                    ' Provisioning receives the whole principal, Me.User, not only its identity.
                    If vIdentity IsNot Nothing AndAlso vIdentity.IsAuthenticated Then vUser = vConfiguration.AuthenticationIdentityProvider.PerformJustInTimeProvisioning(Me.User)
                    If vUser Is Nothing Then Return vConfiguration.AuthenticationIdentityProvider.GetAuthenticationResponse(Me.Request)
            End Select

            ' Authorization runs only when a user was found, so a CustomWithLoginPage request
            ' without a user reaches the service unchecked.
            If vUser IsNot Nothing AndAlso Not vConfiguration.Service.PerformAuthorization(vUser) Then Return CreateFinalForbiddenResponse()

            If Me.Request.Content IsNot Nothing Then
                With New HttpRequestContent(Me.Request)
                    If .Type = HttpRequestContentType.FormData Then
                        For Each vKey As String In .FormData.AllKeys
                            vParameters.Add(New KeyValuePair(Of String, String)(vKey, .FormData(vKey)))
                        Next
                    ' A non-form body is passed as one parameter named "RequestData"; an empty
                    ' body adds nothing.
                    ElseIf .StringData <> String.Empty Then
                        vParameters.Add(New KeyValuePair(Of String, String)("RequestData", .StringData))
                    End If
                End With
            End If

            ' Request headers come before content headers, so a name present in both keeps its
            ' content-header value in HttpRequest.
            Dim vHeaders = Me.Request.Headers.Concat(If(Me.Request.Content IsNot Nothing, Me.Request.Content.Headers.AsEnumerable, Enumerable.Empty(Of KeyValuePair(Of String, IEnumerable(Of String)))))
            ' The folder comes from the configuration, not from the path, so the URL holds no
            ' segments after the first folder. Scheme, host and port may still be replaced by
            ' forwarding headers inside HttpRequest.
            Dim vRequest As New HttpRequest(New Url(Me.Request.RequestUri.Scheme, Me.Request.RequestUri.Host, CShort(Me.Request.RequestUri.Port), vConfiguration.UrlFolder), Me.Request.Method.Method, vParameters, vHeaders, vUser)
            Dim vResponse As HttpResponse = vConfiguration.Service.ProcessRequest(vRequest)

            ' A service that returns Nothing gets a plain 404, which leaves before the security
            ' headers are added.
            If vResponse Is Nothing Then Return New HttpResponseMessage(HttpStatusCode.NotFound)
            vResponseMessage = CreateResponse(vResponse)
        Catch vException As HttpException
            ' An expired session gets the reload response; any other HttpException reason gets the
            ' final 401.
            Return If(vException.Reason = HttpExceptionReason.SessionExpired, CreateReloadResponse(), CreateFinalUnauthorizedResponse())
        Catch vException As Exception
            HttpServer.LogWriter.WriteException(vException, "")
            ' Other exceptions are logged, and their message becomes the 500 body; execution
            ' continues so the security headers are still added.
            vResponseMessage = New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(vException.Message)}
        End Try

        Dim vSecureHeaders As New Dictionary(Of String, String)
        ' HSTS depends on the scheme the server itself received, not on X-Forwarded-Proto.
        AddDefaultSecureHeaders(Me.Request.RequestUri.Scheme = Uri.UriSchemeHttps, vSecureHeaders)
        For Each vSecureHeader As KeyValuePair(Of String, String) In vSecureHeaders
            ' TryAddWithoutValidation puts these headers on the response, not on the content, and
            ' skips checking the value syntax.
            vResponseMessage.Headers.TryAddWithoutValidation(vSecureHeader.Key, vSecureHeader.Value)
        Next

        Return vResponseMessage
    End Function
End Class
End Namespace
