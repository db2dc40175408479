' Holds the protocol, port, URL folder, service and authentication settings of one HTTP endpoint
' and turns them into URL prefixes to listen on. The short constructor fixes authentication to
' None. The long one takes an explicit method, user directory and identity provider, and rejects
' Windows authentication on a CORS service at once. Validate checks the protocol and the wider
' CORS rule only when called. GetUrls builds the endpoint prefix plus a callback prefix for
' AzureAd or IdentityProvider authentication, and RefreshEntities reloads the referenced entities
' from the runtime repository under a write lock.
#Region "Imports"

Imports QuabeTor.Server.Web

#End Region

Namespace Http

  ''' <summary>
  ''' Represents the configuration of a web service endpoint.
  ''' </summary>
  ''' <remarks>Except to the default http endpoint, this configuration is database-related.</remarks>
  <DebuggerDisplay("{Protocol},{Port},{Service},{UrlFolder}")>
  Friend Class HttpServiceEndpointConfiguration

#Region "Declarations - Properties"
    ''' <summary>
    ''' Stored as Int16, so a port can range up to 32767. Short.MinValue is only the initial value,
    ''' since both constructors assign the port.
    ''' </summary>
    Friend ReadOnly Property Port As Int16 = Short.MinValue
    Friend ReadOnly Property Protocol As WebProtocol = WebProtocol.Http
    Friend ReadOnly Property UrlFolder As String = String.Empty
    Friend ReadOnly Property Service As Services.Service = Nothing
    ''' <summary>
    ''' Both constructors overwrite this, so the Custom initializer never survives construction.
    ''' </summary>
    Friend ReadOnly Property AuthenticationMethod As HttpAuthenticationMethod = HttpAuthenticationMethod.Custom
    Friend ReadOnly Property AuthenticationUserDirectory As Persistency.Entities.UserDirectory = Nothing
    Friend ReadOnly Property AuthenticationIdentityProvider As Persistency.Entities.IdentityProvider = Nothing
    ''' <summary>
    ''' RefreshEntities is the only member here that takes this lock, as a write lock around the
    ''' in-place entity copies.
    ''' </summary>
    Private ReadOnly Property Lock As New System.Threading.ReaderWriterLockSlim
#End Region

#Region "Constructors"
    Friend Sub New(pProtocol As WebProtocol, pPort As Int16, pUrlFolder As String, pService As Services.Service)
      Me.Port = pPort
      Me.Protocol = pProtocol
      Me.UrlFolder = pUrlFolder
      Me.Service = pService
      ' With no user directory or identity provider, GetUrls returns a single URL and
      ' RefreshEntities does nothing for this endpoint.
      Me.AuthenticationMethod = HttpAuthenticationMethod.None
    End Sub

    Friend Sub New(pProtocol As WebProtocol, pPort As Int16, pUrlFolder As String, pService As Services.Service, pAuthenticationMethod As HttpAuthenticationMethod,
                   pAuthenticationUserDirectory As Persistency.Entities.UserDirectory, pAuthenticationIdentityProvider As Persistency.Entities.IdentityProvider)
      Me.Port = pPort
      Me.Protocol = pProtocol
      Me.UrlFolder = pUrlFolder
      Me.Service = pService
      Me.AuthenticationMethod = pAuthenticationMethod
      Me.AuthenticationUserDirectory = pAuthenticationUserDirectory
      Me.AuthenticationIdentityProvider = pAuthenticationIdentityProvider

      ' AndAlso reads Service.AllowsCors only when the method is Windows, so Service may be
      ' Nothing here for other methods.
      If Me.AuthenticationMethod = HttpAuthenticationMethod.Windows AndAlso Me.Service.AllowsCors Then Throw New System.Exception("Service endpoints cannot allow CORS if windows authentication is used.")
    End Sub

    Friend Sub Validate()
      ' Not run by the constructors; callers must invoke Validate to get these checks.
      If Me.Protocol <> WebProtocol.Http AndAlso Me.Protocol <> WebProtocol.Https Then Throw New System.Exception("The protocol type '" & Me.Protocol.ToString & "' cannot be used in an HTTP service endpoint configuration.")
      ' AllowsCors is read first, so Service must be set whenever Validate runs. Windows is
      ' already refused at construction, but this also refuses every other method except None and
      ' AccessKey.
      If Me.Service.AllowsCors AndAlso Me.AuthenticationMethod <> HttpAuthenticationMethod.None AndAlso Me.AuthenticationMethod <> HttpAuthenticationMethod.AccessKey Then Throw New System.Exception("A service that allows CORS can only be used with authentication methods 'None' and 'Access Key'.")
    End Sub

    Friend Function GetUrls() As IEnumerable(Of String)
      Dim lUrl As String = String.Empty
      Dim lUrls As New List(Of String)

      ' "+" is the wildcard host of an HTTP listener prefix, so any host name is matched.
      lUrl = WebSupporter.GetUriScheme(Me.Protocol) & "://+"
      ' The port is written only when it differs from the protocol's default port. With the
      ' default port and folder "api" the result is "<scheme>://+/api".
      If Me.Port <> WebSupporter.GetDefaultPort(Me.Protocol) Then lUrl &= ":" & Me.Port.ToString
      ' UrlFolder is appended unchanged, so an empty folder yields a prefix ending in "/".
      lUrls.Add(lUrl & "/" & Me.UrlFolder)
      ' The user directory must be an AzureAdUserDirectory here, and its callback folder shares
      ' the same scheme, host wildcard and port.
      If Me.AuthenticationMethod = HttpAuthenticationMethod.AzureAd Then lUrls.Add(lUrl & "/" & Me.AuthenticationUserDirectory.CastAs(Of Persistency.Entities.AzureAdUserDirectory).CallbackUrlFolder)
      If Me.AuthenticationMethod = HttpAuthenticationMethod.IdentityProvider Then lUrls.Add(lUrl & "/" & Me.AuthenticationIdentityProvider.GetCallbackUrlFolder)

      Return lUrls
    End Function

#End Region

#Region "Methods"
    Friend Sub RefreshEntities()
      ' The lock is skipped entirely when neither entity is set.
      If Me.AuthenticationUserDirectory IsNot Nothing OrElse Me.AuthenticationIdentityProvider IsNot Nothing Then
        Me.Lock.EnterWriteLock()
        Try
          ' The properties are read-only, so the fresh entity loaded by the same Id is copied into
          ' the existing instance rather than replacing it.
          If Me.AuthenticationUserDirectory IsNot Nothing Then Me.AuthenticationUserDirectory.CopyFrom(Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.UserDirectory)(Me.AuthenticationUserDirectory.Id))
          If Me.AuthenticationIdentityProvider IsNot Nothing Then Me.AuthenticationIdentityProvider.CopyFrom(Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.IdentityProvider)(Me.AuthenticationIdentityProvider.Id))
        Finally
          ' Releases the lock even when a repository query throws.
          Me.Lock.ExitWriteLock()
        End Try
      End If
    End Sub
#End Region

  End Class

End Namespace
