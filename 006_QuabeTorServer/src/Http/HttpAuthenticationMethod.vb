Namespace Http
''' <summary>
''' Public and Byte-backed. Values run from None (0) to CustomSaasEditionAdmin (8) in the order
''' listed. Add new methods at the end so existing numbers keep their meaning.
''' </summary>
Public Enum HttpAuthenticationMethod As Byte
  ''' <summary>
  ''' None is 0, so a method field that was never set selects no authentication scheme.
  ''' </summary>
  None

  ''' <summary>
  ''' Authentication is done using "_hp_username" and "_hp_password" HTTP headers that are provided within
  ''' every request (this method is mostly used from outside clients). Filter function is used to verify
  ''' the user's presence.
  ''' </summary>
  ''' <remarks></remarks>
  Custom

  ''' <summary>
  ''' Windows authentication is done only for those datasources that are using impersonation. Main session is
  ''' authenticated using the "Custom" authentication method.
  ''' </summary>
  ''' <remarks></remarks>
  Windows

  ''' <summary>
  ''' Authentication is done using "_hp_account_key" HTTP header that is provided within every request (this
  ''' method is used from outside clients for a single purpose - logging into the application). If the account key
  ''' is found in the database user is automatically authenticated (and logged in).
  ''' </summary>
  ''' <remarks></remarks>
  AccessKey

  ''' <summary>
  ''' Authentication is done using "_hp_service_token" HTTP header that is provided within every request.
  ''' If the service token is matched, authentication is successful (This method is used for internal usage only -
  ''' such as test builds calls).
  ''' </summary>
  ''' <remarks></remarks>
  ServiceToken

  ''' <summary>
  ''' Authentication is done using Azure AD OpenID authentication method (with AADSTS errors).
  ''' </summary>
  ''' <remarks></remarks>
  AzureAd

  ''' <summary>
  ''' Authentication is done using third party application. Click here for more information about it:
  ''' https://help.okta.com/en/prod/okta_help_CSH.htm#cshid=ext_Apps_Apps_App_Integration_Wizard-oktaApp&_ga=2.207188670.2056258034.1578647196-1941198557.1543571818
  ''' </summary>
  ''' <remarks></remarks>
  IdentityProvider

  ''' <summary>
  ''' Authentication is done using & is used in multi tenant environment to display a login page
  ''' </summary>
  ''' <remarks></remarks>
  CustomWithLoginPage

  ''' <summary>
  ''' Authentication is done using SaaS edition administrator user.
  ''' </summary>
  ''' <remarks></remarks>
  CustomSaasEditionAdmin

  ''' <summary>
  ''' The bridge endpoint that the setup registers.
  ''' </summary>
  Bridge

End Enum
End Namespace
