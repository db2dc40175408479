Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  ''' <summary>
  ''' Keeps internal users and user groups in step with an external directory; subclasses supply the
  ''' directory data through ReadContent.
  ''' </summary>
  Friend MustInherit Class UserDirectory
    Inherits RootEntity

#Region "Fields"

    Private _Name As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of the <see cref="UserDirectory"/> class.
    ''' </summary>
    Protected Sub New()
      MyBase.New()
      ' Starts empty, which validation rejects until a name is given.
      Me.Name = String.Empty
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the name of the <see cref="UserDirectory"/>.
    ''' </summary>
    ''' <value>A <see cref="String"/> representing the name of the <see cref="UserDirectory"/>.</value>
    ''' <remarks>Corresponds to the Name property of the persisted object.</remarks>
    <EntityProperty()> _
    Friend Property Name As String
      Get
        Return _Name
      End Get
      Set(pValue As String)
        _Name = pValue
      End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Collects all validation messages.
    ''' </summary>
    ''' <param name="pResult">An <see cref="EntityValidationResult"/> object to collect the validation messages.</param>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      ' In Visual Basic a Nothing string also equals String.Empty, so an unset name is rejected
      ' too; a name of only spaces passes.
      If Me.Name = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Name"))
    End Sub

    Friend Overrides Function GetCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), Me.Name)
    End Function

