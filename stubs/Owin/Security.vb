' Stand-in for Microsoft.Owin.Security's sign-in state (AuthenticationProperties, the ticket, the
' protected state format, the challenge of the request's authentication manager), its cookie
' authentication and the notifications of its protocol middleware. Sign-in services are not
' rebuilt: no ticket is ever issued here (see OpenIdConnect.vb), so the cookie middleware has no
' cookie to read and UseCookieAuthentication adds nothing to the chain.
Imports System.Runtime.CompilerServices
Imports System.Security.Claims
Imports System.Security.Cryptography
Imports System.Web
Imports Microsoft.IdentityModel.Tokens
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies

Namespace Microsoft.Owin.Security

  Public Class AuthenticationProperties

    Public Sub New()
      Me.New(New Dictionary(Of String, String)(StringComparer.Ordinal))
    End Sub

    Public Sub New(pDictionary As IDictionary(Of String, String))
      Dictionary = pDictionary
    End Sub

    Public ReadOnly Property Dictionary As IDictionary(Of String, String)

    Public Property RedirectUri As String
      Get
        Return If(Dictionary.ContainsKey(".redirect"), Dictionary(".redirect"), Nothing)
      End Get
      Set(pValue As String)
        Dictionary(".redirect") = pValue
      End Set
    End Property

  End Class

  Public Class AuthenticationTicket

    Public Sub New(pIdentity As ClaimsIdentity, pProperties As AuthenticationProperties)
      Identity = pIdentity
      Properties = pProperties
    End Sub

    Public ReadOnly Property Identity As ClaimsIdentity
    Public ReadOnly Property Properties As AuthenticationProperties

  End Class

  Public Interface ISecureDataFormat(Of TData)
    Function Protect(pData As TData) As String
    Function Unprotect(pProtectedText As String) As TData
  End Interface

  ''' <summary>
  ''' Properties as URL-encoded pairs, signed with a key of this process, in base64url (no "=").
  ''' Unprotect gives Nothing for text that was not made here or was changed.
  ''' </summary>
  Friend Class PropertiesDataFormat
    Implements ISecureDataFormat(Of AuthenticationProperties)

    Private Shared ReadOnly Key As Byte() = CreateKey()

    Private Shared Function CreateKey() As Byte()
      Dim lKey(31) As Byte
      Using lGenerator = RandomNumberGenerator.Create()
        lGenerator.GetBytes(lKey)
      End Using
      Return lKey
    End Function

    Private Shared Function Sign(pData As Byte()) As Byte()
      Using lHmac As New HMACSHA256(Key)
        Return lHmac.ComputeHash(pData)
      End Using
    End Function

    Public Function Protect(pData As AuthenticationProperties) As String Implements ISecureDataFormat(Of AuthenticationProperties).Protect
      Dim lData As Byte() = Encoding.UTF8.GetBytes(String.Join("&", pData.Dictionary.Select(Function(pPair) Uri.EscapeDataString(pPair.Key) & "=" & Uri.EscapeDataString(If(pPair.Value, String.Empty)))))
      Return Base64UrlEncoder.Encode(lData) & "." & Base64UrlEncoder.Encode(Sign(lData))
    End Function

    Public Function Unprotect(pProtectedText As String) As AuthenticationProperties Implements ISecureDataFormat(Of AuthenticationProperties).Unprotect
      Dim lParts As String() = If(pProtectedText, String.Empty).Split("."c)
      Dim lData As Byte() = Nothing
      Dim lPairs As Specialized.NameValueCollection = Nothing

      Try
        If lParts.Length <> 2 Then Return Nothing
        lData = Base64UrlEncoder.DecodeBytes(lParts(0))
        If Not Sign(lData).SequenceEqual(Base64UrlEncoder.DecodeBytes(lParts(1))) Then Return Nothing
      Catch lEx As FormatException
        Return Nothing
      End Try

      lPairs = HttpUtility.ParseQueryString(Encoding.UTF8.GetString(lData))
      Return New AuthenticationProperties(lPairs.AllKeys.Where(Function(pKey) pKey IsNot Nothing).ToDictionary(Function(pKey) pKey, Function(pKey) lPairs(pKey), StringComparer.Ordinal))
    End Function

  End Class

  ''' <summary>The request's authentication: a challenge asks the sign-in middleware named by pAuthenticationTypes to act on the 401.</summary>
  Public Class AuthenticationManager

    Private ReadOnly Response As OwinResponse

    Friend Sub New(pResponse As OwinResponse)
      Response = pResponse
    End Sub

    Friend Property ChallengeProperties As AuthenticationProperties = Nothing
    Friend Property ChallengeTypes As String() = Nothing

    Public Sub Challenge(pProperties As AuthenticationProperties, ParamArray pAuthenticationTypes As String())
      ChallengeProperties = pProperties
      ChallengeTypes = pAuthenticationTypes
      Response.StatusCode = 401
    End Sub

  End Class

End Namespace

Namespace Microsoft.Owin.Security.Cookies

  Public Class CookieAuthenticationDefaults
    Public Const AuthenticationType As String = "Cookies"
  End Class

  Public Class CookieAuthenticationOptions
  End Class

End Namespace

Namespace Microsoft.Owin.Security.Notifications

  ''' <summary>What a protocol middleware hands to the code's handlers; HandleResponse tells it to stop.</summary>
  Public Class BaseNotification(Of TOptions)
    Public Property Request As OwinRequest
    Public Property Response As OwinResponse
    Public Property Options As TOptions
    Friend Property Handled As Boolean = False

    Public Sub HandleResponse()
      Handled = True
    End Sub
  End Class

  Public Class MessageReceivedNotification(Of TMessage, TOptions)
    Inherits BaseNotification(Of TOptions)
    Public Property ProtocolMessage As TMessage
  End Class

  Public Class SecurityTokenReceivedNotification(Of TMessage, TOptions)
    Inherits MessageReceivedNotification(Of TMessage, TOptions)
  End Class

  Public Class SecurityTokenValidatedNotification(Of TMessage, TOptions)
    Inherits MessageReceivedNotification(Of TMessage, TOptions)
    Public Property AuthenticationTicket As AuthenticationTicket
  End Class

  Public Class RedirectToIdentityProviderNotification(Of TMessage, TOptions)
    Inherits MessageReceivedNotification(Of TMessage, TOptions)
  End Class

  Public Class AuthenticationFailedNotification(Of TMessage, TOptions)
    Inherits MessageReceivedNotification(Of TMessage, TOptions)
    Public Property Exception As Exception
  End Class

End Namespace

Namespace Owin

  Public Module AuthenticationExtensions

    <Extension()>
    Public Sub SetDefaultSignInAsAuthenticationType(pAppBuilder As IAppBuilder, pAuthenticationType As String)
      pAppBuilder.Properties("Microsoft.Owin.Security.Constants.DefaultSignInAsAuthenticationType") = pAuthenticationType
    End Sub

    <Extension()>
    Public Function UseCookieAuthentication(pAppBuilder As IAppBuilder, pOptions As CookieAuthenticationOptions) As IAppBuilder
      Return pAppBuilder
    End Function

  End Module

End Namespace
