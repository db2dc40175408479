' Persisted settings for an HTTP service endpoint: the URL folder it answers under, the service
' type name, and how callers authenticate. Validation ties each external authentication method to
' the reference that method needs. GetHash reduces all five settings to one comparable string.
' SupportsHttp returns False only for Azure AD authentication.
Imports System.Text
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
Friend Class ServiceEndpoint
  Inherits ComponentEntity

  <EntityProperty>
  Friend Property UrlFolder As String = String.Empty

  <EntityProperty>
  Friend Property ServiceTypeName As String = String.Empty

  <EntityProperty>
  Friend Property AuthenticationMethod As HttpAuthenticationMethod = HttpAuthenticationMethod.Custom

  <EntityProperty>
  Friend Property AuthenticationUserDirectory As UserDirectory = Nothing

  <EntityProperty>
  Friend Property AuthenticationIdentityProvider As IdentityProvider = Nothing

  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)

    If UrlFolder = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("UrlFolder"))

  if ServiceTypeName = String.Empty then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ServiceTypeName"))

  ' Azure AD requires a user directory, and IdentityProvider requires an identity provider. No
  ' other method is checked for either reference.
  If AuthenticationMethod = HttpAuthenticationMethod.AzureAd AndAlso AuthenticationUserDirectory Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("AuthenticationUserDirectory"))

    If AuthenticationMethod = HttpAuthenticationMethod.IdentityProvider AndAlso AuthenticationIdentityProvider Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("AuthenticationIdentityProvider"))
  End Sub

  Friend  Overrides Function GetCaption() As LocalizableString
    Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType), CType(UrlFolder, LocalizableString))
  End Function

  ''' <summary>
  ''' The five settings are joined with a ☼ separator, and a missing directory or provider
  ''' contributes the text of Guid.Empty, so equal settings give equal strings. For example, folder
  ''' api, type X, Custom and no references give
  ''' api☼X☼Custom☼00000000-0000-0000-0000-000000000000☼00000000-0000-0000-0000-000000000000.
  ''' </summary>
  Friend Function GetHash() As String
    Dim lResult As New StringBuilder
    lResult.Append(UrlFolder)
    lResult.Append("☼")
    lResult.Append(ServiceTypeName)
    lResult.Append("☼")
    lResult.Append(AuthenticationMethod.ToString)
    lResult.Append("☼")
    lResult.Append(If(AuthenticationUserDirectory IsNot Nothing, AuthenticationUserDirectory.Id.ToString, Guid.Empty.ToString))
    lResult.Append("☼")
    lResult.Append(If(AuthenticationIdentityProvider IsNot Nothing, AuthenticationIdentityProvider.Id.ToString, Guid.Empty.ToString))

    Return lResult.ToString
  End Function

  Friend Function SupportsHttp() As Boolean
    Return AuthenticationMethod <> HttpAuthenticationMethod.AzureAd
  End Function
End Class
End Namespace
