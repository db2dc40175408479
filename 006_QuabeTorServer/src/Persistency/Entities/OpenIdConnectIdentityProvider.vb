' Configures OpenID Connect sign-in for one identity provider and turns the resulting claims into
' an application user. The Type setting picks one of three OWIN middleware setups, each fed from
' the persisted Domain, ClientId, ClientSecret and scope settings. A login starts in
' GetAuthenticationResponse, which issues a challenge and a 401. The RedirectToIdentityProvider
' hook then stores the requested URL inside the protected state, SecurityTokenValidated copies it
' back as a claim, and GetAuthenticationRedirectResponse answers with a 302 to it. The overrides
' ValidateIdentity, GetAuthenticationId, ConvertPrincipalToIdentityProviderUser,
' DoesIdentityProviderUserHaveAccess and SetUserProperties read the signed-in principal, using the
' configured claim names.
Option Explicit On

Imports Microsoft.VisualBasic
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Microsoft.IdentityModel.Tokens
Imports Microsoft.Owin
Imports Owin
Imports Okta.AspNet
Imports System.IdentityModel.Tokens.Jwt
Imports System.Text.RegularExpressions

Namespace Persistency.Entities
''' <summary>
''' Settings marked EntityProperty are persisted members of the entity; everything else here derives
''' behaviour from them at middleware setup time or when a signed-in principal is processed.
''' </summary>
Friend Class OpenIdConnectIdentityProvider
  Inherits IdentityProvider

  ''' <summary>
  ''' Selects which branch of ConfigureHttpServer registers middleware; a value outside the enum
  ''' registers nothing.
  ''' </summary>
  <EntityProperty()>
  Friend Property Type As OpenIdConnectIdentityProviderType = OpenIdConnectIdentityProviderType.Generic

  <EntityProperty()>
  Friend Property Domain As String = String.Empty

  ''' <summary>
  ''' Only the Okta case reads this, and only when it is non-empty; otherwise the library's default
  ''' authorization server applies.
  ''' </summary>
  <EntityProperty()>
  Friend Property AuthorizationServerId As String = String.Empty

  <EntityProperty()>
  Friend Property ClientId As String = String.Empty

  ''' <summary>
  ''' Marked as an internal secret and stored encrypted; the Keycloak and Okta cases pass its plain
  ''' text to the middleware, while the Generic case does not use it.
  ''' </summary>
  <EntityProperty(EntityPropertyFeature.InternalSecret)>
  Friend Property ClientSecret As Data.EncryptedString = Data.EncryptedString.FromPlainText(String.Empty)

  ''' <summary>
  ''' Compared in ValidateIdentity with the token's iss claim, because the middleware's own issuer
  ''' check is switched off.
  ''' </summary>
  <EntityProperty()>
  Friend Property Issuer As String = String.Empty

  ''' <summary>
  ''' Space-separated scopes appended after the fixed "openid profile email" in the Generic and
  ''' Keycloak cases; the Okta case ignores it.
  ''' </summary>
  <EntityProperty()>
  Friend Property CustomScopes As String = String.Empty

  ''' <summary>
  ''' When true, the Keycloak case points the middleware at the well-known discovery document under
  ''' Domain.
  ''' </summary>
  <EntityProperty()>
  Friend Property QueryMetadata As Boolean = False

  ''' <summary>
  ''' The claim-name settings are matched against lower-cased claim types in
  ''' ConvertPrincipalToIdentityProviderUser, so they should themselves be lower case to match.
  ''' </summary>
  <EntityProperty()>
  Friend Property UserIdClaimName As String = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier"

  <EntityProperty()>
  Friend Property UserNameClaimName As String = "name"

  <EntityProperty()>
  Friend Property UserEMailAddressClaimName As String = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress"

  ''' <summary>
  ''' Besides naming the claim collected as groups, in the Keycloak case this value is also the key
  ''' looked up under the access token's resource_access object.
  ''' </summary>
  <EntityProperty()>
  Friend Property UserGroupsClaimName As String = "https://www.quabetor.com/groups"

  ''' <summary>
  ''' The three rules are evaluated in SetUserProperties with a single parameter named "IdpUser"
  ''' bound to the identity provider user; Nothing skips the corresponding user setting.
  ''' </summary>
  <EntityProperty()>
  Friend Property LanguageCodeRule As Expression = Nothing

  <EntityProperty()>
  Friend Property TimeZoneRule As Expression = Nothing

  <EntityProperty()>
  Friend Property CultureRule As Expression = Nothing

  ''' <summary>
  ''' Adds messages to the base validation result without stopping at the first one, so one bad
  ''' value can yield several messages.
  ''' </summary>
  Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)

    If Me.Name = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))

    If Me.Name.Contains(" ") Then pResult.AddValidationMessage(Me.CreatePropertyMustHaveCorrectFormatValidationMessage(NameOf(Name)))

    ' Only ASCII letters and digits pass, which keeps Name usable as a URL path segment in
    ' GetCallbackUrlFolder. An empty name also fails here, because the pattern needs at least one
    ' character, so it gets both an empty and a format message. "My Idp" gets two format messages:
    ' one from the space test and one from this pattern.
    If Not Regex.IsMatch(Me.Name, "^[a-zA-Z0-9]+$") Then
      pResult.AddValidationMessage(Me.CreatePropertyMustHaveCorrectFormatValidationMessage(NameOf(Name)))
    End If

    ' These settings are required for every provider type, including ClientSecret for the Generic
    ' case that never sends it.
    If Me.Domain = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Domain)))
    If Me.Issuer = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Issuer)))
    If Me.ClientId = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(ClientId)))
    If Me.ClientSecret.PlainText = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(ClientSecret)))
    If Me.UserIdClaimName = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(UserIdClaimName)))
    If Me.UserNameClaimName = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(UserNameClaimName)))
    If Me.UserEMailAddressClaimName = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(UserEMailAddressClaimName)))
    If Me.UserGroupsClaimName = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(UserGroupsClaimName)))
  End Sub

  ''' <summary>
  ''' Each provider gets its own callback path segment from its Name; the validated alphanumeric
  ''' name passes through the encoding unchanged.
  ''' </summary>
  Friend Overrides Function GetCallbackUrlFolder() As String
    Return $"AuthenticationCallback/OpenIdConnect/{Web.WebSupporter.EncodeUriComponent(Me.Name)}"
  End Function

  ''' <summary>
  ''' One constant serves two roles: it is the key in the AuthenticationProperties dictionary
  ''' carried through the state, and it is the claim type later read by
  ''' GetAuthenticationRedirectResponse.
  ''' </summary>
  Private Function GetOriginalServiceUrlClaimName() As String
    Return "https://www.quabetor.com/OriginalServiceUrl"
  End Function

  ''' <summary>
  ''' Uses the first claim whose type is exactly "nonce" as the authentication id; a principal
  ''' without one raises an exception rather than returning an empty id.
  ''' </summary>
  Protected Overrides Function GetAuthenticationId(pPrincipal As System.Security.Principal.IPrincipal) As String
    For Each lClaim As System.Security.Claims.Claim In CType(pPrincipal.Identity, System.Security.Claims.ClaimsIdentity).Claims
      If lClaim.Type = "nonce" Then
        Return lClaim.Value
      End If
    Next

    Throw New Exception("The claim 'nonce' could not be found in the given claims identity.")
  End Function

  ''' <summary>
  ''' Builds the provider user in one pass over the claims, then fails if any of id, name or mail
  ''' address is missing. Groups are optional and may end up empty.
  ''' </summary>
  Protected Overrides Function ConvertPrincipalToIdentityProviderUser(pPrincipal As System.Security.Principal.IPrincipal) As IdentityProvider.IdentityProviderUser
    Dim lIdpUser As New IdentityProviderUser()
    Dim lGroupList As New List(Of String)

    RuntimeContext.OidcLogWriter.WriteDebug($"{NameOf(UserIdClaimName)}={Me.UserIdClaimName}")
    RuntimeContext.OidcLogWriter.WriteDebug($"{NameOf(UserNameClaimName)}={Me.UserNameClaimName}")
    RuntimeContext.OidcLogWriter.WriteDebug($"{NameOf(UserEMailAddressClaimName)}={Me.UserEMailAddressClaimName}")
    RuntimeContext.OidcLogWriter.WriteDebug($"{NameOf(UserGroupsClaimName)}={Me.UserGroupsClaimName}")

    ' The warnings only log; processing continues with the configured names as they are.
    If Me.UserIdClaimName <> Me.UserIdClaimName.ToLower Then RuntimeContext.OidcLogWriter.WriteWarning($"{NameOf(UserIdClaimName)}={Me.UserIdClaimName} should be lower case.")
    If Me.UserNameClaimName <> Me.UserNameClaimName.ToLower Then RuntimeContext.OidcLogWriter.WriteWarning($"{NameOf(UserNameClaimName)}={Me.UserNameClaimName} should be lower case.")
    If Me.UserEMailAddressClaimName <> Me.UserEMailAddressClaimName.ToLower Then RuntimeContext.OidcLogWriter.WriteWarning($"{NameOf(UserEMailAddressClaimName)}={Me.UserEMailAddressClaimName} should be lower case.")
    If Me.UserGroupsClaimName <> Me.UserGroupsClaimName.ToLower Then RuntimeContext.OidcLogWriter.WriteWarning($"{NameOf(UserGroupsClaimName)}={Me.UserGroupsClaimName} should be lower case.")

    ' Claim types are lower-cased before comparison, so a claim "Name" matches a configured
    ' "name". When a type occurs more than once, the last value wins for Id, Name and
    ' EMailAddress, while every occurrence is added to the groups, duplicates included.
    With CType(pPrincipal.Identity, System.Security.Claims.ClaimsIdentity)
      For Each lClaim As System.Security.Claims.Claim In .Claims
        RuntimeContext.OidcLogWriter.WriteDebug($"Checking claim {lClaim.ToString}. .{NameOf(lClaim.Type)}={lClaim.Type}")
        If lClaim.Type.ToLower = Me.UserIdClaimName Then
          lIdpUser.Id = lClaim.Value
          RuntimeContext.OidcLogWriter.WriteDebug($"Setting .Id to {lClaim.Value}")
        End If
        If lClaim.Type.ToLower = Me.UserNameClaimName Then
          lIdpUser.Name = lClaim.Value
          RuntimeContext.OidcLogWriter.WriteDebug($"Setting .Name to {lClaim.Value}")
        End If
        ' Unlike the other three, this comparison lower-cases the configured name as well, so the
        ' mail claim matches regardless of the case of its setting.
        If lClaim.Type.ToLower = Me.UserEMailAddressClaimName.ToLower Then
          lIdpUser.EMailAddress = lClaim.Value
          RuntimeContext.OidcLogWriter.WriteDebug($"Setting .EMailAddress to {lClaim.Value}")
        End If
        If lClaim.Type.ToLower = Me.UserGroupsClaimName Then
          lGroupList.Add(lClaim.Value)
          RuntimeContext.OidcLogWriter.WriteDebug($"Adding to {lClaim.Value} to Groups")
        End If
      Next
    End With

    ' Groups is always assigned an array here, possibly empty, so the access and administrator
    ' checks later can call Contains without a null check.
    lIdpUser.Groups = lGroupList.ToArray()

    RuntimeContext.OidcLogWriter.WriteDebug("Property values follow")
    For Each lPropertyValue As KeyValuePair(Of String, String) In lIdpUser.PropertyValuesByName
      RuntimeContext.OidcLogWriter.WriteDebug($"Property {lPropertyValue.Key}={lPropertyValue.Value}")
    Next

    If lIdpUser.Groups Is Nothing Then
      RuntimeContext.OidcLogWriter.WriteDebug(".Groups is nothing")
    Else
      If lIdpUser.Groups.Count = 0 Then
        RuntimeContext.OidcLogWriter.WriteDebug(".Groups is empty")
      Else
        RuntimeContext.OidcLogWriter.WriteDebug($".Groups={String.Join(",", lIdpUser.Groups)}")
      End If
    End If

    ' Presence is tested through the PropertyValuesByName keys of the property names. A missing
    ' claim therefore raises an exception that names the configured claim, not the property.
    If Not lIdpUser.PropertyValuesByName.ContainsKey(NameOf(lIdpUser.Id)) Then
      Throw New Exception($"The claim '{Me.UserIdClaimName}' ({NameOf(lIdpUser.Id)}) was not provided in the token.")
    End If

    If Not lIdpUser.PropertyValuesByName.ContainsKey(NameOf(lIdpUser.Name)) Then
      Throw New Exception($"The claim '{Me.UserNameClaimName}' ({NameOf(lIdpUser.Name)}) was not provided in the token.")
    End If

    If Not lIdpUser.PropertyValuesByName.ContainsKey(NameOf(lIdpUser.EMailAddress)) Then
      Throw New Exception($"The claim '{Me.UserEMailAddressClaimName}' ({NameOf(lIdpUser.EMailAddress)}) was not provided in the token.")
    End If

    Return lIdpUser
  End Function

  ''' <summary>
  ''' Grants access as soon as one mapped group name is found among the user's groups. With no group
  ''' mappings the result is always False. Contains on the string array compares exactly, so letter
  ''' case must agree.
  ''' </summary>
  Protected Overrides Function DoesIdentityProviderUserHaveAccess(pIdpUser As IdentityProvider.IdentityProviderUser) As Boolean
    For Each lGroupMapping As IdentityProviderGroupMapping In Me.GroupMappings
      If pIdpUser.Groups.Contains(lGroupMapping.IdentityProviderGroupName) Then Return True
    Next

    Return False
  End Function

  ''' <summary>
  ''' The administrator loop can only promote: it sets Administrator on the first matching
  ''' administrator mapping and never resets the type otherwise. The rule blocks run independently,
  ''' each only when its rule is set.
  ''' </summary>
  Protected Overrides Sub SetUserProperties(pUser As User, pIdpUser As IdentityProvider.IdentityProviderUser)
    Dim lTimeZoneRuleResult As Object = Nothing
    Dim lCultureRuleResult As Object = Nothing

    With Me
      For Each lGroupMapping As IdentityProviderGroupMapping In Me.GroupMappings
        If lGroupMapping.UsersOfThisGroupAreAdministrators Then
          If pIdpUser.Groups.Contains(lGroupMapping.IdentityProviderGroupName) Then
            pUser.Type = Security.UserType.Administrator
            Exit For
          End If
        End If
      Next

      ' The rule result is used as a Language code filter; when no Language has that code,
      ' FirstOrDefault yields Nothing and the user's language is overwritten with Nothing.
      If Not Me.LanguageCodeRule Is Nothing Then
        pUser.Language = RuntimeContext.Repository.QueryEntities(Of Language)(New Querying.EntityPropertyQueryCondition("Code", Querying.EntityPropertyQueryOperator.Equals, Me.LanguageCodeRule.EvaluateScalar(Of String)(New Expression.ExpressionParameterValue("IdpUser", pIdpUser)))).FirstOrDefault()
      End If

      ' Accepts either a TimeZoneInfo or a string time-zone id; any other result type leaves the
      ' user's time zone untouched.
      If Not Me.TimeZoneRule Is Nothing Then
        lTimeZoneRuleResult = Me.TimeZoneRule.EvaluateScalar(New Expression.ExpressionParameterValue("IdpUser", pIdpUser))

        If TypeOf lTimeZoneRuleResult Is TimeZoneInfo Then pUser.TimeZone = CType(lTimeZoneRuleResult, TimeZoneInfo)
        ' FindSystemTimeZoneById throws for an id unknown to the operating system, which aborts
        ' SetUserProperties.
        If TypeOf lTimeZoneRuleResult Is String Then pUser.TimeZone = TimeZoneInfo.FindSystemTimeZoneById(lTimeZoneRuleResult.ToString)
      End If

      ' Accepts a CultureInfo or a numeric culture identifier converted to Int32; string results
      ' are ignored, and an unknown identifier makes GetCultureInfo throw.
      If Not Me.CultureRule Is Nothing Then
        lCultureRuleResult = Me.CultureRule.EvaluateScalar(New Expression.ExpressionParameterValue("IdpUser", pIdpUser))

        If TypeOf lCultureRuleResult Is Globalization.CultureInfo Then pUser.Culture = DirectCast(lCultureRuleResult, Globalization.CultureInfo)
        If Data.TypeSupporter.IsOfNumericType(lCultureRuleResult) Then pUser.Culture = Globalization.CultureInfo.GetCultureInfo(Convert.ToInt32(lCultureRuleResult))
      End If
    End With
  End Sub

  ''' <summary>
  ''' Only the first iss claim decides: a match returns True, a mismatch returns False at once. A
  ''' principal without iss raises an exception.
  ''' </summary>
  Protected Overrides Function ValidateIdentity(pIdentity As System.Security.Principal.IIdentity) As Boolean
    For Each lClaim As System.Security.Claims.Claim In CType(pIdentity, System.Security.Claims.ClaimsIdentity).Claims
      If lClaim.Type = "iss" Then
        ' Both sides pass through Uri normalisation and lower-casing, so values differing only in
        ' letter case or in the normalised form of the host match. A value that is not an absolute
        ' URI makes the Uri constructor throw.
        If New Uri(lClaim.Value).ToString.ToLower = New Uri(Me.Issuer).ToString.ToLower Then Return True

        Return False
      End If
    Next

    Throw New Exception("The claim 'iss' could not be found in the given claims identity.")
  End Function

  ''' <summary>
  ''' Registers cookie authentication as the default sign-in type before the OpenID Connect
  ''' middleware, so a validated ticket is stored in a cookie. The middleware is added per branch,
  ''' and each branch installs the same state round trip in its notification hooks.
  ''' </summary>
  Friend Overrides Sub ConfigureHttpServer(pAppBuilder As Owin.IAppBuilder, pEndpointConfigurationGroup As Http.HttpServiceEndpointConfigurationGroup)
    Dim lGenericOptions As OpenIdConnectAuthenticationOptions = Nothing
    Dim lOktaOptions As OktaMvcOptions = Nothing

    Select Case Me.Type
      Case OpenIdConnectIdentityProviderType.Generic
        lGenericOptions = New OpenIdConnectAuthenticationOptions()
        pAppBuilder.SetDefaultSignInAsAuthenticationType(CookieAuthenticationDefaults.AuthenticationType)
        pAppBuilder.UseCookieAuthentication(New CookieAuthenticationOptions())

        With lGenericOptions
          .ClientId = Me.ClientId
          .Authority = String.Concat("https://", Me.Domain)
          ' The redirect URI uses the port of the first endpoint configuration; First throws if
          ' the group has none.
          .RedirectUri = Me.GetCallbackUrl(pEndpointConfigurationGroup.Configurations.First().Port)
          .PostLogoutRedirectUri = "about:blank"
          ' CustomScopes "groups offline" gives "openid profile email groups offline"; an empty
          ' value adds nothing, not even a trailing space.
          .Scope = String.Concat("openid profile", Space(1), "email", If(Me.CustomScopes = String.Empty, String.Empty, String.Concat(Space(1), Me.CustomScopes)))
          ' The implicit flow returns the id token directly in a form post, so this case needs no
          ' code redemption and no client secret.
          .ResponseType = "id_token" ' OpenIdConnectResponseType.IdToken
          .ResponseMode = "form_post"
          .TokenValidationParameters = New TokenValidationParameters
          ' The middleware skips its issuer check, which is why ValidateIdentity compares the iss
          ' claim against Issuer itself.
          .TokenValidationParameters.ValidateIssuer = False

          .Notifications = New OpenIdConnectAuthenticationNotifications() With
            {
              .MessageReceived = Function(pNotification)
                                   RuntimeContext.OidcLogWriter.WriteDebug("Generic - MessageReceived")

                                   Return System.Threading.Tasks.Task.FromResult(0)
                                 End Function,
              .SecurityTokenReceived = Function(pNotification)
                                         RuntimeContext.OidcLogWriter.WriteDebug("Generic - SecurityTokenReceived")

                                         Return System.Threading.Tasks.Task.FromResult(0)
                                       End Function,
              .TokenResponseReceived = Function(pNotification)
                                         RuntimeContext.OidcLogWriter.WriteDebug("Generic - TokenResponseReceived")

                                         Return System.Threading.Tasks.Task.FromResult(0)
                                       End Function,
              .AuthorizationCodeReceived = Function(pNotification)
                                             RuntimeContext.OidcLogWriter.WriteDebug("Generic - AuthorizationCodeReceived")

                                             Return System.Threading.Tasks.Task.FromResult(0)
                                           End Function,
              .SecurityTokenValidated = Function(pNotification)
                                          Try
                                            Dim lAuthenticationProperties As AuthenticationProperties = Nothing

                                            ' The returned state has the form "prefix=payload":
                                            ' the part after the last "=" is unprotected to
                                            ' recover the AuthenticationProperties written in
                                            ' RedirectToIdentityProvider. If that carries the
                                            ' original URL, it becomes a claim on the ticket's
                                            ' identity, which GetAuthenticationRedirectResponse
                                            ' later uses.
                                            lAuthenticationProperties = CType(pNotification.Options.StateDataFormat.Unprotect(pNotification.ProtocolMessage.State.Split("="c).Last()), AuthenticationProperties)
                                            If lAuthenticationProperties.Dictionary.ContainsKey(Me.GetOriginalServiceUrlClaimName) Then
                                              pNotification.AuthenticationTicket.Identity.AddClaim(New System.Security.Claims.Claim(Me.GetOriginalServiceUrlClaimName, lAuthenticationProperties.Dictionary(Me.GetOriginalServiceUrlClaimName), GetType(String).Name))
                                            End If

                                            RuntimeContext.OidcLogWriter.WriteDebug($"Generic - IdToken Length={pNotification.ProtocolMessage.IdToken?.Length}")
                                            RuntimeContext.OidcLogWriter.WriteDebug($"Generic - AccessToken Length={pNotification.ProtocolMessage.AccessToken?.Length}")
                                            RuntimeContext.OidcLogWriter.WriteDebug("Generic - SecurityTokenValidated")

                                            Return System.Threading.Tasks.Task.FromResult(0)
                                          Catch ex As Exception
                                            RuntimeContext.OidcLogWriter.WriteDebugException("Generic - SecurityTokenValidated", ex)
                                            Throw
                                          End Try
                                        End Function,
              .RedirectToIdentityProvider = Function(pNotification)
                                              Try
                                                Dim lAuthenticationProperties As AuthenticationProperties = Nothing

                                                ' A response carrying the marker header is handled
                                                ' as final: HandleResponse stops the middleware from
                                                ' turning the 401 into a redirect, so the client
                                                ' gets the plain 401.
                                                If Not pNotification.Response Is Nothing Then
                                                  If pNotification.Response.Headers.ContainsKey("IsFinalQuabeTorUnauthorized") Then
                                                    pNotification.HandleResponse()
                                                    Return System.Threading.Tasks.Task.FromResult(0)
                                                  End If
                                                End If

                                                ' Dictionary.Add throws if the key already exists,
                                                ' which the Catch logs and rethrows.
                                                lAuthenticationProperties = CType(pNotification.Options.StateDataFormat.Unprotect(pNotification.ProtocolMessage.State.Split("="c).Last()), AuthenticationProperties)
                                                lAuthenticationProperties.Dictionary.Add(Me.GetOriginalServiceUrlClaimName, pNotification.Request.Uri.ToString)
                                                ' Re-protects the extended properties and keeps the
                                                ' original prefix before the first "=", so the
                                                ' middleware can still parse the state when the
                                                ' provider echoes it back.
                                                pNotification.ProtocolMessage.State = String.Concat(pNotification.ProtocolMessage.State.Split("="c).First, "=", pNotification.Options.StateDataFormat.Protect(lAuthenticationProperties))

                                                RuntimeContext.OidcLogWriter.WriteDebug("Generic - RedirectToIdentityProvider")

                                                Return System.Threading.Tasks.Task.FromResult(0)
                                              Catch ex As Exception
                                                RuntimeContext.OidcLogWriter.WriteDebugException("Generic - RedirectToIdentityProvider", ex)
                                                Throw
                                              End Try
                                            End Function,
              .AuthenticationFailed = Function(pNotification)
                                        Try
                                          Dim lAuthenticationProperties As AuthenticationProperties = pNotification.Options.StateDataFormat.Unprotect(pNotification.ProtocolMessage.State.Split("="c).Last())

                                          If Not pNotification.Exception Is Nothing Then Http.HttpServer.LogWriter.WriteException(pNotification.Exception, String.Empty)

                                          If lAuthenticationProperties.Dictionary.ContainsKey(Me.GetOriginalServiceUrlClaimName) Then
                                            pNotification.HandleResponse()
                                            pNotification.Response.Redirect(lAuthenticationProperties.Dictionary(Me.GetOriginalServiceUrlClaimName))
                                          End If

                                          RuntimeContext.OidcLogWriter.WriteDebug("Generic - AuthenticationFailed")

                                          Return System.Threading.Tasks.Task.FromResult(0)
                                        Catch ex As Exception
                                          RuntimeContext.OidcLogWriter.WriteDebugException("Generic - AuthenticationFailed", ex)
                                          Throw
                                        End Try
                                      End Function
            }
        End With

        pAppBuilder.UseOpenIdConnectAuthentication(lGenericOptions)

      ' Authorization code flow: the middleware redeems the returned code with the client secret
      ' and a PKCE verifier, and keeps the tokens so the access token is available in
      ' SecurityTokenValidated.
      Case OpenIdConnectIdentityProviderType.Keycloak
        lGenericOptions = New OpenIdConnectAuthenticationOptions()
        pAppBuilder.SetDefaultSignInAsAuthenticationType(CookieAuthenticationDefaults.AuthenticationType)
        pAppBuilder.UseCookieAuthentication(New CookieAuthenticationOptions())

        With lGenericOptions
          .ClientId = Me.ClientId
          .ClientSecret = Me.ClientSecret.PlainText
          .Authority = String.Concat("https://", Me.Domain)
          ' Without QueryMetadata the middleware derives the metadata location from Authority on
          ' its own.
          If Me.QueryMetadata Then .MetadataAddress = $"https://{Me.Domain}/.well-known/openid-configuration"
          .RedeemCode = True
          .UsePkce = True
          .RedirectUri = Me.GetCallbackUrl(pEndpointConfigurationGroup.Configurations.First().Port)
          .PostLogoutRedirectUri = "about:blank"
          .Scope = String.Concat("openid profile", Space(1), "email", If(Me.CustomScopes = String.Empty, String.Empty, String.Concat(Space(1), Me.CustomScopes)))
          .ResponseType = "code" ' OpenIdConnectResponseType.Code
          .ResponseMode = "form_post"
          .TokenValidationParameters = New TokenValidationParameters
          .TokenValidationParameters.ValidateIssuer = False
          .SaveTokens = True

          .Notifications = New OpenIdConnectAuthenticationNotifications() With
              {
                .MessageReceived = Function(pNotification)
                                     RuntimeContext.OidcLogWriter.WriteDebug("Keycloak - MessageReceived")

                                     Return System.Threading.Tasks.Task.FromResult(0)
                                   End Function,
                .SecurityTokenReceived = Function(pNotification)
                                           RuntimeContext.OidcLogWriter.WriteDebug("Keycloak - SecurityTokenReceived")

                                           Return System.Threading.Tasks.Task.FromResult(0)
                                         End Function,
                .TokenResponseReceived = Function(pNotification)
                                           RuntimeContext.OidcLogWriter.WriteDebug("Keycloak - TokenResponseReceived")

                                           Return System.Threading.Tasks.Task.FromResult(0)
                                         End Function,
                .AuthorizationCodeReceived = Function(pNotification)
                                               RuntimeContext.OidcLogWriter.WriteDebug("Keycloak - AuthorizationCodeReceived")

                                               Return System.Threading.Tasks.Task.FromResult(0)
                                             End Function,
                .SecurityTokenValidated = Function(pNotification)
                                            Try
                                              Dim lAccessTokenClaim As System.Security.Claims.Claim = Nothing
                                              Dim lAccessTokenJObject As Newtonsoft.Json.Linq.JToken = Nothing

                                              If pNotification.AuthenticationTicket.Properties.Dictionary.ContainsKey(Me.GetOriginalServiceUrlClaimName) Then
                                                pNotification.AuthenticationTicket.Identity.AddClaim(New System.Security.Claims.Claim(Me.GetOriginalServiceUrlClaimName, pNotification.AuthenticationTicket.Properties.Dictionary(Me.GetOriginalServiceUrlClaimName), GetType(String).Name))
                                              End If

                                              ' ReadJwtToken only decodes the access token; a
                                              ' missing or malformed token throws, and the Catch
                                              ' logs and rethrows the exception.
                                              lAccessTokenClaim = New JwtSecurityTokenHandler().ReadJwtToken(pNotification.ProtocolMessage.AccessToken).Claims.FirstOrDefault(Function(pClaim As System.Security.Claims.Claim) pClaim.Type = "resource_access")
                                              If Not lAccessTokenClaim Is Nothing Then
                                                ' Example: with UserGroupsClaimName "app" and
                                                ' resource_access {"app":{"roles":["a","b"]}},
                                                ' SelectToken returns the roles array. Two claims of
                                                ' type "app" with values "a" and "b" are added,
                                                ' which ConvertPrincipalToIdentityProviderUser then
                                                ' collects as groups. A missing key or roles entry
                                                ' yields Nothing and adds nothing.
                                                lAccessTokenJObject = Newtonsoft.Json.Linq.JObject.Parse(lAccessTokenClaim.Value).SelectToken($"{Me.UserGroupsClaimName}.roles")

                                                If Not lAccessTokenJObject Is Nothing Then
                                                  For Each lAccessTokenRole As Newtonsoft.Json.Linq.JToken In lAccessTokenJObject
                                                    pNotification.AuthenticationTicket.Identity.AddClaim(New System.Security.Claims.Claim(Me.UserGroupsClaimName, lAccessTokenRole.ToString))
                                                  Next
                                                End If
                                              End If

                                              RuntimeContext.OidcLogWriter.WriteDebug($"KeyCloak - IdToken Length={pNotification.ProtocolMessage.IdToken?.Length}")
                                              RuntimeContext.OidcLogWriter.WriteDebug($"KeyCloak - AccessToken Length={pNotification.ProtocolMessage.AccessToken?.Length}")
                                              RuntimeContext.OidcLogWriter.WriteDebug("Keycloak - SecurityTokenValidated")

                                              Return System.Threading.Tasks.Task.FromResult(0)
                                            Catch ex As Exception
                                              RuntimeContext.OidcLogWriter.WriteDebugException("Keycloak - SecurityTokenValidated", ex)
                                              Throw
                                            End Try
                                          End Function,
                .RedirectToIdentityProvider = Function(pNotification)
                                                Try
                                                  Dim lAuthenticationProperties As AuthenticationProperties = Nothing

                                                  If Not pNotification.Response Is Nothing Then
                                                    If pNotification.Response.Headers.ContainsKey("IsFinalQuabeTorUnauthorized") Then
                                                      pNotification.HandleResponse()
                                                      Return System.Threading.Tasks.Task.FromResult(0)
                                                    End If
                                                  End If

                                                  lAuthenticationProperties = CType(pNotification.Options.StateDataFormat.Unprotect(pNotification.ProtocolMessage.State.Split("="c).Last()), AuthenticationProperties)
                                                  lAuthenticationProperties.Dictionary.Add(Me.GetOriginalServiceUrlClaimName, pNotification.Request.Uri.ToString)
                                                  pNotification.ProtocolMessage.State = String.Concat(pNotification.ProtocolMessage.State.Split("="c).First, "=", pNotification.Options.StateDataFormat.Protect(lAuthenticationProperties))

                                                  RuntimeContext.OidcLogWriter.WriteDebug("Keycloak - RedirectToIdentityProvider")

                                                  Return System.Threading.Tasks.Task.FromResult(0)
                                                Catch ex As Exception
                                                  RuntimeContext.OidcLogWriter.WriteDebugException("Keycloak - RedirectToIdentityProvider", ex)
                                                  Throw
                                                End Try
                                              End Function,
               .AuthenticationFailed = Function(pNotification)
                                         Try
                                           Dim lAuthenticationProperties As AuthenticationProperties = pNotification.Options.StateDataFormat.Unprotect(pNotification.ProtocolMessage.State.Split("="c).Last())

                                           If Not pNotification.Exception Is Nothing Then Http.HttpServer.LogWriter.WriteException(pNotification.Exception, String.Empty)

                                           If lAuthenticationProperties.Dictionary.ContainsKey(Me.GetOriginalServiceUrlClaimName) Then
                                             pNotification.HandleResponse()
                                             pNotification.Response.Redirect(lAuthenticationProperties.Dictionary(Me.GetOriginalServiceUrlClaimName))
                                           End If

                                           RuntimeContext.OidcLogWriter.WriteDebug("Keycloak - AuthenticationFailed")

                                           Return System.Threading.Tasks.Task.FromResult(0)
                                         Catch ex As Exception
                                           RuntimeContext.OidcLogWriter.WriteDebugException("Keycloak - AuthenticationFailed", ex)
                                           Throw
                                         End Try
                                       End Function
              }
        End With

        pAppBuilder.UseOpenIdConnectAuthentication(lGenericOptions)

      ' The Okta library registers its own OpenID Connect middleware; the same notification hooks
      ' are passed through OpenIdConnectEvents.
      Case OpenIdConnectIdentityProviderType.Okta
        pAppBuilder.SetDefaultSignInAsAuthenticationType(CookieAuthenticationDefaults.AuthenticationType)
        pAppBuilder.UseCookieAuthentication(New CookieAuthenticationOptions())

        lOktaOptions = New OktaMvcOptions

        With lOktaOptions
          ' Left unset when empty, so the library's default applies rather than an empty id.
          If Me.AuthorizationServerId <> String.Empty Then .AuthorizationServerId = Me.AuthorizationServerId
          .RedirectUri = Me.GetCallbackUrl(pEndpointConfigurationGroup.Configurations.First().Port)
          .ClientId = Me.ClientId
          .ClientSecret = Me.ClientSecret.PlainText
          ' Profile claims, including groups, are also fetched from the user-info endpoint. The
          ' scope list is fixed, so CustomScopes has no effect in this case.
          .GetClaimsFromUserInfoEndpoint = True
          .OktaDomain = String.Concat("https://", Me.Domain)
          .LoginMode = LoginMode.OktaHosted
          .Scope = New List(Of String) From {"openid", "profile", "email", "groups"}
          .OpenIdConnectEvents = New OpenIdConnectAuthenticationNotifications() With
            {
              .MessageReceived = Function(pNotification)
                                   RuntimeContext.OidcLogWriter.WriteDebug("Okta - MessageReceived")

                                   Return System.Threading.Tasks.Task.FromResult(0)
                                 End Function,
              .SecurityTokenReceived = Function(pNotification)
                                         RuntimeContext.OidcLogWriter.WriteDebug("Okta - SecurityTokenReceived")

                                         Return System.Threading.Tasks.Task.FromResult(0)
                                       End Function,
              .TokenResponseReceived = Function(pNotification)
                                         RuntimeContext.OidcLogWriter.WriteDebug("Okta - TokenResponseReceived")

                                         Return System.Threading.Tasks.Task.FromResult(0)
                                       End Function,
              .AuthorizationCodeReceived = Function(pNotification)
                                             RuntimeContext.OidcLogWriter.WriteDebug("Okta - AuthorizationCodeReceived")

                                             Return System.Threading.Tasks.Task.FromResult(0)
                                           End Function,
              .SecurityTokenValidated = Function(pNotification)
                                          Try
                                            Dim lAuthenticationProperties As AuthenticationProperties = Nothing
                                            ' Reads the form collection that the middleware has
                                            ' already parsed and cached in the OWIN environment;
                                            ' if the request form was never read, this entry is
                                            ' missing and the lookup fails.
                                            Dim lForm As FormCollection = CType(pNotification.Response.Environment("Microsoft.Owin.Form#collection"), FormCollection)

                                            lAuthenticationProperties = CType(pNotification.Options.StateDataFormat.Unprotect(lForm("state").Split("="c).Last()), AuthenticationProperties)
                                            If lAuthenticationProperties.Dictionary.ContainsKey(Me.GetOriginalServiceUrlClaimName) Then
                                              pNotification.AuthenticationTicket.Identity.AddClaim(New System.Security.Claims.Claim(Me.GetOriginalServiceUrlClaimName, lAuthenticationProperties.Dictionary(Me.GetOriginalServiceUrlClaimName), GetType(String).Name))
                                            End If

                                            RuntimeContext.OidcLogWriter.WriteDebug($"Okta - IdToken Length={pNotification.ProtocolMessage.IdToken?.Length}")
                                            RuntimeContext.OidcLogWriter.WriteDebug($"Okta - AccessToken Length={pNotification.ProtocolMessage.AccessToken?.Length}")
                                            RuntimeContext.OidcLogWriter.WriteDebug("Okta - SecurityTokenValidated")

                                            Return System.Threading.Tasks.Task.FromResult(0)
                                          Catch ex As Exception
                                            RuntimeContext.OidcLogWriter.WriteDebugException("Okta - SecurityTokenValidated", ex)
                                            Throw
                                          End Try
                                        End Function,
              .RedirectToIdentityProvider = Function(pNotification)
                                              Try
                                                Dim lAuthenticationProperties As AuthenticationProperties = Nothing

                                                If Not pNotification.Response Is Nothing Then
                                                  If pNotification.Response.Headers.ContainsKey("IsFinalQuabeTorUnauthorized") Then
                                                    pNotification.HandleResponse()
                                                    Return System.Threading.Tasks.Task.FromResult(0)
                                                  End If
                                                End If

                                                lAuthenticationProperties = CType(pNotification.Options.StateDataFormat.Unprotect(pNotification.ProtocolMessage.State.Split("="c).Last()), AuthenticationProperties)
                                                lAuthenticationProperties.Dictionary.Add(Me.GetOriginalServiceUrlClaimName, pNotification.Request.Uri.ToString)
                                                pNotification.ProtocolMessage.State = String.Concat(pNotification.ProtocolMessage.State.Split("="c).First, "=", pNotification.Options.StateDataFormat.Protect(lAuthenticationProperties))

                                                RuntimeContext.OidcLogWriter.WriteDebug("Okta - RedirectToIdentityProvider")

                                                Return System.Threading.Tasks.Task.FromResult(0)
                                              Catch ex As Exception
                                                RuntimeContext.OidcLogWriter.WriteDebugException("Okta - RedirectToIdentityProvider", ex)
                                                Throw
                                              End Try
                                            End Function,
              .AuthenticationFailed = Function(pNotification)
                                        Try
                                          Dim lAuthenticationProperties As AuthenticationProperties = pNotification.Options.StateDataFormat.Unprotect(pNotification.ProtocolMessage.State.Split("="c).Last())

                                          If Not pNotification.Exception Is Nothing Then Http.HttpServer.LogWriter.WriteException(pNotification.Exception, String.Empty)

                                          If lAuthenticationProperties.Dictionary.ContainsKey(Me.GetOriginalServiceUrlClaimName) Then
                                            pNotification.HandleResponse()
                                            pNotification.Response.Redirect(lAuthenticationProperties.Dictionary(Me.GetOriginalServiceUrlClaimName))
                                          End If

                                          RuntimeContext.OidcLogWriter.WriteDebug("Okta - AuthenticationFailed")

                                          Return System.Threading.Tasks.Task.FromResult(0)
                                        Catch ex As Exception
                                          RuntimeContext.OidcLogWriter.WriteDebugException("Okta - AuthenticationFailed", ex)
                                          Throw
                                        End Try
                                      End Function
            }
        End With

        pAppBuilder.UseOktaMvc(lOktaOptions)

      ' Any other Type value registers no authentication middleware at all.
      Case Else
        Exit Select
    End Select
  End Sub

  ''' <summary>
  ''' Starts a login by asking the OWIN authentication manager for an "OpenIdConnect" challenge,
  ''' with a RedirectUri built from the port of the incoming request.
  ''' </summary>
  Friend Overrides Function GetAuthenticationResponse(pRequest As System.Net.Http.HttpRequestMessage) As Net.Http.HttpResponseMessage
    Dim lAuthenticationProperties As AuthenticationProperties = Nothing

    lAuthenticationProperties = New AuthenticationProperties()
    lAuthenticationProperties.RedirectUri = Me.GetCallbackUrl(pRequest.RequestUri.Port)

    ' The OWIN context is taken from the request properties under "MS_OwinContext"; a request
    ' hosted without OWIN has no such entry and the lookup throws.
    CType(pRequest.Properties("MS_OwinContext"), IOwinContext).Authentication.Challenge(lAuthenticationProperties, "OpenIdConnect")

    ' The 401 is what the middleware turns into the redirect to the provider, unless
    ' RedirectToIdentityProvider finds the marker header.
    Return New Net.Http.HttpResponseMessage(Net.HttpStatusCode.Unauthorized)
  End Function

  ''' <summary>
  ''' Finishes a login by sending the browser back to the URL stored as the original-URL claim by
  ''' SecurityTokenValidated. The first matching claim wins, and an invalid URL makes the Uri
  ''' constructor throw.
  ''' </summary>
  Friend Overrides Function GetAuthenticationRedirectResponse(pRequest As System.Net.Http.HttpRequestMessage, pIdentity As System.Security.Principal.IIdentity) As Net.Http.HttpResponseMessage
    For Each lClaim As System.Security.Claims.Claim In CType(pIdentity, System.Security.Claims.ClaimsIdentity).Claims
      If lClaim.Type = Me.GetOriginalServiceUrlClaimName Then
        Dim lResponse As New Net.Http.HttpResponseMessage(Net.HttpStatusCode.Found)
        lResponse.Headers.Location = New Uri(lClaim.Value)
        Return lResponse
      End If
    Next

    ' Without the claim there is no target to return to, so a 500 is answered instead of a
    ' redirect.
    Return New Net.Http.HttpResponseMessage(Net.HttpStatusCode.InternalServerError)
  End Function

  ''' <summary>
  ''' Underlying Byte values follow declaration order (Generic 0, Okta 1, Keycloak 2), so reordering
  ''' members changes the numbers behind existing Type values.
  ''' </summary>
  Friend Enum OpenIdConnectIdentityProviderType As Byte
    Generic
    Okta
    Keycloak
  End Enum

End Class
End Namespace
