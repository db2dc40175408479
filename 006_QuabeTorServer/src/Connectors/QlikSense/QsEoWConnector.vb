Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports JWT
Imports JWT.Algorithms
Imports JWT.Serializers
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.OpenSsl
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense
    ''' <summary>
    ''' Qlik Sense for Windows server connector implementation.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class QsEoWConnector
        Inherits QsConnector

        Private Shared ReadOnly _LogWriter As New RawLogWriter("QsEoWConnector")
        Private ReadOnly _Host As String = String.Empty
        Private ReadOnly _Port As Int16 = Int16.MinValue
        Private ReadOnly _VirtualProxyPath As String = String.Empty
        Private ReadOnly _Protocol As WebProtocol = WebProtocol.Http
        Private ReadOnly _HttpSchema As String = String.Empty
        Private ReadOnly _WebSocketSchema As String = String.Empty
        Private ReadOnly _Username As String = String.Empty
        Private ReadOnly _Password As String = String.Empty
        Private ReadOnly _Identity As UserIdentity = Nothing
        Private ReadOnly _JwtPrivateKeyPem As String = String.Empty
        Private ReadOnly _ConnectionHash As String = String.Empty
        Private ReadOnly _XsrfKey As String = String.Empty
        ''' <summary>
        ''' Shared by all instances and keyed by ConnectionHash, holding at most one session cookie
        ''' per key. Every access in this class happens under AuthenticationCookiesLock.
        ''' </summary>
        Private Shared ReadOnly _AuthenticationCookiesByHash As New Dictionary(Of String, JsonRpcCookie)
        Private Shared ReadOnly _AuthenticationCookiesLock As New Lockable
        Private Shared ReadOnly Property LogWriter As RawLogWriter
            Get
                Return _LogWriter
            End Get
        End Property
        Private ReadOnly Property Host As String
            Get
                Return _Host
            End Get
        End Property
        Private ReadOnly Property Port As Int16
            Get
                Return _Port
            End Get
        End Property
        Private ReadOnly Property VirtualProxyPath As String
            Get
                Return _VirtualProxyPath
            End Get
        End Property
        Private ReadOnly Property Protocol As WebProtocol
            Get
                Return _Protocol
            End Get
        End Property
        Private ReadOnly Property HttpSchema As String
            Get
                Return _HttpSchema
            End Get
        End Property
        Private ReadOnly Property WebSocketSchema As String
            Get
                Return _WebSocketSchema
            End Get
        End Property
        Private ReadOnly Property Username As String
            Get
                Return _Username
            End Get
        End Property
        Private ReadOnly Property Password As String
            Get
                Return _Password
            End Get
        End Property
        Private ReadOnly Property Identity As UserIdentity
            Get
                Return _Identity
            End Get
        End Property
        Private ReadOnly Property JwtPrivateKeyPem As String
            Get
                Return _JwtPrivateKeyPem
            End Get
        End Property
        Private ReadOnly Property ConnectionHash As String
            Get
                Return _ConnectionHash
            End Get
        End Property
        Private ReadOnly Property XsrfKey As String
            Get
                Return _XsrfKey
            End Get
        End Property
        Private Shared ReadOnly Property AuthenticationCookiesByHash As Dictionary(Of String, JsonRpcCookie)
            Get
                Return _AuthenticationCookiesByHash
            End Get
        End Property
        Private Shared ReadOnly Property AuthenticationCookiesLock As Lockable
            Get
                Return _AuthenticationCookiesLock
            End Get
        End Property

        ''' <summary>
        ''' Initializes a new connector instance.
        ''' </summary>
        ''' <param name="pHost">Qlik Sense Server host.</param>
        ''' <param name="pPort">Port used to communicate with the server.</param>
        ''' <param name="pVirtualProxyPath">Virtual proxy path.</param>
        ''' <param name="pProtocol">Communication protocol.</param>
        ''' <param name="pUsername">Windows user name.</param>
        ''' <param name="pPassword">Windows password.</param>
        ''' <param name="pIdentity">Optional Windows identity to impersonate when requestng app info.</param>
        ''' <param name="pJwtPrivateKeyPem">Private key for the certificate authority.</param>
        ''' <remarks></remarks>
        Friend Sub New(pHost As String, pPort As Int16, pVirtualProxyPath As String, pProtocol As WebProtocol, pUsername As String, pPassword As String, pIdentity As UserIdentity, pJwtPrivateKeyPem As String)
            _Host = pHost
            _Port = pPort
            _Username = pUsername
            _Password = pPassword
            _Identity = pIdentity
            _JwtPrivateKeyPem = pJwtPrivateKeyPem
            _VirtualProxyPath = pVirtualProxyPath
            _Protocol = pProtocol
            ' Key into the shared cookie cache. Connectors built with the same host, port, proxy
            ' path, protocol, user name, password and identity (compared after lowercasing) reuse
            ' one cached session cookie instead of logging in separately.
            _ConnectionHash = pHost.ToLower & "☼" & pPort.ToString & "☼" & pVirtualProxyPath.ToLower & "☼" & pProtocol.ToString.ToLower & "☼" & pUsername.ToLower & "☼" & pPassword.ToLower
            If Not pIdentity Is Nothing Then _ConnectionHash &= "☼" & pIdentity.UserDirectory.ToLower & "☼" & pIdentity.UserId.ToLower
            ' 16 uppercase hex characters, fixed for the life of the instance. The same value goes
            ' into the Xrfkey query parameter of the about and CSRF URLs and into the
            ' X-Qlik-Xrfkey request header.
            _XsrfKey = CryptographySupporter.CreateRandomAlphaNumericString(16, 16, "0123456789ABCDEF".ToCharArray)
            ' Only Http and Https set the schemas. Any other value leaves both empty, which
            ' produces URLs without a scheme.
            Select Case pProtocol
                Case WebProtocol.Http
                    _HttpSchema = "http"
                    _WebSocketSchema = "ws"
                Case WebProtocol.Https
                    _HttpSchema = "https"
                    _WebSocketSchema = "wss"
            End Select
        End Sub

        ''' <summary>
        ''' <see cref="QsConnector.GetAppIdentifiers"/>
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overrides Function GetAppIdentifiers() As IEnumerable(Of Model.QsAppIdentifier)
            Dim lAppId As String = String.Empty
            Dim lAppName As String = String.Empty
            Dim lAppStream As String = String.Empty
            Dim lQsApps As New List(Of Model.QsAppIdentifier)

            ' The connection is disposed as soon as the document list has been read.
            Using lRpcConnection As JsonRpcConnection = EstablishRpcConnection()

                'Each Qlik Sense app is represented by a so-called 'QriDoc' instance. Therefore it is required to first retrieve
                'the list of available QriDoc from the Qlik Sense server. By accessing the 'qDocList' array of the result object,
                'all QriDoc's of type 'JsonDocMeta' can be retrieved.

                For Each lApp As JsonObject In lRpcConnection.Send(New JsonRpcRequest(-1, "GetDocList", New JsonRpcParameter() {}), TimeSpan.FromSeconds(120)).Result.GetArray("qDocList", Nothing).OfType(Of JsonObject)

                    ' Missing fields become empty strings. An app without a stream gets an empty
                    ' stream name.
                    lAppId = lApp.GetString("qDocId", "")
                    lAppName = lApp.GetString("qTitle", "")
                    lAppStream = lApp.GetString("qMeta/stream/name", "")

                    lQsApps.Add(New Model.QsAppIdentifier(lAppId, lAppName, lAppStream))

                Next

            End Using

            Return New ObjectModel.ReadOnlyCollection(Of Model.QsAppIdentifier)(lQsApps)

        End Function

        ''' <summary>
        ''' <see cref="QsConnector.GetAppSettings"/>
        ''' </summary>
        ''' <param name="pAppId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overrides Function GetAppSettings(pAppId As String) As Model.QsAppSettings
            Return New Model.QsAppSettings(pAppId,
                                           $"{HttpSchema}://{Host}{If(Port = WebSupporter.GetDefaultPort(Protocol), String.Empty, $":{Port.ToString}")}{If(VirtualProxyPath = String.Empty, String.Empty, $"/{VirtualProxyPath}")}/sense/app/%%AppId%%/sheet/%%SheetId%%/state/analysis",
                                           $"{HttpSchema}://{Host}{If(Port = WebSupporter.GetDefaultPort(Protocol), String.Empty, $":{Port.ToString}")}{If(VirtualProxyPath = String.Empty, String.Empty, $"/{VirtualProxyPath}")}/single/?appid=%%AppId%%&sheet=%%VisualizationId%%&opt=nointeraction,noselections&identity=%%EngineSessionId%%",
                                           $"{HttpSchema}://{Host}{If(Port = WebSupporter.GetDefaultPort(Protocol), String.Empty, $":{Port.ToString}")}{If(VirtualProxyPath = String.Empty, String.Empty, $"/{VirtualProxyPath}")}/single/?appid=%%AppId%%&obj=%%VisualizationId%%&opt=nointeraction,noselections&identity=%%EngineSessionId%%"
                                          )
        End Function

        ''' <summary>
        ''' Returns the base URL.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetBaseUrl() As String

            ' Unlike the app templates, this always includes the port. The trailing "/app/" lets
            ' an app id be appended directly.
            Return $"{WebSocketSchema}://{Host}:{Port.ToString(System.Globalization.CultureInfo.InvariantCulture)}{If(VirtualProxyPath = String.Empty, String.Empty, $"/{VirtualProxyPath}")}/app/"

        End Function

        ''' <summary>
        ''' Returns the CSRF token URL.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetCsrfTokenUrl() As String

            Return $"{HttpSchema}://{Host}:{Port.ToString(System.Globalization.CultureInfo.InvariantCulture)}{If(VirtualProxyPath = String.Empty, String.Empty, $"/{VirtualProxyPath}")}/qps/csrftoken?Xrfkey={XsrfKey}"

        End Function

        ''' <summary>
        ''' Returns the QRS about URL.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetQrsAboutUrl() As String

            Return $"{HttpSchema}://{Host}:{Port.ToString(System.Globalization.CultureInfo.InvariantCulture)}{If(VirtualProxyPath = String.Empty, String.Empty, $"/{VirtualProxyPath}")}/qrs/about?Xrfkey={XsrfKey}"

        End Function

        ''' <summary>
        ''' <see cref="QsConnector.EstablishRpcConnection"/>
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function EstablishRpcConnection() As JsonRpcConnection

            ' Opens a connection without an app path. Cookies are left empty here because the
            ' overload adds the cached authentication cookies itself.
            Return EstablishRpcConnection(New Uri(GetBaseUrl), {}, GetAuthenticationHeaders)

        End Function

        ''' <summary>
        ''' <see cref="QsConnector.EstablishRpcConnection(String)"/>
        ''' </summary>
        ''' <param name="pAppId"></param>
        ''' <param name="pEngineSessionId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overrides Function EstablishRpcConnection(pAppId As String, ByRef pEngineSessionId As String) As JsonRpcConnection

            Dim lAppAddress As String = String.Empty

            ' A new id on every call, so the identity segment below is always appended and each
            ' call opens its own engine session.
            pEngineSessionId = $"quabetor_{Guid.NewGuid.ToString}"
            ' UrlEncode turns spaces into "+", which a path would keep literally. They are
            ' rewritten as %20, so "My App" becomes "My%20App".
            lAppAddress = GetBaseUrl() & HttpUtility.UrlEncode(pAppId).Replace("+", "%20")

            If pEngineSessionId <> String.Empty Then lAppAddress &= $"/identity/{pEngineSessionId}"

            Return EstablishRpcConnection(New Uri(lAppAddress), {}, GetAuthenticationHeaders)

        End Function

        ''' <summary>
        ''' <see cref="QsConnector.EstablishRpcConnection(Uri, JsonRpcCookie(), JsonRpcHeader())"/>
        ''' </summary>
        ''' <param name="pUri"></param>
        ''' <param name="pCookies"></param>
        ''' <param name="pHeaders"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function EstablishRpcConnection(pUri As Uri, pCookies As JsonRpcCookie(), pHeaders As JsonRpcHeader()) As JsonRpcConnection

            Dim lUri As Uri = pUri
            Dim lAuthenticationCookies As List(Of JsonRpcCookie) = New List(Of JsonRpcCookie)
            Dim lMessage As JsonRpcMessage = Nothing
            Dim lMessageConnect As JsonRpcRequest = Nothing
            Dim lRpcConnection As JsonRpcConnection = Nothing
            Dim lAuthentication As String = String.Empty

            ' The lock is held through authentication and connection setup, so the cookie read
            ' below is the one PerformAuthentication just stored. GetAuthenticationCookies takes
            ' this same lock again while it is held.
            Using AuthenticationCookiesLock.CreateLock

                'Perform authentication.
                lAuthentication = PerformAuthentication()

                'If needed, add authentication token to the connection query string.
                Dim lUriBuilder As New UriBuilder(pUri)
                ' Appends the "qlik-csrf-token=value" pair returned by PerformAuthentication. When
                ' a CSRF token is not offered, the URI is left unchanged.
                If lAuthentication <> String.Empty Then lUriBuilder.Query &= If(lUriBuilder.Query = String.Empty, String.Empty, "&") & lAuthentication
                lUri = lUriBuilder.Uri
                lUriBuilder = Nothing

                'Add authentication cookies received by PerformAuthentication.
                lAuthenticationCookies.AddRange(GetAuthenticationCookies)

                'Add pre-existing cookies.
                lAuthenticationCookies.AddRange(pCookies)

                'Establish a new connection
                lRpcConnection = New JsonRpcConnection(lUri, lAuthenticationCookies.ToArray, pHeaders)

#Region "Check OnConnected response"

                Try

                ' Messages are read one at a time, each with a 30 second timeout.
                ' OnAuthenticationInformation messages are skipped, OnConnected returns the open
                ' connection, and any other method or a non-request message throws.
                Do

                    Dim lBeginReceive As Date = Date.Now

                    'Receive message
                    lMessage = lRpcConnection.Receive(TimeSpan.FromSeconds(30), "Unknown", -1, True)

                    'Check that the first message is of type 'JsonRpcRequest', with method 'OnConnected' and containing parameters 'mustAuthenticate' and, optionally, 'userId'.
                    If Not TypeOf lMessage Is JsonRpcRequest Then Throw New Exception($"A JSON RPC request was expected, but '{lMessage.GetType.Name}' has been received.")
                    lMessageConnect = CType(lMessage, JsonRpcRequest)

                    ' Timed from the start of this receive, so each logged entry covers one
                    ' message.
                    EnhancedTaskExecutionLogger.Instance.Write("EstablishRpcConnection", lBeginReceive, Function() New With {.Method = lMessageConnect.Method, .Uri = pUri})

                    Select Case lMessageConnect.Method
                        Case "OnConnected"

                            Monitoring.Instance.IncrementQsWsConnectionAttempt(0, True)

                            'Connection established.
                            Return lRpcConnection
                        Case "OnAuthenticationInformation"
                            Continue Do
                        Case Else

                            Monitoring.Instance.IncrementQsWsConnectionAttempt(0, False)

                            Throw New Exception($"JSON RPC request method 'OnConnected' was expected, but '{lMessageConnect.Method}' has been received.")

                    End Select

                Loop Until lMessageConnect.GetParameterValue(Of Boolean)("mustAuthenticate", False)

                ' Reached only when an OnAuthenticationInformation message carries
                ' mustAuthenticate = true. Continue Do evaluates the Until condition, so the
                ' engine is asking for credentials it did not accept on this connection.
                Monitoring.Instance.IncrementQsWsConnectionAttempt(0, False)

                Throw New Exception("Unexpected 'mustAuthenticate' received by the JSON RPC server.")

                Catch
                    lRpcConnection.Dispose()
                    Throw
                End Try

#End Region

            End Using

        End Function

        ''' <summary>
        ''' Authenticates and returns the authentication token.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function PerformAuthentication() As String

            Dim lSessionCookie As String = String.Empty
            Dim lResponseMessage As HttpResponseMessage = Nothing
            Dim lBeginGet As Date = Date.Now

            Using lClientHandler As New HttpClientHandler

                ' Redirects must stay unfollowed. The 302 from the about endpoint is how form
                ' login is detected, and its Location header is the login URL posted to next.
                lClientHandler.AllowAutoRedirect = False
                lClientHandler.CookieContainer = New CookieContainer

                Using lClient As New HttpClient(lClientHandler)

                    ' 300 seconds, covering a slow first response from the proxy.
                    lClient.Timeout = TimeSpan.FromSeconds(300) '5 minutes.

                    Dim lAuthenticationCookies As JsonRpcCookie() = GetAuthenticationCookies()
                    For lIndex As Integer = 0 To lAuthenticationCookies.Length - 1

                        With lAuthenticationCookies(lIndex)

                            ' Sent for every path on Host, whatever the port.
                            lClientHandler.CookieContainer.Add(New Cookie(.Name, .Value, "/", Host))

                        End With

                    Next

                    Dim lAuthenticationHeader As JsonRpcHeader() = GetAuthenticationHeaders()
                    For lIndex As Integer = 0 To lAuthenticationHeader.Length - 1

                        With lAuthenticationHeader(lIndex)

                            lClient.DefaultRequestHeaders.Add(.Name, .Value)

                        End With

                    Next

                    ' Must equal the Xrfkey query parameter built into GetQrsAboutUrl and
                    ' GetCsrfTokenUrl.
                    lClient.DefaultRequestHeaders.Add("X-Qlik-Xrfkey", XsrfKey)

#Region "Try authentication through direct call to resource ticket endpoint"

                    lBeginGet = Date.Now

                    'Ticket authentication works with a get against the about endpoint. If the returned status code is 302 (Found) then sessions cookies are included in the response headers.
                    If JwtPrivateKeyPem = String.Empty Then

                        Dim lResource As String = GetQrsAboutUrl()

                        lResponseMessage = lClient.GetAsync(lResource).Await

                        If lResponseMessage.StatusCode = HttpStatusCode.Found Then

                            EnhancedTaskExecutionLogger.Instance.Write("PerformAuthentication", lBeginGet, Function() New With {.Jwt = False, .Redirect = True, .StatusCode = lResponseMessage.StatusCode, .Stage = NameOf(GetQrsAboutUrl), .Url = lResource, .Location = lResponseMessage.Headers.Location.ToString})

                            lSessionCookie = PerformWindowsFormsAuthentication(lClientHandler.CookieContainer, lResponseMessage.Headers.Location.ToString)
                            ' The cookie "name=value" is split at the first "=". For example,
                            ' "X-Qlik-Session=abc123" gives the name "X-Qlik-Session" and the
                            ' value "abc123". This replaces any earlier cookie for this
                            ' connection.
                            AuthenticationCookiesByHash(ConnectionHash) = New JsonRpcCookie(lSessionCookie.Split({"="c}, 2).First, lSessionCookie.Split({"="c}, 2).Last)

                        Else

                            EnhancedTaskExecutionLogger.Instance.Write("PerformAuthentication", lBeginGet, Function() New With {.Jwt = False, .Redirect = False, .StatusCode = lResponseMessage.StatusCode, .Stage = NameOf(GetQrsAboutUrl), .Url = lResource})

                        End If

                    End If

#End Region

#Region "Try authentication through bearer token."

                    'Bearer token authentication.
                    If JwtPrivateKeyPem <> String.Empty Then

                        'Create authentication header and perform request.
                        lClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", BuildAuthenticationJwt)

                        Dim lResource As String = GetQrsAboutUrl()

                        lResponseMessage = lClient.GetAsync(lResource).Await

                        EnhancedTaskExecutionLogger.Instance.Write("PerformAuthentication", lBeginGet, Function() New With {.Jwt = True, .Stage = NameOf(GetQrsAboutUrl), .Url = lResource, .StatusCode = lResponseMessage.StatusCode})

                        For Each lHeader As KeyValuePair(Of String, IEnumerable(Of String)) In lResponseMessage.Headers

                            'Session cookie from response headers.
                            If lHeader.Key = "Set-Cookie" Then

                                ' Keeps only the text before the first ";" of the first Set-Cookie
                                ' value. For example, "X-Qlik-Session=abc; Path=/; HttpOnly"
                                ' becomes "X-Qlik-Session=abc". Without a Set-Cookie header the
                                ' previously cached cookie stays.
                                lSessionCookie = lHeader.Value.First.Split(";"c).First
                                AuthenticationCookiesByHash(ConnectionHash) = New JsonRpcCookie(lSessionCookie.Split({"="c}, 2).First, lSessionCookie.Split({"="c}, 2).Last)

                            End If

                        Next

                    End If

#End Region

                End Using

            End Using

#Region "Try get anti-cseft token through the endpoint."

            lBeginGet = Date.Now

            ' A second client with a fresh container. The cookies are read from the cache again so
            ' that the cookie stored by the step above is sent.
            Using lClientHandler As New HttpClientHandler

                lClientHandler.AllowAutoRedirect = False
                lClientHandler.CookieContainer = New CookieContainer

                Using lClient As New HttpClient(lClientHandler)

                    'Add cookies from connection string
                    For Each lCookie As JsonRpcCookie In GetAuthenticationCookies()

                        lClientHandler.CookieContainer.Add(New Cookie(lCookie.Name, lCookie.Value, "/", Host))

                    Next

                    'Add headers from connection string
                    For Each lHeader As JsonRpcHeader In GetAuthenticationHeaders()

                        lClient.DefaultRequestHeaders.Add(lHeader.Name, lHeader.Value)

                    Next

                    lClient.DefaultRequestHeaders.Add("X-Qlik-Xrfkey", XsrfKey)

                    Dim lResource As String = GetCsrfTokenUrl()

                    'Request anti-csrf token to Qlik Sense
                    lResponseMessage = lClient.GetAsync(lResource).Await

                    EnhancedTaskExecutionLogger.Instance.Write("PerformAuthentication", lBeginGet, Function() New With {.Stage = NameOf(GetCsrfTokenUrl), .Url = lResource, .StatusCode = lResponseMessage.StatusCode})

                    ' 404 is treated as a server without a CSRF endpoint. The empty result means
                    ' no token is added to the WebSocket URI.
                    If lResponseMessage.StatusCode = HttpStatusCode.NotFound Then Return String.Empty

                    'Get the anti-csrf token from the Qlik Sense response and price it as authentication.
                    For Each lHeader As KeyValuePair(Of String, IEnumerable(Of String)) In lResponseMessage.Headers

                        If lHeader.Key = "qlik-csrf-token" Then

                            ' Returned as a query string pair. For example, header value "t1"
                            ' gives "qlik-csrf-token=t1".
                            Return $"{lHeader.Key}={lHeader.Value.First}"

                        End If

                    Next

                    ' The response body and headers are logged only in debug mode. The exception
                    ' thrown below never contains them.
                    If RuntimeContext.IsDebugModeEnabled Then

                        Dim lResponseBody As String = lResponseMessage.Content.ReadAsStringAsync().Await
                        Dim lResponseHeaders As String = String.Join("|", lResponseMessage.Headers.Select(Function(h) $"{h.Key}={String.Join(";", h.Value)}"))

                        LogWriter.WriteDebug($"The CSRF token endpoint has returned status code '{lResponseMessage.StatusCode.ToString}' without a CSRF token header. Headers={lResponseHeaders}. Body={lResponseBody}")

                    End If

                    Throw New Exception($"The CSRF token endpoint has returned status code '{lResponseMessage.StatusCode.ToString}' without a CSRF token header. Response body and headers will be written as debug log entry.")

                End Using

            End Using

#End Region

        End Function

        ''' <summary>
        ''' Performs Windows Forms authentication.
        ''' </summary>
        ''' <param name="pCookieContainer"></param>
        ''' <remarks></remarks>
        Private Function PerformWindowsFormsAuthentication(
                                                          pCookieContainer As CookieContainer,
                                                          pLoginUrl As String
                                                          ) As String

            'Create form data.
            Dim lSessionCookie As String = Nothing
            Dim lFormDataBytes As FormUrlEncodedContent = Nothing
            Dim lAccountName As String = String.Empty
            Dim lResponseContent As String = String.Empty
            Dim lResponseMessage As HttpResponseMessage = Nothing
            Dim lBeginPost As Date = Nothing

            ' A local account of this machine is sent with a ".\" prefix. Domain accounts are sent
            ' unchanged.
            lAccountName = GetEffectiveAccountName(Username)
            ' The login form expects exactly the field names "username" and "pwd".
            lFormDataBytes = New FormUrlEncodedContent({New KeyValuePair(Of String, String)("username", lAccountName), New KeyValuePair(Of String, String)("pwd", Password)})

            Using lClientHandler As New HttpClientHandler

                Using lClient As New HttpClient(lClientHandler)

                    ' Reuses the container from the about request, so cookies set by that redirect
                    ' response are sent with the login post.
                    lClientHandler.CookieContainer = pCookieContainer
                    lClientHandler.Credentials = New Net.NetworkCredential(lAccountName, Password)
                    lClientHandler.UseDefaultCredentials = False

                    'Setup the HTTP request.
                    lClient.DefaultRequestHeaders.Accept.Clear()
                    lClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    lClient.DefaultRequestHeaders.Add("user-agent", "Windows") 'Needed, otherwise requests are considered as HTTP cross-site scripting (XSS).
                    lClient.DefaultRequestHeaders.Add("X-Qlik-Xrfkey", XsrfKey)
                    ' The referrer is set to the login URL itself.
                    lClient.DefaultRequestHeaders.Referrer = New Uri(pLoginUrl)

                    'Send the POST request.
                    lBeginPost = Date.Now
                    lResponseMessage = lClient.PostAsync(pLoginUrl, lFormDataBytes).Await

                    EnhancedTaskExecutionLogger.Instance.Write("PerformWindowsFormsAuthentication", lBeginPost, Function() New With {.Url = pLoginUrl, .StatusCode = lResponseMessage.StatusCode})

                    'Retrieve the session cookie.
                    With lResponseMessage

                        Try
                            ' A failure reading the body is recorded in the message instead of
                            ' being thrown, so the status and headers are still reported.
                            lResponseContent = $"StatusCode={ .StatusCode}, Response={HttpUtility.HtmlEncode(lResponseMessage.Content.ReadAsStringAsync.Await)}"
                        Catch lEx As Exception
                            lResponseContent = $"Error getting response body - {lEx.Message}"
                        End Try
                        lResponseContent &= $", Headers={String.Join(", ", .Headers.Select(Function(h) $"{h.Key}=[{String.Join("|", h.Value)}]"))}"

                        ' Only 200 counts as a successful login. Any other status throws with the
                        ' status, response body and headers in the message.
                        If .StatusCode <> HttpStatusCode.OK Then Throw New Exception($"Ticket authentication has failed. Please make sure you're connecting to the correct virtual proxy and you're providing the correct authentication details. Detail: {lResponseContent}", New Exception($"HTTP status code '{ .StatusCode.ToString}' instead of '{HttpStatusCode.Found.ToString}' returned when retrieving ticket."))

                        For Each lHeader As KeyValuePair(Of String, IEnumerable(Of String)) In lResponseMessage.Headers

                            If lHeader.Key = "Set-Cookie" Then

                                ' Only the first Set-Cookie value is used, cut at the first ";".
                                lSessionCookie = lHeader.Value.First.Split(";"c).First
                                Exit For

                            End If

                        Next

                    End With

                    ' A 200 response without any Set-Cookie header is treated as a failed login.
                    If lSessionCookie Is Nothing Then Throw New Exception($"Ticket authentication has failed - no session cookie was returned. Please make sure you're connecting to the correct virtual proxy and you're providing the correct authentication details. Detail: {lResponseContent}", New Exception($"HTTP status code '{lResponseMessage.StatusCode.ToString}' instead of '{HttpStatusCode.Found.ToString}' returned when retrieving ticket."))

                End Using

            End Using

            'Return name-value pair.
            Return lSessionCookie

        End Function

        ''' <summary>
        ''' Returns authentication cookies.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>These cookies must be dynamically generated every time a new RPC connection is going to be established.</remarks>
        Private Function GetAuthenticationCookies() As JsonRpcCookie()

            Dim lAuthenticationCookies As New List(Of JsonRpcCookie)

            Using AuthenticationCookiesLock.CreateLock

                ' Empty before the first successful authentication for this ConnectionHash,
                ' otherwise a single cookie.
                If AuthenticationCookiesByHash.ContainsKey(ConnectionHash) Then lAuthenticationCookies.Add(AuthenticationCookiesByHash(ConnectionHash))

                Return lAuthenticationCookies.ToArray

            End Using

        End Function

        ''' <summary>
        ''' Returns headers to set on HTTP request.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>These headers must be dynamically generated every time a new RPC connection is going to be established.</remarks>
        Private Function GetAuthenticationHeaders() As JsonRpcHeader()

            ' Rebuilt on every call, so each request gets a token that expires 55 minutes after it
            ' was built, not after the connector was created.
            Dim lJwt As String = String.Empty
            Dim lAuthenticationHeaders As New List(Of JsonRpcHeader)

            'Create bearer token.
            lJwt = BuildAuthenticationJwt()

            'If a bearer token has been created then pack it into the authentication headers.
            If lJwt <> String.Empty Then lAuthenticationHeaders.Add(New JsonRpcHeader("Authorization", $"Bearer {lJwt}"))

            'Return authentication headers
            Return lAuthenticationHeaders.ToArray

        End Function

        ''' <summary>
        ''' Builds and returns authentication JWT, if any.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function BuildAuthenticationJwt() As String

            ' A JWT is produced only when both an identity and a key are set. Otherwise the result
            ' is empty and no Authorization header is sent.
            If Not Identity Is Nothing AndAlso JwtPrivateKeyPem <> String.Empty Then
                Return GenerateJwtToken(Identity.UserDirectory, Identity.UserId, JwtPrivateKeyPem)
            Else
                Return String.Empty
            End If

        End Function

        ''' <summary>
        ''' Return the effective account name.
        ''' </summary>
        ''' <param name="pAccountName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function GetEffectiveAccountName(pAccountName As String) As String

            Dim lAccount As New WindowsAccount(pAccountName, String.Empty)

            If Not lAccount.IsDomainAccount AndAlso lAccount.Context.ToLower = My.Computer.Name.ToLower Then

                Return $".\{lAccount.Name}"

            Else

                Return pAccountName

            End If

        End Function

        ''' <summary>
        ''' Generates an authorization token as a json web token. 
        ''' </summary>
        ''' <param name="pUserDirectory">The user's domain. For example, INTERNAL.</param>
        ''' <param name="pUserId">The user's user ID. For example, qlik.</param>
        ''' <param name="pPrivateKey">A private key used to sign the JSON Web Token.</param>
        ''' <returns>A JSON Web Token as string.</returns>
        ''' <remarks>The private key must be read in memory using a stream and passed to BouncyCastle Pemreader, accordingly it's taken a reference to a byte array containing the private key itself.</remarks>
        Private Shared Function GenerateJwtToken(pUserDirectory As String, pUserId As String, pPrivateKey As String) As String

            Dim lCertificatePrivateKey As Byte() = Nothing
            Dim lJwtPayload As New Dictionary(Of String, Object) 'Must contain custom claims.
            Dim lKeyPair As Object = Nothing
            Dim lRsaCrypto As New RSACryptoServiceProvider

            'Obtain the private key as a byte array.
            lCertificatePrivateKey = System.Text.ASCIIEncoding.ASCII.GetBytes(pPrivateKey)

