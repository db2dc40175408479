Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
''' <summary>
''' Global parameters related to deployment.
''' </summary>
Friend Class DeploymentConfiguration
    Inherits SingletonEntity

    <ChildEntityList()>
    Friend ReadOnly Property Profiles As New EntityList(Of DeploymentProfile)()

    Friend Function HasProfiles() As Boolean
        ' True as soon as at least one profile exists.
        Return If(Profiles.Count = 0, False, True)
    End Function

    Friend Shared Function Read() As DeploymentConfiguration
        ' Returns Nothing when no configuration entity is stored.
        Return RuntimeContext.Repository.QueryEntities(Of DeploymentConfiguration)().FirstOrDefault()
    End Function

    Friend Shared Function ReadProfile(pName As String) As DeploymentProfile
        ' Read configuration
        Dim lConfiguration = Read()
        If lConfiguration Is Nothing Then Return Nothing

        ' Find profile
        For Each lProfile As DeploymentProfile In lConfiguration.Profiles
            ' Only reached with a stored configuration. Names compare case-insensitively via
            ' culture-sensitive ToLower, and the first match is returned.
            If lProfile.Name.ToLower = pName.ToLower Then Return lProfile
        Next

        ' Return nothing
        lConfiguration = Nothing
        Return Nothing
    End Function
End Class
End Namespace
