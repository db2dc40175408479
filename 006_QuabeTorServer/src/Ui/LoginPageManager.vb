' Serves the HTML login page and reads the posted login form. BuildLoginPage fills a resource
' template with the licensee name and a CSRF token, inlines the page CSS and applies the default
' theme. IsPostedLoginForm decides whether form data is a login post, and
' TryGetPostedUsernameAndPassword relies on it before reading the credentials and the token.
Imports System.Collections.Specialized
Imports QuabeTor.Server.Persistency.Entities

Namespace Ui
Friend Class LoginPageManager
  Public Sub New()

  End Sub

  Friend Shared Function BuildLoginPage(pCsrfToken As String) As String
    Dim rHtmlDocument As String = String.Empty

    rHtmlDocument = My.Resources.BaseResources.Ui_LoginPage_htm
    ' Each placeholder is replaced everywhere it occurs in the template.
    rHtmlDocument = rHtmlDocument.Replace("@@LoginPage.Licensee@@", LicenseConfiguration.GetLicense.Licensee)
    rHtmlDocument = rHtmlDocument.Replace("@@LoginPage.CsrfToken@@", pCsrfToken)

    'Import all css classes
    rHtmlDocument = rHtmlDocument.Replace("/*PageTemplate.ImportedCss*/", My.Resources.BaseResources.Ui_Page_css)

    rHtmlDocument = UiSupporter.GetTheme("Default").Apply(rHtmlDocument)

    Return rHtmlDocument
  End Function

  ''' <summary>
  ''' The data counts as a login post only if it is present, contains the IsLoginFormPost, Username
  ''' and Password keys, and IsLoginFormPost equals "true" in any letter case.
  ''' </summary>
  Friend Shared Function IsPostedLoginForm(pFormData As NameValueCollection) As Boolean
    If pFormData Is Nothing Then
      Return False
    ElseIf Not pFormData.AllKeys.Contains("IsLoginFormPost") Then
      Return False
    ElseIf Not pFormData.AllKeys.Contains("Username") Then
      Return False
    ElseIf Not pFormData.AllKeys.Contains("Password") Then
      Return False
    End If

    'Check whether the request is a login post
    If Not pFormData.Get("IsLoginFormPost").ToLower = "true" Then
      Return False
    End If

    Return True
  End Function

  Friend Shared Function TryGetPostedUsernameAndPassword(pFormData As NameValueCollection,
                                                         ByRef pUsername As String, ByRef pPassword As String, ByRef pCsrfToken As String) As Boolean
    If Not IsPostedLoginForm(pFormData) Then
      Return False
    End If

    pUsername = pFormData.Get("Username")
    pPassword = pFormData.Get("Password")

    ' CsrfToken is not checked by IsPostedLoginForm, so when the key is absent this output is
    ' Nothing. When the method returns False, all three outputs are left unchanged.
    pCsrfToken = pFormData.Get("CsrfToken")

    Return True
  End Function
End Class
End Namespace
