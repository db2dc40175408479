Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Routing
Imports Owin
Imports Microsoft.Owin
Imports Microsoft.Owin.Hosting
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Microsoft.Owin.Security.Notifications
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Microsoft.IdentityModel.Tokens
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect

Namespace Http
  Class HttpServer

    Private Shared ReadOnly Property Hosts As List(Of IDisposable) = New List(Of IDisposable)()

    Friend Shared Property Configuration As HttpServerConfiguration = Nothing

    Friend Shared ReadOnly Property LogWriter As New Logging.RawLogWriter("HttpServer")

    Friend Shared Sub StartServer(pConfiguration As HttpServerConfiguration)
      Dim lRawUrl As String = String.Empty
      Dim lHost As IDisposable = Nothing
      Dim lStartOptions As StartOptions = Nothing

      LogWriter.WriteDebug("Starting HTTP Server.")

      HttpServer.Configuration = pConfiguration

      'Validate custom configuration to ensure we can host it
      For Each lConfiguration In pConfiguration.ServiceEndpointConfigurations
        lConfiguration.Validate()
      Next

      'Create hosts for service endpoints, by creating hosts for each configuration group, but only specifying the URLs relevant for each group
      'To have fewer hosts, we create host per scheme/port/hostname, all endpoints using a domain name will still bind to *
      For Each lConfigurationGroup In HttpServiceEndpointConfigurationGroup.FromConfigurations(pConfiguration.ServiceEndpointConfigurations)

        lStartOptions = New StartOptions()

        'Add this group's URLs to bind to
        For Each lConfiguration In lConfigurationGroup.Configurations
          For Each lUrl In lConfiguration.GetUrls()

            If lUrl.Contains("%"c) Then
              LogWriter.WriteWarning($"Will not listen on '{lUrl}' as it appears to be encoded and may prevent startup. If this relates to an identity provider please ensure that the name is alphanumeric.")
              Continue For
            End If

            If Not lStartOptions.Urls.Contains(lUrl) Then
              lStartOptions.Urls.Add(lUrl)
              LogWriter.WriteDebug($"Registering '{lConfiguration.Service.GetType().Name}' on URL '{lUrl}' with authentication method '{lConfiguration.AuthenticationMethod.ToString()}'.")
            End If

          Next
        Next

        'Create the host
        Try
          lHost = Microsoft.Owin.Hosting.WebApp.Start(lStartOptions, Sub(pAppBuilder) Call New HttpServerEndpointConfigurator(lConfigurationGroup).Configure(pAppBuilder))
          Hosts.Add(lHost)
        Catch lEx As Exception
          'Logging this event provides too little insights and can only confuse people inspecting the logs. The exception is thrown and is more self explanatory.
          Dim lNewMessage As String = String.Format("There was an error starting the listener for the following endpoints: {0}. Error message: '{1}'", String.Join(",", lStartOptions.Urls), lEx.Message)
          If lEx.InnerException IsNot Nothing Then lNewMessage += String.Format(" Inner exception: '{0}'", lEx.InnerException)
          Throw New Exception(lNewMessage, lEx)
        End Try

      Next

      With Persistency.Entities.ServerConfiguration.Read()

        'HTTP
        If .EnableHttp = True Then
          lRawUrl = String.Format("http://+")
          If .HttpPort <> Web.WebSupporter.GetDefaultPort(Web.WebProtocol.Http) Then lRawUrl &= ":" & .HttpPort.ToString()
          lStartOptions = New StartOptions()
          lStartOptions.Urls.Add(lRawUrl)
          lHost = Microsoft.Owin.Hosting.WebApp.Start(lStartOptions, Sub(pAppBuilder) Call New HttpServerEndpointConfigurator(New HttpServiceEndpointConfigurationGroup(False, HttpAuthenticationMethod.None, Nothing, Nothing)).Configure(pAppBuilder))
          Hosts.Add(lHost)
        End If

        'HTTPS
        If .EnableHttps = True Then
          lRawUrl = String.Format("https://+")
          If .HttpsPort <> Web.WebSupporter.GetDefaultPort(Web.WebProtocol.Https) Then lRawUrl &= ":" & .HttpsPort.ToString()
          lStartOptions = New StartOptions()
          lStartOptions.Urls.Add(lRawUrl)
          lHost = Microsoft.Owin.Hosting.WebApp.Start(lStartOptions, Sub(pAppBuilder) Call New HttpServerEndpointConfigurator(New HttpServiceEndpointConfigurationGroup(False, HttpAuthenticationMethod.None, Nothing, Nothing)).Configure(pAppBuilder))
          Hosts.Add(lHost)
        End If

      End With

    End Sub

    Friend Shared Sub StopServer()

      LogWriter.WriteDebug("Stopping HTTP Server.")

      For Each lHost In Hosts
        lHost.Dispose()
      Next
      Hosts.Clear()

      HttpServer.Configuration = Nothing

      LogWriter.WriteDebug("HTTP Server stopped.")

    End Sub

    Friend Shared Function GetAzureAdCallbackUrl(pDirectory As Persistency.Entities.AzureAdUserDirectory) As String
      With Persistency.Entities.ServerConfiguration.Read()
        Return "https://" & .FullyQualifiedDomainName & If(.HttpsPort = Web.WebSupporter.GetDefaultPort(Web.WebProtocol.Https), String.Empty, ":" & .HttpsPort.ToString()) & "/" & pDirectory.CallbackUrlFolder
      End With
    End Function

    Friend Shared Function GetAzureAdOriginalServiceUrlClaimName() As String
      Return "QuabeTor.OriginalServiceUrl"
    End Function

    Friend Shared Function GetEndpointConfiguration(pUrlFolder As String) As HttpServiceEndpointConfiguration

      For Each lConfiguration In HttpServer.Configuration.ServiceEndpointConfigurations
        If lConfiguration.UrlFolder.ToLower() = pUrlFolder.ToLower() Then
          Return lConfiguration
        End If
      Next

      'Not found
      Return Nothing

    End Function

    Protected Class HttpServerEndpointConfigurator

      Private ReadOnly Property ConfigurationGroup As HttpServiceEndpointConfigurationGroup = Nothing

      Friend Sub New(pConfigurationGroup As HttpServiceEndpointConfigurationGroup)
        ConfigurationGroup = pConfigurationGroup
      End Sub

      Friend Sub Configure(pAppBuilder As IAppBuilder)
        Dim lConfig As HttpConfiguration = Nothing

        If Runtime.RuntimeContext.IsDebugModeEnabled = True Then

          'Use exception logging
          pAppBuilder.Use(Of HttpGlobalExceptionHandler)()

        End If

        With pAppBuilder

          'Load HTTP configuration and configure routes
          lConfig = New HttpConfiguration()

          'Enable CORS
          If ConfigurationGroup.AllowsCors = True Then .UseCors(Microsoft.Owin.Cors.CorsOptions.AllowAll)

          'Configure authentication
          Dim lListener = CType(.Properties("System.Net.HttpListener"), HttpListener)
          Select Case ConfigurationGroup.AuthenticationMethod

            Case HttpAuthenticationMethod.None, HttpAuthenticationMethod.AccessKey, HttpAuthenticationMethod.CustomWithLoginPage
              'Allow anonymous access
              lListener.AuthenticationSchemes = AuthenticationSchemes.Anonymous

            Case HttpAuthenticationMethod.Custom, HttpAuthenticationMethod.CustomSaasEditionAdmin
              'Allow basic access - processing is implemented in service
              lListener.AuthenticationSchemes = AuthenticationSchemes.Basic

            Case HttpAuthenticationMethod.Windows
              'Allow integrated windows authentication
              lListener.AuthenticationSchemes = AuthenticationSchemes.IntegratedWindowsAuthentication

            Case HttpAuthenticationMethod.AzureAd
              'Allow anonymous, but need to RedirectOnLoginPageScheme using challenge below. This is to avoid that the fallback response type is basic and credentials are obtained (which is not what we want here).
              lListener.AuthenticationSchemes = AuthenticationSchemes.Anonymous

              Dim lWrapperDirectory = ConfigurationGroup.AuthenticationUserDirectory.CastAs(Of Persistency.Entities.AzureAdUserDirectory)()

              Dim lCookieOptions = New CookieAuthenticationOptions()

              'Some setup code not provided in VS template content for OWIN.
              pAppBuilder.SetDefaultSignInAsAuthenticationType("Cookies")
              pAppBuilder.UseCookieAuthentication(lCookieOptions)

              'Use the cookie middleware to validate credentials from AAD.
              pAppBuilder.UseOpenIdConnectAuthentication(
                New OpenIdConnectAuthenticationOptions() With
                  {
                    .ClientId = lWrapperDirectory.ClientId,
                    .Authority = "https://login.microsoftonline.com/" & lWrapperDirectory.TenantId & "/v2.0",
                    .RedirectUri = If(lWrapperDirectory.HasCustomCallbackUrl, lWrapperDirectory.CustomCallbackUrl, HttpServer.GetAzureAdCallbackUrl(lWrapperDirectory)),
                    .PostLogoutRedirectUri = "about:blank",
                    .Scope = "openid profile",
                    .ResponseType = "id_token",
                    .ResponseMode = "form_post",
                    .MetadataAddress = "https://login.microsoftonline.com/" & lWrapperDirectory.TenantId & "/v2.0/.well-known/openid-configuration?appid=" & lWrapperDirectory.ClientId.ToString(),
                    .TokenValidationParameters = New TokenValidationParameters() With
                      {
                        .ValidateIssuer = False, 'disabled for use of multiple identity providers
                        .ValidateSignatureLast = False 'disabled for use of multiple identity providers
                      },
                    .Notifications = New OpenIdConnectAuthenticationNotifications() With
                      {
                        .SecurityTokenValidated =
                          Function(pNotification As SecurityTokenValidatedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions))

                            'Unprotect state to verify if original service URL was saved
                            Dim lState As AuthenticationProperties = pNotification.Options.StateDataFormat.Unprotect( _
                              pNotification.ProtocolMessage.State.Split("="c).Last()
                            )

                            If lState.Dictionary.ContainsKey(HttpServer.GetAzureAdOriginalServiceUrlClaimName()) Then
                              'Copy claim from state to identity
                              pNotification.AuthenticationTicket.Identity.AddClaim( _
                                New System.Security.Claims.Claim(HttpServer.GetAzureAdOriginalServiceUrlClaimName(), lState.Dictionary(HttpServer.GetAzureAdOriginalServiceUrlClaimName()), GetType(String).Name)
                              )
                            End If

                            Return Task.FromResult(0)

                          End Function,
                        .RedirectToIdentityProvider =
                          Function(pNotification As RedirectToIdentityProviderNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions))

                            'We know the exact endpoint at this point, so this is good time to save the original service URL to state
                            Dim lState As AuthenticationProperties = pNotification.Options.StateDataFormat.Unprotect( _
                               pNotification.ProtocolMessage.State.Split("="c).Last()
                            )
                            lState.Dictionary.Add(HttpServer.GetAzureAdOriginalServiceUrlClaimName(), pNotification.Request.Uri.ToString())
                            pNotification.ProtocolMessage.State = pNotification.ProtocolMessage.State.Split("="c).First() & "=" & pNotification.Options.StateDataFormat.Protect(lState)

                            Return Task.FromResult(0)

                          End Function,
                        .MessageReceived =
                          Function(pNotification As MessageReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions))
                            Return Task.FromResult(0)
                          End Function,
                        .AuthenticationFailed =
                          Function(pNotification As AuthenticationFailedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions))

                            'Unprotect state to verify if original service URL was saved
                            Dim lState As AuthenticationProperties = pNotification.Options.StateDataFormat.Unprotect( _
                               pNotification.ProtocolMessage.State.Split("="c).Last()
                            )

                            If pNotification.Exception IsNot Nothing Then
                              LogWriter.WriteException(pNotification.Exception, "")
                            End If

                            If lState.Dictionary.ContainsKey(HttpServer.GetAzureAdOriginalServiceUrlClaimName()) Then

                              'Handle failure and redirect user
                              pNotification.HandleResponse()
                              pNotification.Response.Redirect(lState.Dictionary(HttpServer.GetAzureAdOriginalServiceUrlClaimName()))

                            End If

                            Return Task.FromResult(0)

                          End Function
                      }
                  }
              )

            Case HttpAuthenticationMethod.IdentityProvider

              'Anonymous access, but also add an identity provider. However, in case of basic authentication, we do call the identity provider.
              lListener.AuthenticationSchemes = AuthenticationSchemes.Anonymous
              ConfigurationGroup.AuthenticationIdentityProvider.ConfigureHttpServer(pAppBuilder, ConfigurationGroup)

          End Select

          'Note: binding attribute routes does not cover standard routing. We use both standard routes and attribute routing to use the names of the methods in the URL.
          'Use standard routes for all requests to the controller
          Dim lRoute = lConfig.Routes.MapHttpRoute("catch-all", "{*url}")
          lRoute.Defaults.Add("controller", "HttpServer")
          lRoute.Defaults.Add("action", "ProcessRequest")

        End With

        'Add metric logging
        pAppBuilder.Use(Of HttpMetricLoggingMiddleware)()

        'Add API service
        pAppBuilder.UseWebApi(lConfig)

      End Sub

    End Class

  End Class
End Namespace