#Region "Directory data replication"

    ''' <summary>
    ''' When pContent is omitted, the directory is read through ReadContent. Users and groups are
    ''' matched by UserDirectoryId. User deletion failures come back in the result instead of being
    ''' thrown.
    ''' </summary>
    Friend Function Synchronize(Optional pContent As UserDirectoryContent = Nothing) As UserDirectorySynchronizationResult

      Dim lContent As UserDirectoryContent = pContent
      Dim lDirectoryUserGroup As UserGroup = Nothing

      Dim lDirectoryUsers As EntityList(Of User) = Nothing
      Dim lNewModifiedDirectoryUsers As New EntityList(Of User)
      Dim lAllToBeDeletedInternalUsers As New EntityList(Of User)
      Dim lModifiedInternalUsers As New EntityList(Of User)
      Dim lNewInternalUsers As New EntityList(Of User)
      Dim lAllToBeDeletedInternalUserGroups As New EntityList(Of UserGroup)
      Dim lModifiedIntenalUserGroups As New EntityList(Of UserGroup)
      Dim lNewInternalUserGroups As New EntityList(Of UserGroup)
      Dim lActiveInternalUsers As EntityList(Of User) = Nothing
      Dim lActiveInternalUserGroups As EntityList(Of UserGroup) = Nothing

      Dim lResult As New UserDirectorySynchronizationResult

      ' The directory is read before the exclusive write context opens, so that read runs outside
      ' the context.
      If lContent Is Nothing Then
        lContent = Me.ReadContent()
      End If
      ' All queries, persists and deletes run in one exclusive write context, which Using disposes
      ' even when an exception is thrown.
      Using RuntimeContext.Repository.CreateExclusiveWriteContext()
        lActiveInternalUsers = RuntimeContext.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("UserDirectory", EntityPropertyQueryOperator.Equals, Me))
        lActiveInternalUserGroups = RuntimeContext.Repository.QueryEntities(Of UserGroup)(New EntityPropertyQueryCondition("UserDirectory", EntityPropertyQueryOperator.Equals, Me))
        'Activate active users and user groups - deactivate in- active.
        For Each lInternalUser In lActiveInternalUsers
          ' Internal users still in the directory are updated; the rest are deleted. Groups are
          ' sorted the same way below.
          If lContent.ContainsUser(lInternalUser.UserDirectoryId) Then
            lNewModifiedDirectoryUsers.Add(lInternalUser)
          Else
            lAllToBeDeletedInternalUsers.Add(lInternalUser)
          End If
        Next
        For Each lInternalUserGroup In lActiveInternalUserGroups
          If lContent.ContainsUserGroup(lInternalUserGroup.UserDirectoryId) Then
            lModifiedIntenalUserGroups.Add(lInternalUserGroup)
          Else
            lAllToBeDeletedInternalUserGroups.Add(lInternalUserGroup)
          End If
        Next

        For Each lDirectoryUser In lContent.Users
          ' A directory user with no internal match is persisted directly as a new internal user.
          If Not (lActiveInternalUsers.Contains(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, lDirectoryUser.UserDirectoryId))) Then
            lNewInternalUsers.Add(lDirectoryUser)
          End If
        Next
        For Each lDirectoryUserGroup In lContent.UserGroups
          If Not (lActiveInternalUserGroups.Contains(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, lDirectoryUserGroup.UserDirectoryId))) Then
            lNewInternalUserGroups.Add(lDirectoryUserGroup)
          End If
        Next

        'Persist new users in order to ensure a valid ID for relationship persisting
        For Each lNewInternalUser As User In lNewInternalUsers
          lNewInternalUser.Persist()
          ' New users join this list so that group membership can find them by UserDirectoryId.
          lModifiedInternalUsers.Add(lNewInternalUser)
        Next
        'Fully copy new user data directory data.
        For Each lExistingInternalUser In lNewModifiedDirectoryUsers
          ' A directory that does not supply e-mail addresses or credentials causes the local
          ' values to be kept.
          Me.CopyDataFromUserDirectoryUser(lExistingInternalUser, lContent.GetUser(lExistingInternalUser.UserDirectoryId), lContent.SupportsEMailAddresses = False, lContent.SupportsCustomCredentials = False, lContent.SupportsWindowsCredentials = False)
          lExistingInternalUser.Persist()
          lModifiedInternalUsers.Add(lExistingInternalUser)
        Next
        'Copy user group data and assign existing and new users.
        For Each lInternalUserGroup In lNewInternalUserGroups
          ' A new group still lists the directory's user objects; they are replaced by the
          ' matching users from lModifiedInternalUsers.
          lDirectoryUsers = New EntityList(Of User)
          For Each lDirectoryUser In lInternalUserGroup.Users
            lDirectoryUsers.Add(lModifiedInternalUsers.QueryEntities(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, lDirectoryUser.UserDirectoryId)).FirstOrDefault())
          Next
          ' Clear first so none of the directory's own user objects stay in the group.
          lInternalUserGroup.Users.Clear()
          lInternalUserGroup.Users.AddRange(lDirectoryUsers)
          lInternalUserGroup.Persist()
        Next
        For Each lExistingInternalUserGroup In lModifiedIntenalUserGroups
          lDirectoryUserGroup = lContent.GetUserGroup(lExistingInternalUserGroup.UserDirectoryId)
          ' Existing groups always take the directory's current name.
          lExistingInternalUserGroup.Name = lDirectoryUserGroup.Name
          ' Only members from this directory are dropped; members from other directories stay in
          ' the group.
          For Each lExistingInternalUser In lExistingInternalUserGroup.Users.QueryEntities(New EntityPropertyQueryCondition("UserDirectory", EntityPropertyQueryOperator.Equals, Me))
            lExistingInternalUserGroup.Users.Remove(lExistingInternalUser)
          Next
          lDirectoryUsers = New EntityList(Of User)
          For Each lDirectoryUser In lDirectoryUserGroup.Users
            lDirectoryUsers.Add(lModifiedInternalUsers.QueryEntities(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, lDirectoryUser.UserDirectoryId)).FirstOrDefault())
          Next
          ' Membership from this directory is rebuilt entirely from the current directory data.
          lExistingInternalUserGroup.Users.AddRange(lDirectoryUsers)
          lExistingInternalUserGroup.Persist()
        Next

        'Delete to-be-deleted user groups
        For Each lInternalUserGroup In lAllToBeDeletedInternalUserGroups
          lInternalUserGroup.Delete()
        Next
        'Delete users
        For Each lToBeDeletedInternalUser In lAllToBeDeletedInternalUsers
          ' A failed user deletion is recorded and the loop continues; the user stays stored.
          Dim lDeletionResult As RepositoryOperationResult = lToBeDeletedInternalUser.Delete()
          If Not (lDeletionResult.Success) Then lResult.UserDeletionExceptionsByUser.Add(lToBeDeletedInternalUser, lDeletionResult.Exception)
        Next
      End Using
      ' An empty UserDeletionExceptionsByUser means every user deletion succeeded.
      Return lResult

    End Function

    ''' <summary>
    ''' CopyFrom overwrites pUser with directory data; fields flagged for preserving are captured
    ''' first and restored afterwards. ThemeName and MatchCode are always kept.
    ''' </summary>
    Private Sub CopyDataFromUserDirectoryUser(pUser As User, pUserDirectoryUser As User, pPreserveEMailAddress As Boolean, pPreserveCustomCredentials As Boolean, pPreserveWindowsCredentials As Boolean)
      Dim lEMailAddress As String = pUser.EMailAddress
      Dim lHasWindowsAccount As Boolean = False
      Dim lWindowsAccountName As String = String.Empty
      Dim lHasCustomCredentials As Boolean = False
      Dim lCustomUsername As String = String.Empty
      Dim lCustomPassword As String = String.Empty
      Dim lCustomCredentialsByUsername As New Dictionary(Of String, String)
      Dim lThemeName As String = String.Empty
      Dim lMatchCode As String = String.Empty

      If pUser.HasCustomCredentials = True Then
        ' Keeps the old username so that the copied password can be applied again below if the
        ' username is unchanged after the copy.
        lCustomCredentialsByUsername.Add(pUser.CustomUsername, pUser.CustomPassword.PlainText)
      End If
      lThemeName = pUser.ThemeName
      lMatchCode = pUser.MatchCode

      ' Captured before CopyFrom, which would overwrite these values.
      If pPreserveCustomCredentials = True Then
        lHasCustomCredentials = pUser.HasCustomCredentials
        lCustomUsername = pUser.CustomUsername
        lCustomPassword = pUser.CustomPassword.PlainText
      End If
      If pPreserveWindowsCredentials = True Then
        lHasWindowsAccount = pUser.HasWindowsAccount
        lWindowsAccountName = pUser.WindowsAccountName
      End If
      pUser.CopyFrom(pUserDirectoryUser)
      If pPreserveCustomCredentials = True Then
        pUser.HasCustomCredentials = lHasCustomCredentials
        pUser.CustomUsername = lCustomUsername
        pUser.CustomPassword = EncryptedString.FromPlainText(lCustomPassword)
      End If
      If pPreserveWindowsCredentials = True Then
        pUser.HasWindowsAccount = lHasWindowsAccount
        pUser.WindowsAccountName = lWindowsAccountName
      End If
      If pPreserveEMailAddress = True Then
        pUser.EMailAddress = lEMailAddress
      End If
      ' These are never taken from the directory.
      pUser.ThemeName = lThemeName
      pUser.MatchCode = lMatchCode

      'If the current user had custom credentials, then is has an EncryptedString object with PersistenceMode set to Whatever.
      'During the copy, the credentials may have been updated, but the PersistenceMode of the custom password of the current user
      'is still set to Whatever, causing the password not being updated. So, the PersistenceMode need to be set to WhateverExplicitlyForcedAsPlainText
      'in order to really set the new password regardless of the settings for EncryptionMode or requirement of encryption. The PersistenceMode of the 
      'changed custom password will increase to the setting of the container object once it is assigned to the custom password property of a PersistableObject.
      If pUser.HasCustomCredentials = True AndAlso lCustomCredentialsByUsername.ContainsKey(pUser.CustomUsername) Then
        ' Runs only when the username after copying equals the one held before; the copied
        ' password is set again, so a password changed in the directory is kept.
        pUser.CustomPassword = EncryptedString.FromPlainText(pUser.CustomPassword.PlainText)
      End If

    End Sub

    ''' <summary>
    ''' Snapshot of one directory's users and groups. The Supports flags tell Synchronize which user
    ''' fields the directory supplies.
    ''' </summary>
    Friend Class UserDirectoryContent

#Region "Properties"

      Friend ReadOnly Property Users As New EntityList(Of User)
      Friend ReadOnly Property UserGroups As New EntityList(Of UserGroup)
      Friend Property SupportsEMailAddresses As Boolean = False
      Friend Property SupportsCustomCredentials As Boolean = False
      Friend Property SupportsWindowsCredentials As Boolean = False

#End Region

#Region "Constructors"

      Friend Sub New(pSupportsEMailAddresses As Boolean, pSupportsCustomCredentials As Boolean, pSupportsWindowsCredentials As Boolean)
        Me.SupportsEMailAddresses = pSupportsEMailAddresses
        Me.SupportsCustomCredentials = pSupportsCustomCredentials
        Me.SupportsWindowsCredentials = pSupportsWindowsCredentials
      End Sub

#End Region

#Region "Methods"

      ''' <summary>
      ''' A repeated UserDirectoryId does not add a second user. The stored user keeps its data and
      ''' takes only the higher Type of the two.
      ''' </summary>
      Friend Sub AddOrUpdateUser(pUser As User)
        Dim lUser As User = Nothing
        If Me.ContainsUser(pUser.UserDirectoryId) Then
          lUser = Me.GetUser(pUser.UserDirectoryId)
          If pUser.Type > lUser.Type Then
            lUser.Type = pUser.Type
          End If
        Else
          Me.Users.Add(pUser)
        End If
      End Sub

      Friend Function ContainsUser(pUserDirectoryId As String) As Boolean
        Return Me.Users.Contains(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, pUserDirectoryId))
      End Function

      Friend Function GetUser(pUserDirectoryId As String) As User
        ' Nothing when no user has this UserDirectoryId.
        Return Me.Users.QueryEntities(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, pUserDirectoryId)).FirstOrDefault
      End Function

      Friend Function ContainsUserGroup(pUserDirectoryId As String) As Boolean
        Return Me.UserGroups.Contains(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, pUserDirectoryId))
      End Function

      Friend Function GetUserGroup(pUserDirectoryId As String) As UserGroup
        ' Nothing when no group has this UserDirectoryId.
        Return Me.UserGroups.QueryEntities(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, pUserDirectoryId)).FirstOrDefault
      End Function

#End Region

    End Class

    Friend Class UserDirectorySynchronizationResult

#Region "Properties"

      ''' <summary>
      ''' One entry for each user whose deletion failed, with the exception the repository returned.
      ''' </summary>
      Friend ReadOnly Property UserDeletionExceptionsByUser As New Dictionary(Of User, Exception)

#End Region

    End Class

    ''' <summary>
    ''' Builds the content from the external directory; Synchronize calls it when no content is
    ''' passed in.
    ''' </summary>
    Friend MustOverride Function ReadContent() As UserDirectoryContent

#End Region

#End Region

  End Class
End Namespace
