' Builds a user directory's content from a CSV file whose first column names the record kind,
' either usergroup or user, compared case-insensitively. ReadContent makes two passes over the
' file's entries. The first pass collects groups into lookups by directory id and by name. The
' second builds users and attaches them to those groups, so a user row may reference a group
' declared later in the file. Languages are resolved against the repository, and any malformed or
' unresolved value aborts the whole read with an exception.
Imports System.Globalization
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  Friend Class CsvFileUserDirectory
    Inherits UserDirectory

    <EntityProperty()>
    Friend Property FilePath As String

    Public Sub New()
      MyBase.New()

      ' Initialize properties that otherwise would be null or have environment-specific default values.
      Me.FilePath = String.Empty
    End Sub

    #Region "Validation"

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>	Collects the validation messages. </summary>
    ''' <param name="pResult">	[in,out] The result of the validation. </param>
    '''-------------------------------------------------------------------------------------------------
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      ' Only an empty path is rejected; whether the file exists is not checked during validation.
      If (Me.FilePath = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("FilePath"))
    End Sub

    #End Region

    Friend Overrides Function ReadContent() As UserDirectoryContent
      Dim lContent As New UserDirectoryContent(True, True, True)
      Dim lUserGroup As UserGroup = Nothing
      Dim lUserGroupById As New Dictionary(Of String, UserGroup)
      Dim lUserGroupByName As New Dictionary(Of String, UserGroup)
      Dim lUser As User = Nothing
      Dim lLanguageByCode As New Dictionary(Of String, Language)
      ' Language codes are keyed exactly as stored with the default case-sensitive comparer, so a
      ' user's language column must match the code's text and case; two languages sharing a code
      ' make Add throw.
      For Each lLanguage In RuntimeContext.Repository.QueryEntities(Of Language)()
        lLanguageByCode.Add(lLanguage.Code, lLanguage)
      Next
      Using lCsvFile As New CsvFile(Me.FilePath)
        ' Example: a row with columns UserGroup, G1, Admins matches after ToLower and yields a
        ' group with directory id G1 and name Admins.
        For Each lEntry In From qEntry In lCsvFile.Entries Where qEntry.Columns.First.ToLower = "usergroup"
          lUserGroup = New UserGroup()

          lUserGroup.Name = lEntry.Columns(2)
          lUserGroup.UserDirectory = Me
          lUserGroup.UserDirectoryId = lEntry.Columns(1)
          ' Name and id must each be unique across all group rows; either duplicate aborts the
          ' read, so no partial content is returned.
          If (lUserGroupByName.ContainsKey(lUserGroup.Name)) Then
            Throw New Exception(String.Format("User group '{0}' is declared more than once in the user directory.", lUserGroup.Name))
          End If
          lUserGroupByName.Add(lUserGroup.Name, lUserGroup)
          If (lUserGroupById.ContainsKey(lUserGroup.UserDirectoryId)) Then
            Throw New Exception(String.Format("User group '{0}' is declared more than once in the user directory.", lUserGroup.UserDirectoryId))
          End If
          lUserGroupById.Add(lUserGroup.UserDirectoryId, lUserGroup)
          lContent.UserGroups.Add(lUserGroup)
        Next
        For Each lEntry In From qEntry In lCsvFile.Entries Where qEntry.Columns.First.ToLower = "user"
          lUser = New User()

          With lUser
            .Name = lEntry.Columns(2)
            .MatchCode = lEntry.Columns(3)
            ' Column 4 must parse as a byte, which is then cast to the user type; a non-numeric
            ' value makes Convert.ToByte throw.
            .Type = CType(Convert.ToByte(lEntry.Columns(4)), Security.UserType)
            If (Not lLanguageByCode.ContainsKey(lEntry.Columns(5))) Then Throw New Exception(String.Format("User '{0}' references invalid language code '{1}'.", lEntry.Columns(1), lEntry.Columns(5)))
            .Language = lLanguageByCode.Item(lEntry.Columns(5))
            .EMailAddress = lEntry.Columns(6)
            ' The time zone id and culture name must be known to the system, otherwise these
            ' framework lookups throw.
            .TimeZone = TimeZoneInfo.FindSystemTimeZoneById(lEntry.Columns(7))
            .Culture = CultureInfo.GetCultureInfo(lEntry.Columns(8))
            .HasWindowsAccount = Convert.ToBoolean(lEntry.Columns(9))
            .WindowsAccountName = lEntry.Columns(10)
            .HasCustomCredentials = Convert.ToBoolean(lEntry.Columns(11))
            .CustomUsername = lEntry.Columns(12)
            ' Column 13 holds the password in plain text, and it is wrapped into an encrypted
            ' string here.
            .CustomPassword = Data.EncryptedString.FromPlainText(lEntry.Columns(13))
            ' Every column from 14 onward is a group id, and blank cells are skipped, so rows may
            ' carry trailing empty columns. The user is added to each group's Users before the
            ' user itself is added to the content.
            For lIndex = 14 To lEntry.Columns.Count - 1
              If (lEntry.Columns(lIndex) <> String.Empty) Then
                If (Not lUserGroupById.ContainsKey(lEntry.Columns(lIndex))) Then Throw New Exception(String.Format("User '{0}' references user group '{1}' which does not exist in the user directory.", lEntry.Columns(1), lEntry.Columns(lIndex)))
                lUserGroupById(lEntry.Columns(lIndex)).Users.Add(lUser)
              End If
            Next
            .UserDirectory = Me
            .UserDirectoryId = lEntry.Columns(1)
          End With

          lContent.AddOrUpdateUser(lUser)
        Next
      End Using

      Return lContent
    End Function
  End Class
End Namespace
