' Reads users and groups from the local machine or an Active Directory domain into a
' UserDirectoryContent. ReadContent opens a PrincipalContext and enumerates every group. It keeps
' only groups for which GetUserGroupQuery returns a query, and turns their direct user members
' into User entities whose type, language fallback, culture and time zone come from that query.
' The stored properties Type, Host, Port, Container, UseCredentials and Credentials configure the
' connection, and Host, Port and Container take effect only in Domain mode. TestConnection reuses
' the full read as a connectivity check.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  Friend Class ActiveDirectoryUserDirectory
    Inherits QueryableUserDirectory

    Friend Enum ActiveDirectoryType As Byte
      Machine = 0
      Domain = 1
    End Enum

    <EntityProperty()>
    Friend Property Type As ActiveDirectoryType = ActiveDirectoryType.Machine

    <EntityProperty()>
    Friend Property Host As String = String.Empty

    <EntityProperty()>
    Friend Property Port As Short = 389

    <EntityProperty()>
    Friend Property Container As String = String.Empty

    ''' <summary>
    ''' When False, ReadContent ignores Credentials and binds with RuntimeContext.Credentials
    ''' instead.
    ''' </summary>
    <EntityProperty()>
    Friend Property UseCredentials As Boolean = False

    <EntityProperty()>
    Friend Property Credentials As Credentials = Nothing

    Friend Overrides Function ReadContent() As UserDirectoryContent
      Dim mContent As UserDirectoryContent = Nothing
      Dim mContext As PrincipalContext = Nothing
      Dim mSearcher As PrincipalSearcher = Nothing
      Dim mUser As User = Nothing
      Dim mDirectoryEntry As DirectoryEntry = Nothing
      Dim mUserGroup As UserGroup = Nothing
      Dim mUserGroupQuery As UserDirectoryUserGroupQuery = Nothing
      Dim mCredentials As Credentials = Nothing

      ' The first argument is True only for a domain directory; the other two are the same for
      ' every read.
      mContent = New UserDirectoryContent(Me.Type = ActiveDirectoryType.Domain, False, True)
      mCredentials = RuntimeContext.Credentials
      If Me.UseCredentials Then mCredentials = Me.Credentials

      Try
      Select Case Me.Type
        Case ActiveDirectoryType.Machine
          mContext = New PrincipalContext(ContextType.Machine)
          mSearcher = New PrincipalSearcher(New GroupPrincipal(mContext))
        Case ActiveDirectoryType.Domain
          Dim mException As Exception = Nothing
          Try
            ' A plain bind is tried first. Any failure except a thread abort is kept so that a
            ' second bind with Negotiate and SSL can be tried. Domain mode reads
            ' mCredentials.Username and Password, so the chosen credentials must be set.
            mContext = New PrincipalContext(ContextType.Domain, Me.Host & ":" & Me.Port.ToString(), Me.Container, mCredentials.Username, mCredentials.Password.PlainText)
            mSearcher = New PrincipalSearcher(New GroupPrincipal(mContext))
          Catch ex As System.Threading.ThreadAbortException
            Throw
          Catch ex As Exception
            mException = ex
          End Try
          If mException IsNot Nothing Then
            ' A context created before the failure is released before it is replaced; if the
            ' secure bind also throws, the exception leaves ReadContent and the Finally block
            ' still runs.
            If mContext IsNot Nothing Then mContext.Dispose()
            mContext = New PrincipalContext(ContextType.Domain, Me.Host & ":" & Me.Port.ToString(), Me.Container, ContextOptions.Negotiate Or ContextOptions.SecureSocketLayer, mCredentials.Username, mCredentials.Password.PlainText)
            mSearcher = New PrincipalSearcher(New GroupPrincipal(mContext))
          End If
      End Select

      For Each mGroupPrincipal As GroupPrincipal In mSearcher.FindAll()
        ' Groups without a query are skipped entirely, so their members are read only if they also
        ' belong to a queried group.
        mUserGroupQuery = Me.GetUserGroupQuery(mGroupPrincipal.Name)
        If mUserGroupQuery IsNot Nothing Then
          mUserGroup = New UserGroup
          mUserGroup.Name = mGroupPrincipal.Name
          mUserGroup.UserDirectory = Me
          mUserGroup.UserDirectoryId = mGroupPrincipal.Sid.Value
          ' Only direct members that are user principals are taken; nested groups and other
          ' principal kinds are passed over.
          For Each mPrincipal As Principal In mGroupPrincipal.Members
            If TypeOf mPrincipal Is UserPrincipal Then
              mUser = New User
              With CType(mPrincipal, UserPrincipal)
                mDirectoryEntry = CType(.GetUnderlyingObject(), DirectoryEntry)
                mUser.Name = If(.DisplayName Is Nothing, .Name, .DisplayName)
                mUser.Type = mUserGroupQuery.MembersType
                ' The e-mail address falls back from the principal's EmailAddress to the first
                ' value of the raw mail attribute, then to an empty string.
                If .EmailAddress IsNot Nothing AndAlso .EmailAddress <> String.Empty Then
                  mUser.EMailAddress = .EmailAddress
                ElseIf mDirectoryEntry.Properties("mail") Is Nothing OrElse mDirectoryEntry.Properties("mail").Count = 0 OrElse mDirectoryEntry.Properties("mail")(0) Is Nothing Then
                  mUser.EMailAddress = String.Empty
                Else
                  mUser.EMailAddress = mDirectoryEntry.Properties("mail")(0).ToString()
                End If
                ' Only the part of preferredLanguage before the first hyphen is used, so "de-CH"
                ' is looked up as "de". A missing value, or a code Language.FromCode does not
                ' resolve, gives the query's DefaultLanguage.
                mUser.Language = If(mDirectoryEntry.Properties("preferredLanguage").Value Is Nothing, mUserGroupQuery.DefaultLanguage, Language.FromCode(mDirectoryEntry.Properties("preferredLanguage").Value.ToString().Split("-"c).First(), mUserGroupQuery.DefaultLanguage))
                mUser.Culture = mUserGroupQuery.Culture
                mUser.TimeZone = mUserGroupQuery.TimeZone
                mUser.HasWindowsAccount = True
                mUser.WindowsAccountName = WindowsSupporter.GetDownLevelWindowsAccountName(.Sid)
                mUser.UserDirectory = Me
                mUser.UserDirectoryId = mPrincipal.Sid.Value
              End With
              mContent.AddOrUpdateUser(mUser)
              ' The group receives the instance the content returns for this SID, not mUser
              ' itself, so a user met again in another group is taken from the content each time.
              mUserGroup.Users.Add(mContent.GetUser(mPrincipal.Sid.Value))
            End If
          Next
          ' Groups left with no user members are not added to the content.
          If mUserGroup.Users.Count <> 0 Then mContent.UserGroups.Add(mUserGroup)
        End If
      Next

      Finally
        ' Runs whether or not a bind or the search failed, so each context and searcher that was
        ' created is released.
        If mSearcher IsNot Nothing Then mSearcher.Dispose()
        If mContext IsNot Nothing Then mContext.Dispose()
      End Try

      Return mContent
    End Function

    ''' <summary>
    ''' Performs a complete read and discards the result, so the check costs as much as a real
    ''' import. On failure the exception is handed back through pException and the result is False.
    ''' </summary>
    Friend Function TestConnection(ByRef pException As Exception) As Boolean
      Try
        Me.ReadContent()
        Return True
      Catch ex As Exception
        pException = ex
        Return False
      End Try
    End Function

  End Class

End Namespace
