Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Web
Imports System.Net.Http
Imports System.Security.Principal
Imports System.Threading
Imports Owin
Imports System.Globalization

Namespace Persistency.Entities
''' <summary>
''' Base for sign-in providers. It provisions repository users just in time and keeps their user
''' group memberships in line with the group mappings.
''' </summary>
Friend MustInherit Class IdentityProvider
    Inherits RootEntity

    ' Elements
    Private Shared ReadOnly Property AuthenticationCacheLock As New ReaderWriterLockSlim()
    ''' <summary>
    ''' Shared by all provider instances and guarded by AuthenticationCacheLock. An ID found here
    ''' makes later sign-ins return the stored user without updating it.
    ''' </summary>
    Private Shared ReadOnly Property AuthenticationCache As New HashSet(Of String)()

    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property Name As String = String.Empty

    <EntityProperty()>
    Friend Property DefaultLanguage As Language = Nothing

    <EntityProperty()>
    Friend Property DefaultTimeZone As TimeZoneInfo = TimeZoneInfo.Local

    <EntityProperty()>
    Friend Property DefaultCulture As CultureInfo = CultureInfo.CurrentCulture

    <ChildEntityList()>
    Friend ReadOnly Property GroupMappings As New EntityList(Of IdentityProviderGroupMapping)()

    Protected Sub New()
    End Sub

    Friend MustOverride Function GetCallbackUrlFolder() As String
    Friend MustOverride Sub ConfigureHttpServer(pAppBuilder As IAppBuilder,
                                                pEndpointConfigurationGroup As HttpServiceEndpointConfigurationGroup)
    Friend MustOverride Function GetAuthenticationResponse(pRequest As HttpRequestMessage) As HttpResponseMessage
    Friend MustOverride Function GetAuthenticationRedirectResponse(pRequest As HttpRequestMessage, pIdentity As IIdentity) As HttpResponseMessage
    Protected MustOverride Function GetAuthenticationId(pPrincipal As IPrincipal) As String
    Protected MustOverride Function ConvertPrincipalToIdentityProviderUser(pPrincipal As IPrincipal) As IdentityProviderUser
    Protected MustOverride Function DoesIdentityProviderUserHaveAccess(pIdpUser As IdentityProviderUser) As Boolean
    Protected MustOverride Sub SetUserProperties(pUser As User, pIdpUser As IdentityProviderUser)
    Protected MustOverride Function ValidateIdentity(pIdentity As IIdentity) As Boolean

    ''' <summary>
    ''' Returns the callback URL for the identity provider by taking the FQDN of the server, the HTTPS protocol,
    ''' as well as the callback URL folder and combines them with the server port.
    ''' </summary>
    Friend Function GetCallbackUrl(pPort As Int16) As String
        Return $"https://{ServerConfiguration.Read().FullyQualifiedDomainName}{If(pPort = WebSupporter.GetDefaultPort(WebProtocol.Https), "", ":" & pPort.ToString())}/{GetCallbackUrlFolder()}"
    End Function

    ''' <summary>
    ''' Performs just-in-time provisioning by creating or updating users and user groups if neccessary.
    ''' The procedure is as follows:
    ''' - Ensuring that the authentication cache is not too big (which might lead to an out of memory error or performance problems)
    ''' - Ensuring that only one thread is using the procedure of for synchronization
    ''' - Ensuring that only one thread per time is accessing the file system at most
    ''' - Reading existing user (if available) from the repository (doesn't *attach* the object to the current write context but reads it again)
    ''' - Exiting if the authentication cache contains the authentication ID
    ''' - Removing the user from the repository *if* the user doesn't have access to the identity provider anymore
    ''' - Creating a new user if the user doesn't exist yet
    ''' - Setting the basic user properties based on the default values of the identity provider and the identity provider-specific overrides
    ''' - Persisting the user *if* there are changes
    ''' - Assigning user groups th user in regards to the idnetity provider configuration
    ''' - Persisting the user groups *if* there are changes
    ''' - Adding the authentication ID to the cache
    '''
    ''' Once a network-related identity provider (such as SAML or Okta) is used, the repository database becomes the major bottleneck.
    ''' </summary>
    Friend Function PerformJustInTimeProvisioning(pPrincipal As IPrincipal) As User
        ' Elements
        Dim lExistingUser As User = Nothing
        Dim lIdpUser As IdentityProviderUser = Nothing
        ' Holds a clone of the stored user, taken before any property is overwritten. It is
        ' compared later so that unchanged users are not persisted.
        Dim lExistingExclusiveWriteUser As User = Nothing
        Dim lMappedUserGroups As EntityList(Of UserGroup) = Nothing
        Dim lChangedUserGroups As New EntityList(Of UserGroup)()
        Dim lAuthenticationId As String = String.Empty

        ' Check identity
        If ValidateIdentity(pPrincipal.Identity) = False Then Return Nothing

        ' Read identity provider user and authentication ID
        lIdpUser = ConvertPrincipalToIdentityProviderUser(pPrincipal)
        ' An invalid identity has already returned Nothing above. Conversion and ID lookup run
        ' before the lock is taken.
        lAuthenticationId = GetAuthenticationId(pPrincipal)

        ' Ensure that only one thread at a time will be accessing the repository
        AuthenticationCacheLock.EnterWriteLock()

        ' All steps below run under the shared write lock and an exclusive write context, so only
        ' one provisioning runs at a time across all providers. A cached ID still costs one user
        ' query. A user without access is deleted and its ID is not cached, so access is checked
        ' again on every sign-in.
        Try
            ' Ensure that only one thread at a time will be accessing the repository
            Using RuntimeContext.Repository.CreateExclusiveWriteContext()
                ' Read existing user
                lExistingUser = RuntimeContext.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("IdentityProvider", EntityPropertyQueryOperator.Equals, Me),
                                                                                 New EntityPropertyQueryCondition("IdentityProviderId", EntityPropertyQueryOperator.Equals, lIdpUser.Id)).FirstOrDefault()

                ' Exit if cache contains authentication ID
                If AuthenticationCache.Contains(lAuthenticationId) Then Return lExistingUser

                ' Read exclusive write user if existing
                If lExistingUser IsNot Nothing Then lExistingExclusiveWriteUser = DirectCast(lExistingUser.GetClone(), User)

                ' Remove user if user doesn't have access anymore
                If DoesIdentityProviderUserHaveAccess(lIdpUser) = False Then
                    ' Delete user if available
                    If lExistingUser IsNot Nothing Then lExistingUser.Delete()

                    ' Exit
                    Return Nothing
                End If

                ' Create user if not existing and update user
                If lExistingUser Is Nothing Then lExistingUser = New User()
                ' These values are overwritten with the provider defaults on every uncached
                ' sign-in, so local edits to them are reset. SetUserProperties runs afterwards, so
                ' provider-specific values take precedence.
                lExistingUser.Type = UserType.StandardUser
                lExistingUser.Name = lIdpUser.Name
                lExistingUser.EMailAddress = lIdpUser.EMailAddress
                lExistingUser.TimeZone = DefaultTimeZone
                lExistingUser.Language = DefaultLanguage
                lExistingUser.Culture = DefaultCulture
                lExistingUser.IdentityProvider = Me
                ' This pair is the lookup key used by the query above, so the next sign-in finds
                ' this user.
                lExistingUser.IdentityProviderId = lIdpUser.Id

                ' Set user properties
                SetUserProperties(lExistingUser, lIdpUser)

                ' Save user if it didn't exist and was changed
                If lExistingExclusiveWriteUser Is Nothing OrElse lExistingExclusiveWriteUser.IsEqualTo(lExistingUser) = False Then
                    ' Save user
                    lExistingUser.Persist()
                End If

                ' For the mapping, it is important that this part is executed outside of the code above. The reason being is that, in case that the provisioning occurs for
                ' the first time for this user, calculate all group ids is only possible once the identity provider settings are written to disk.

                ' Get mapped user groups
                lMappedUserGroups = GetMappedUserGroups(lIdpUser)

                ' Add or remove user from mapped user groups
                For Each lUserGroup As UserGroup In RuntimeContext.Repository.QueryEntities(Of UserGroup)()
                    ' Membership is reconciled in both directions: the user leaves every group
                    ' that is not mapped and joins every mapped group. Only changed groups are
                    ' persisted.
                    If lUserGroup.Users.Contains(lExistingUser) AndAlso lMappedUserGroups.Contains(lUserGroup) = False Then
                        lUserGroup.Users.Remove(lExistingUser)
                        lChangedUserGroups.Add(lUserGroup)
                    ElseIf lUserGroup.Users.Contains(lExistingUser) = False AndAlso lMappedUserGroups.Contains(lUserGroup) Then
                        ' A new user was always persisted above, because no clone existed, so the
                        ' group refers to a stored user.
                        lUserGroup.Users.Add(lExistingUser)
                        lChangedUserGroups.Add(lUserGroup)
                    End If
                Next

                ' Save changed user groups
                For Each lUserGroup As UserGroup In lChangedUserGroups
                    lUserGroup.Persist()
                Next

                ' Insert authentication ID into cache
                AuthenticationCache.Add(lAuthenticationId)

                ' Return user
                Return lExistingUser
            End Using
        Finally
            ' Runs on every return and exception. The exclusive write context is disposed before
            ' the lock is released.
            AuthenticationCacheLock.ExitWriteLock()
        End Try
    End Function

    ''' <summary>
    ''' Only mappings with AddUsersToUserGroup count. Provider group names must match exactly
    ''' (case-sensitive), and each user group appears at most once.
    ''' </summary>
    Private Function GetMappedUserGroups(pIdpUser As IdentityProviderUser) As EntityList(Of UserGroup)
        ' Elements
        Dim lMappedUserGroups As New EntityList(Of UserGroup)()

        ' Find user groups
        For Each lGroupMapping As IdentityProviderGroupMapping In GroupMappings
            If lGroupMapping.AddUsersToUserGroup Then
                If lMappedUserGroups.Contains(lGroupMapping.UserGroup) = False Then
                    If pIdpUser.Groups.Contains(lGroupMapping.IdentityProviderGroupName) Then lMappedUserGroups.Add(lGroupMapping.UserGroup)
                End If
            End If
        Next

        ' Return user groups
        Return lMappedUserGroups
    End Function

    ''' <summary>
    ''' Id, Name and EMailAddress throw KeyNotFoundException when read before being set. GetProperty
    ''' returns a default instead. Empty Groups maps to no user groups.
    ''' </summary>
    Protected Class IdentityProviderUser
        ' Elements
        Friend ReadOnly Property PropertyValuesByName As New Dictionary(Of String, String)()

        Public Sub New()
        End Sub

        Friend Property Id As String
            Get
                Return PropertyValuesByName("Id")
            End Get
            Set(pId As String)
                PropertyValuesByName("Id") = pId
            End Set
        End Property

        Friend Property Name As String
            Get
                Return PropertyValuesByName("Name")
            End Get
            Set(pName As String)
                PropertyValuesByName("Name") = pName
            End Set
        End Property

        Friend Property EMailAddress As String
            Get
                Return PropertyValuesByName("EMailAddress")
            End Get
            Set(pEMailAddress As String)
                PropertyValuesByName("EMailAddress") = pEMailAddress
            End Set
        End Property

        Friend Property Groups As String() = New String() {}

        Friend Function HasProperty(pName As String) As Boolean
            Return PropertyValuesByName.ContainsKey(pName)
        End Function

        ''' <summary>
        ''' Returns pDefaultValue when the name was never set, and "" if no default is given.
        ''' </summary>
        Friend Function GetProperty(pName As String,
                                    Optional pDefaultValue As String = "") As String
            ' Return property value or default value
            Return If(HasProperty(pName) = False, pDefaultValue, PropertyValuesByName(pName))
        End Function
    End Class
End Class
End Namespace
