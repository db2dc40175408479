' Settings shared by a set of endpoint configurations: CORS, authentication method, user directory
' and identity provider, all fixed by the constructor. Configurations starts empty and is filled
' by FromConfigurations after construction.
Imports QuabeTor.Server.Persistency.Entities

Namespace Http
Partial Friend Class HttpServiceEndpointConfigurationGroup

    Friend ReadOnly Property AllowsCors As Boolean = False

    Friend ReadOnly Property AuthenticationMethod As HttpAuthenticationMethod = HttpAuthenticationMethod.None

    Friend ReadOnly Property AuthenticationUserDirectory As UserDirectory = Nothing

    Friend ReadOnly Property AuthenticationIdentityProvider As IdentityProvider = Nothing

    ''' <summary>
    ''' Each member matches the group's settings and also shares one protocol, which the group does
    ''' not store.
    ''' </summary>
    Friend ReadOnly Property Configurations As List(Of HttpServiceEndpointConfiguration) = New List(Of HttpServiceEndpointConfiguration)

    Friend Sub New(pAllowsCors As Boolean, pAuthenticationMethod As HttpAuthenticationMethod, pAuthenticationUserDirectory As UserDirectory, pAuthenticationIdentityProvider As IdentityProvider)
        Me.AllowsCors = pAllowsCors
        Me.AuthenticationMethod = pAuthenticationMethod
        Me.AuthenticationUserDirectory = pAuthenticationUserDirectory
        Me.AuthenticationIdentityProvider = pAuthenticationIdentityProvider
    End Sub

End Class
End Namespace
