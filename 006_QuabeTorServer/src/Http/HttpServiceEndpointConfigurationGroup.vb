' Sorts endpoint configurations into groups whose members share protocol, authentication method,
' user directory, identity provider and CORS setting. Each group is created from its first
' member's settings, since all members share them, and then receives every member of its key.
Namespace Http
Partial Friend Class HttpServiceEndpointConfigurationGroup

    Friend Shared Function FromConfigurations(pConfigurations As IEnumerable(Of HttpServiceEndpointConfiguration)) As IEnumerable(Of HttpServiceEndpointConfigurationGroup)
        Dim vGroups As New List(Of HttpServiceEndpointConfigurationGroup)
        Dim vKey As String = String.Empty
        Dim vKeys As New Dictionary(Of String, List(Of HttpServiceEndpointConfiguration))

        For Each vConfiguration As HttpServiceEndpointConfiguration In pConfigurations
            ' Endpoints without a user directory or identity provider use Guid.Empty in that slot,
            ' so they share a key with each other. "☼" only separates the five fields.
            vKey = vConfiguration.Protocol.ToString & "☼" & vConfiguration.AuthenticationMethod.ToString & "☼" & If(vConfiguration.AuthenticationUserDirectory IsNot Nothing, vConfiguration.AuthenticationUserDirectory.Id.ToString, Guid.Empty.ToString) & "☼" & If(vConfiguration.AuthenticationIdentityProvider IsNot Nothing, vConfiguration.AuthenticationIdentityProvider.Id.ToString, Guid.Empty.ToString) & "☼" & vConfiguration.Service.AllowsCors.ToString

            With vKeys
                If Not .ContainsKey(vKey) Then
                    .Add(vKey, New List(Of HttpServiceEndpointConfiguration))
                End If

                .Item(vKey).Add(vConfiguration)
            End With
        Next

        For Each vKeyItem As KeyValuePair(Of String, List(Of HttpServiceEndpointConfiguration)) In vKeys
            ' Protocol is part of the key but is not passed to the group.
            vGroups.Add(New HttpServiceEndpointConfigurationGroup(vKeyItem.Value.First.Service.AllowsCors, vKeyItem.Value.First.AuthenticationMethod, vKeyItem.Value.First.AuthenticationUserDirectory, vKeyItem.Value.First.AuthenticationIdentityProvider))

            vGroups.Last.Configurations.AddRange(vKeyItem.Value)
        Next

        Return vGroups
    End Function

End Class
End Namespace
