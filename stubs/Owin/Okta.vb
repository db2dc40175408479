' Stand-in for Okta.AspNet (OktaMvcOptions, LoginMode, UseOktaMvc), a sign-in service that is not
' rebuilt: the options become those of the OpenID Connect stand-in (code flow against the Okta
' authorization server), with OpenIdConnectEvents as its notifications.
Imports System.Runtime.CompilerServices
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Owin

Namespace Okta.AspNet

  Public Enum LoginMode
    OktaHosted
  End Enum

  Public Class OktaMvcOptions
    Public Property OktaDomain As String
    Public Property AuthorizationServerId As String = "default"
    Public Property ClientId As String
    Public Property ClientSecret As String
    Public Property RedirectUri As String
    Public Property GetClaimsFromUserInfoEndpoint As Boolean
    Public Property LoginMode As LoginMode = LoginMode.OktaHosted
    Public Property Scope As IList(Of String) = New List(Of String) From {"openid", "profile"}
    Public Property OpenIdConnectEvents As New OpenIdConnectAuthenticationNotifications()
  End Class

  Public Module OktaMiddlewareExtensions

    <Extension()>
    Public Function UseOktaMvc(pAppBuilder As IAppBuilder, pOptions As OktaMvcOptions) As IAppBuilder
      Return pAppBuilder.UseOpenIdConnectAuthentication(New OpenIdConnectAuthenticationOptions() With {
        .Authority = pOptions.OktaDomain.TrimEnd("/"c) & "/oauth2/" & pOptions.AuthorizationServerId,
        .ClientId = pOptions.ClientId, .ClientSecret = pOptions.ClientSecret, .RedirectUri = pOptions.RedirectUri,
        .Scope = String.Join(" ", pOptions.Scope), .ResponseType = "code", .RedeemCode = True,
        .Notifications = pOptions.OpenIdConnectEvents
      })
    End Function

  End Module

End Namespace
