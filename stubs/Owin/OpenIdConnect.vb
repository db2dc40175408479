' Stand-in for Microsoft.Owin.Security.OpenIdConnect (its options, notifications and
' UseOpenIdConnectAuthentication). OpenID Connect sign-in is a sign-in service and is not rebuilt:
' a 401 is turned into a redirect to the provider (Authority) with the protected state, through
' RedirectToIdentityProvider, and a callback to RedirectUri raises MessageReceived, then
' SecurityTokenReceived or AuthorizationCodeReceived, and ends in AuthenticationFailed, since no
' metadata is fetched, no code is redeemed and no token is validated here. No one is signed in.
Imports System.Runtime.CompilerServices
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Microsoft.IdentityModel.Tokens
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Notifications
Imports Microsoft.Owin.Security.OpenIdConnect

Namespace Microsoft.Owin.Security.OpenIdConnect

  Public Class OpenIdConnectAuthenticationOptions
    Public Property AuthenticationType As String = "OpenIdConnect"
    Public Property ClientId As String
    Public Property ClientSecret As String
    Public Property Authority As String
    Public Property MetadataAddress As String
    Public Property RedirectUri As String
    Public Property PostLogoutRedirectUri As String
    Public Property Scope As String
    Public Property ResponseType As String
    Public Property ResponseMode As String
    Public Property RedeemCode As Boolean
    Public Property UsePkce As Boolean
    Public Property SaveTokens As Boolean
    Public Property TokenValidationParameters As TokenValidationParameters
    Public Property Notifications As New OpenIdConnectAuthenticationNotifications()
    Public Property StateDataFormat As ISecureDataFormat(Of AuthenticationProperties) = New PropertiesDataFormat()
  End Class

  Public Class AuthorizationCodeReceivedNotification
    Inherits MessageReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions)
  End Class

  Public Class TokenResponseReceivedNotification
    Inherits MessageReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions)
  End Class

  ''' <summary>The code's handlers; each one left unset does nothing.</summary>
  Public Class OpenIdConnectAuthenticationNotifications
    Public Property MessageReceived As Func(Of MessageReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task) = Function(pNotification) Task.CompletedTask
    Public Property SecurityTokenReceived As Func(Of SecurityTokenReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task) = Function(pNotification) Task.CompletedTask
    Public Property AuthorizationCodeReceived As Func(Of AuthorizationCodeReceivedNotification, Task) = Function(pNotification) Task.CompletedTask
    Public Property TokenResponseReceived As Func(Of TokenResponseReceivedNotification, Task) = Function(pNotification) Task.CompletedTask
    Public Property SecurityTokenValidated As Func(Of SecurityTokenValidatedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task) = Function(pNotification) Task.CompletedTask
    Public Property RedirectToIdentityProvider As Func(Of RedirectToIdentityProviderNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task) = Function(pNotification) Task.CompletedTask
    Public Property AuthenticationFailed As Func(Of AuthenticationFailedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task) = Function(pNotification) Task.CompletedTask
  End Class

  Friend Class OpenIdConnectAuthenticationMiddleware
    Inherits OwinMiddleware

    Private ReadOnly Options As OpenIdConnectAuthenticationOptions

    Friend Sub New(pNext As OwinMiddleware, pOptions As OpenIdConnectAuthenticationOptions)
      MyBase.New(pNext)
      Options = pOptions
    End Sub

    Public Overrides Async Function Invoke(pContext As IOwinContext) As Task
      If Not String.IsNullOrEmpty(Options.RedirectUri) AndAlso String.Equals(New Uri(Options.RedirectUri).AbsolutePath.TrimEnd("/"c), pContext.Request.Uri.AbsolutePath.TrimEnd("/"c), StringComparison.OrdinalIgnoreCase) Then
        Await ReceiveCallback(pContext)
        Return
      End If

      Await [Next].Invoke(pContext)

      If pContext.Response.StatusCode = 401 Then Await ApplyChallenge(pContext)
    End Function

    ''' <summary>Acts on a 401 that challenges this middleware's type, or that challenges none.</summary>
    Private Async Function ApplyChallenge(pContext As IOwinContext) As Task
      Dim lChallengeTypes As String() = pContext.Authentication.ChallengeTypes
      Dim lProperties As AuthenticationProperties = If(pContext.Authentication.ChallengeProperties, New AuthenticationProperties())
      Dim lNotification As RedirectToIdentityProviderNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions) = Nothing

      If lChallengeTypes IsNot Nothing AndAlso Not lChallengeTypes.Contains(Options.AuthenticationType, StringComparer.OrdinalIgnoreCase) Then Return
      If String.IsNullOrEmpty(lProperties.RedirectUri) Then lProperties.RedirectUri = pContext.Request.Uri.ToString()

      lNotification = New RedirectToIdentityProviderNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions) With {
        .Request = pContext.Request, .Response = pContext.Response, .Options = Options,
        .ProtocolMessage = New OpenIdConnectMessage() With {
          .IssuerAddress = Options.Authority, .ClientId = Options.ClientId, .RedirectUri = Options.RedirectUri, .Scope = Options.Scope,
          .ResponseType = Options.ResponseType, .ResponseMode = Options.ResponseMode,
          .State = "OpenIdConnect.AuthenticationProperties=" & Options.StateDataFormat.Protect(lProperties)
        }
      }
      Await Options.Notifications.RedirectToIdentityProvider(lNotification)
      If lNotification.Handled Then Return

      pContext.Response.Body.SetLength(0)
      pContext.Response.Redirect(lNotification.ProtocolMessage.CreateAuthenticationRequestUrl())
    End Function

    Private Async Function ReceiveCallback(pContext As IOwinContext) As Task
      Dim lMessage As New OpenIdConnectMessage(If(pContext.Request.Method = "POST", pContext.Request.ReadForm(), pContext.Request.Query).ToNameValueCollection())
      Dim lReceived As MessageReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions) = Nothing
      Dim lFailed As AuthenticationFailedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions) = Nothing

      lReceived = New MessageReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions) With {.Request = pContext.Request, .Response = pContext.Response, .Options = Options, .ProtocolMessage = lMessage}
      Await Options.Notifications.MessageReceived(lReceived)
      If lReceived.Handled Then Return

      If Not String.IsNullOrEmpty(lMessage.IdToken) Then
        lReceived = New SecurityTokenReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions) With {.Request = pContext.Request, .Response = pContext.Response, .Options = Options, .ProtocolMessage = lMessage}
        Await Options.Notifications.SecurityTokenReceived(CType(lReceived, SecurityTokenReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions)))
        If lReceived.Handled Then Return
      End If

      If Not String.IsNullOrEmpty(lMessage.Code) Then
        lReceived = New AuthorizationCodeReceivedNotification() With {.Request = pContext.Request, .Response = pContext.Response, .Options = Options, .ProtocolMessage = lMessage}
        Await Options.Notifications.AuthorizationCodeReceived(CType(lReceived, AuthorizationCodeReceivedNotification))
        If lReceived.Handled Then Return
      End If

      lFailed = New AuthenticationFailedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions) With {
        .Request = pContext.Request, .Response = pContext.Response, .Options = Options, .ProtocolMessage = lMessage,
        .Exception = New SecurityTokenValidationException(If(lMessage.Error, "The sign-in stand-in validates no token."))
      }
      Await Options.Notifications.AuthenticationFailed(lFailed)
      If Not lFailed.Handled Then Throw lFailed.Exception
    End Function

  End Class

End Namespace

Namespace Owin

  Public Module OpenIdConnectAuthenticationExtensions

    <Extension()>
    Public Function UseOpenIdConnectAuthentication(pAppBuilder As IAppBuilder, pOptions As OpenIdConnectAuthenticationOptions) As IAppBuilder
      Return AppBuilder.Add(pAppBuilder, Function(pNext) New OpenIdConnectAuthenticationMiddleware(pNext, pOptions))
    End Function

  End Module

End Namespace
