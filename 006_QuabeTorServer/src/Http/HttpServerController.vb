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
    ''' Holds the request body, read once here. Form-encoded bodies go to FormData and anything else
    ''' to StringData; the other property keeps its default.
    ''' </summary>
    Private Class HttpRequestContent

        Friend ReadOnly Property Type As HttpRequestContentType = HttpRequestContentType.StringData

        Friend ReadOnly Property FormData As Specialized.NameValueCollection = Nothing

        Friend ReadOnly Property StringData As String = String.Empty

        Friend Sub New(pRequest As HttpRequestMessage)

            Dim vContent As HttpContent = pRequest.Content

            If vContent.IsFormData Then
                Me.Type = HttpRequestContentType.FormData

                ' Blocks on the async read so the constructor can assign the read-only properties.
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
    ''' Evaluated once per process from the instance configuration when the type is first used.
    ''' </summary>
    Private Shared ReadOnly Property m_IsSaas As Boolean = CBool(RuntimeContext.InstanceConfiguration.Edition = Data.Edition.Saas)

    ''' <summary>
    ''' Uses Add, so this throws if pHeaders already holds any of these names.
    ''' </summary>
    Private Sub AddDefaultSecureHeaders(pIsHttpsRequest As Boolean, pHeaders As Dictionary(Of String, String))
        pHeaders.Add("X-Content-Type-Options", "nosniff")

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
            ' With the flag off, only framing is restricted; content sources are left open.
            pHeaders.Add("Content-Security-Policy", "frame-ancestors 'none'")
        End If

        pHeaders.Add("Referrer-Policy", "strict-origin")

        ' HSTS is sent only for HTTPS requests on the SaaS edition; 31536000 seconds is 365 days.
        If pIsHttpsRequest AndAlso m_IsSaas Then
            pHeaders.Add("Strict-Transport-Security", "max-age= 31536000")
        End If
    End Sub

    Private Function CreateResponse(pResponse As HttpResponse) As HttpResponseMessage
        Dim vResponseMessage As HttpResponseMessage = Nothing

        vResponseMessage = New HttpResponseMessage(pResponse.HttpStatusCode)

        With vResponseMessage
            .Content = New ByteArrayContent(pResponse.Content)
            .Content.Headers.ContentType = New Headers.MediaTypeHeaderValue(pResponse.ContentType)
            ' The charset is utf-8 for every content type, binary ones included, matching the
            ' UTF-8 bytes produced by the HttpResponse text factories.
            .Content.Headers.ContentType.CharSet = "utf-8"

            ' Custom headers such as Content-Disposition are added to the content headers, not the
            ' message headers.
            For Each vCustomHeader As KeyValuePair(Of String, String) In pResponse.CustomHeaders
                .Content.Headers.Add(vCustomHeader.Key, vCustomHeader.Value)
            Next
        End With

        Return vResponseMessage
    End Function

    Private Function CreateReloadResponse() As HttpResponseMessage

        ' 498 has no HttpStatusCode member, so the number is cast.
        Dim vResponseMessage As New HttpResponseMessage(CType(498, HttpStatusCode))

        Return vResponseMessage
    End Function

    Private Function CreateFinalUnauthorizedResponse() As HttpResponseMessage
        Dim vResponseMessage As New HttpResponseMessage(HttpStatusCode.Unauthorized)

        ' The 401 and 403 variants send the same header name with the value "True".
        vResponseMessage.Headers.Add("IsFinalQuabeTorUnauthorized", True.ToString)

        Return vResponseMessage
    End Function

    Private Function CreateFinalForbiddenResponse() As HttpResponseMessage
        Dim vResponseMessage As New HttpResponseMessage(HttpStatusCode.Forbidden)

        vResponseMessage.Headers.Add("IsFinalQuabeTorUnauthorized", True.ToString)

        Return vResponseMessage
    End Function

    ''' <summary>
    ''' Compares folders case-insensitively against every AzureAd endpoint. The CType requires each
    ''' such endpoint's user directory to be an AzureAdUserDirectory. Returns False when nothing
    ''' matches.
    ''' </summary>
    Private Shared Function IsAzureAdCallbackRequest(pUrlFolder As String) As Boolean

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
    ''' The action of the catch-all route: finds the endpoint by the first folder of the URL, signs the
    ''' user in by the endpoint's authentication method and hands the request to its service.
    ''' </summary>
    <AcceptVerbs("GET", "POST")>
    Public Function ProcessRequest() As HttpResponseMessage
        Dim vUri As Uri = Me.Request.RequestUri
        Dim vFolder As String = vUri.AbsolutePath.Trim("/"c).Split("/"c).First
        Dim vConfiguration As HttpServiceEndpointConfiguration = HttpServer.GetEndpointConfiguration(vFolder)
        Dim vParameters As New List(Of KeyValuePair(Of String, String))(Me.Request.GetQueryNameValuePairs)
        Dim vUser As User = Nothing

        If vConfiguration Is Nothing Then Return New HttpResponseMessage(HttpStatusCode.NotFound)

        With New HttpRequestContent(Me.Request)
            If .Type = HttpRequestContentType.FormData Then
                For Each vKey As String In .FormData.AllKeys
                    vParameters.Add(New KeyValuePair(Of String, String)(vKey, .FormData(vKey)))
                Next
            End If
        End With

        Select Case vConfiguration.AuthenticationMethod
            Case HttpAuthenticationMethod.Custom
                Dim vIdentity As HttpListenerBasicIdentity = TryCast(Me.User?.Identity, HttpListenerBasicIdentity)
                If vIdentity IsNot Nothing AndAlso vIdentity.Name <> String.Empty AndAlso vIdentity.Password <> String.Empty Then vUser = Security.SecuritySupporter.AuthenticateCustomCredentials(vIdentity.Name, vIdentity.Password)
                If vUser Is Nothing Then
                    Dim vChallenge As New HttpResponseMessage(HttpStatusCode.Unauthorized)
                    vChallenge.Headers.WwwAuthenticate.Add(New Headers.AuthenticationHeaderValue("Basic", "realm=""" & vFolder & """"))
                    Return vChallenge
                End If
            Case HttpAuthenticationMethod.ServiceToken
                Dim vToken As Services.ServiceToken = Nothing
                If Me.Request.Headers.Contains("QuabeTorServiceToken") Then vToken = vConfiguration.Service.GetServiceToken(Me.Request.Headers.GetValues("QuabeTorServiceToken").First)
                If vToken Is Nothing Then Return Me.CreateFinalUnauthorizedResponse()
                vUser = vToken.User
        End Select

        If vUser IsNot Nothing AndAlso Not vConfiguration.Service.PerformAuthorization(vUser) Then Return Me.CreateFinalForbiddenResponse()

        Try
            Dim vResponse As HttpResponse = vConfiguration.Service.ProcessRequest(New HttpRequest(New Data.Url(vUri.Scheme, vUri.Host, CShort(vUri.Port), vFolder), Me.Request.Method.Method, vParameters, Me.Request.Headers, vUser))
            If vResponse Is Nothing Then Return New HttpResponseMessage(HttpStatusCode.NotFound)

            Dim vResponseMessage As HttpResponseMessage = Me.CreateResponse(vResponse)
            Dim vHeaders As New Dictionary(Of String, String)
            Me.AddDefaultSecureHeaders(vUri.Scheme = "https", vHeaders)
            For Each vHeader As KeyValuePair(Of String, String) In vHeaders
                vResponseMessage.Headers.TryAddWithoutValidation(vHeader.Key, vHeader.Value)
            Next
            Return vResponseMessage
        Catch vException As HttpException When vException.Reason = HttpExceptionReason.SessionExpired
            Return Me.CreateReloadResponse()
        Catch vException As HttpException
            Return Me.CreateFinalUnauthorizedResponse()
        Catch vException As Exception
            HttpServer.LogWriter.WriteException(If(TryCast(vException, System.Reflection.TargetInvocationException)?.InnerException, vException), vUri.ToString)
            Throw
        End Try
    End Function
End Class
End Namespace
