' Maps a group name from an identity provider to settings for that group's users: whether they are
' administrators, and optionally whether they are added to a local user group. Validation requires
' the group name. When adding to a user group is enabled, it also requires a group that has no
' user directory.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  Friend Class IdentityProviderGroupMapping
    Inherits ComponentEntity


#Region "Construction"

    Public Sub New()

      MyBase.New()

    End Sub

#End Region

#Region "Properties"

    <EntityProperty>
    Friend Property IdentityProviderGroupName As String = String.Empty

    <EntityProperty>
    Friend Property UsersOfThisGroupAreAdministrators As Boolean = False

    <EntityProperty>
    Friend Property AddUsersToUserGroup As Boolean = False

    <EntityProperty>
    Friend Property UserGroup As UserGroup = Nothing

#End Region

#Region "Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      If (Me.IdentityProviderGroupName = String.Empty) Then

        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("IdentityProviderGroupName"))

      End If

      ' UserGroup is checked only when AddUsersToUserGroup is True. When it is False, UserGroup
      ' may be empty or set without any message.
      If (Me.AddUsersToUserGroup) Then

        If (Me.UserGroup Is Nothing) Then

          pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("UserGroup"))

        End If

        ' This check and the one above exclude each other. A missing group gives the
        ' empty-property message, and a group with a UserDirectory gives the synchronization
        ' message instead.
        If (Me.UserGroup IsNot Nothing AndAlso Me.UserGroup.UserDirectory IsNot Nothing) Then

          pResult.AddValidationMessage(Me.CreateUserGroupCannotBeSynchronizedFromAUserDirectoryValidationMessage)

        End If

      End If

    End Sub

    ''' <summary>
    ''' Builds a message from a localization key with no format arguments and attaches it to this
    ''' entity.
    ''' </summary>
    Protected Function CreateUserGroupCannotBeSynchronizedFromAUserDirectoryValidationMessage() As EntityValidationMessage

      Return New EntityValidationMessage(Me, New LocalizableString("[@Core.Entity.IdentityProviderGroupMapping.ValidationMessage.UserGroupCannotBeSynchronizedFromAUserDirectory@]", {}))

    End Function

#End Region

  End Class
End Namespace