#Region "Populates the custom claim."

            'Populate JWT custom claim with the user id and the user directory.
            lJwtPayload.Add("userId", pUserId)
            lJwtPayload.Add("userDirectory", pUserDirectory)

            'Valid for 55 minutes after being issued. 
            'Note that a Jwt is a self contained authentaction token, therefore it cannot be invalided programmaticaly by QuabeTor. The expiration 
            'time must be long enough to allow enough time for a full reload, and short enought to resonably mitigate the downsides of its self contained
            'nature. For instance the fact that a JWT is self containd, invalidating a user, during the expiration time, it's not possible without changing
            'the shared certificate, which would implise other negative side effects likewise a task re-deploy.
            lJwtPayload.Add("exp", DateTimeOffset.UtcNow.AddMinutes(55).ToUnixTimeSeconds)

            'Claim must contain at least userid and userdirectory. 
            'NOTES:
            '1. There is no user blacklist feature. To invalidate a user it is necessary to change the certificate, accordingly a new QMC task deploy.
            '2. The claim is validated by a middleware loaded in the Qliks sense server, which maps the user found with the one in the claim. Accordingly a QuabeTor user
            '   must be mapped with a real qlik sense user.

#End Region

            Using lBufferReader = New System.IO.MemoryStream(lCertificatePrivateKey)

                Using lPrivateKeyReader = New StreamReader(lBufferReader)

                    Dim lPemReader As New PemReader(lPrivateKeyReader)
                    ' The PEM must decode to an object exposing Private, such as an RSA key pair.
                    ' Any other object fails at this late-bound access.
                    lKeyPair = DotNetUtilities.ToRSAParameters(lPemReader.ReadObject.[Private])
                    lPemReader = Nothing

                End Using

            End Using

            Try

            'Import the key.
            lRsaCrypto.ImportParameters(lKeyPair)

            'Creates the encoder. The only reason the RstCrypto provider is needed twice is because in needed while encoding and in needed during decoding.
            Dim lJwtEncoder As IJwtEncoder = New JwtEncoder(New RS256Algorithm(lRsaCrypto, lRsaCrypto), New JsonNetSerializer, New JwtBase64UrlEncoder)

            'Generate the JWT.
            Return lJwtEncoder.Encode(lJwtPayload, lCertificatePrivateKey)

            Finally
                lRsaCrypto.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' <see cref="CreateAppWebBrowser"/>
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function CreateAppWebBrowser(pEngineSessionId As String) As WebBrowser

            Dim lCookieDomain As String = String.Empty

            'Instantiate the web browser.
            Dim lWebBrowser As WebBrowser = WebBrowser.CreateInstance

            'Create the cookie domain from the connection string.
            With New Uri(GetBaseUrl)
                lCookieDomain = $"{If(.Scheme = "wss", "https", "http")}://{ .Host}"
            End With

            'Add cookies, if any.
            For Each lCookie In GetAuthenticationCookies()
                lWebBrowser.SetCookie(New WebBrowserCookie(lCookieDomain, lCookie.Name, lCookie.Value))
            Next

            'Add headers, if any.
            lWebBrowser.HeaderProvider = New Func(Of IEnumerable(Of WebBrowserHttpHeader))(
                Function()
                    ' Runs each time the browser asks for headers, so the bearer token is rebuilt
                    ' with a fresh expiry rather than fixed at browser creation.
                    Dim lHeaders As New List(Of WebBrowserHttpHeader)
                    For Each lHeader In GetAuthenticationHeaders()
                        lHeaders.Add(New WebBrowserHttpHeader(lHeader.Name, lHeader.Value))
                    Next
                    Return lHeaders
                End Function
                )

            'Return the newly created web browser.
            Return lWebBrowser

        End Function

    End Class
End Namespace
