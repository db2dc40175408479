' Builds a user directory's groups and users from an XML file at FilePath. All UserGroup elements
' are read first, indexed by name and by Id, so User elements can reference groups by Id
' regardless of where they appear in the file. Each user is linked to a known language and to its
' groups before being added to the result. Duplicate groups, unknown languages and unknown group
' references stop the read with an exception.
Imports System.Globalization
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Xml

Namespace Persistency.Entities
	Friend Class XmlFileUserDirectory
		Inherits UserDirectory

		Public Sub New()
			FilePath = String.Empty
		End Sub

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property FilePath As String

		''' <summary>
		''' An empty FilePath is reported as a validation message in addition to the base class
		''' checks.
		''' </summary>
		Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			If Me.FilePath = String.Empty Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("FilePath"))
			End If
		End Sub

		Friend Overrides Function ReadContent() As UserDirectoryContent
			Dim vUser As User = Nothing
			Dim vUserGroup As UserGroup = Nothing

			Dim vUserGroupByUserDirectoryId As New Dictionary(Of String, UserGroup)
			Dim vUserGroupByName As New Dictionary(Of String, UserGroup)

			Dim vContent As New UserDirectoryContent(True, True, True)

			Dim vXmlDocument As XmlDocument = Nothing

			' Load all languages for later use.
			Dim vLanguageByCode As New Dictionary(Of String, Language)
			' Add throws if two languages share a code, so codes must be unique.
			For Each vLanguage In RuntimeContext.Repository.QueryEntities(Of Language)()
				vLanguageByCode.Add(vLanguage.Code, vLanguage)
			Next

			' Load file content.
			vXmlDocument = XmlDocument.FromFile(FilePath)

			For Each vUserGroupXmlElement In vXmlDocument.RootElement.GetChildElements("UserGroup")
				vUserGroup = New UserGroup
				vUserGroup.Name = vUserGroupXmlElement.GetAttribute("Name", "")
				vUserGroup.UserDirectory = Me
				vUserGroup.UserDirectoryId = vUserGroupXmlElement.GetAttribute("Id", "")

				' Group names and group Ids are each checked for uniqueness separately; a repeat
				' of either aborts the whole read.
				If vUserGroupByName.ContainsKey(vUserGroup.Name) Then
					Throw New Exception("User group '" & vUserGroup.Name & "' is declared more than once in the user directory.")
				Else
					vUserGroupByName.Add(vUserGroup.Name, vUserGroup)
				End If

				If vUserGroupByUserDirectoryId.ContainsKey(vUserGroup.UserDirectoryId) Then
					Throw New Exception("User group '" & vUserGroup.UserDirectoryId & "' is declared more than once in the user directory.")
				Else
					vUserGroupByUserDirectoryId.Add(vUserGroup.UserDirectoryId, vUserGroup)
				End If

				vContent.UserGroups.Add(vUserGroup)
			Next

			For Each vUserXmlElement In vXmlDocument.RootElement.GetChildElements("User")
				vUser = New User
				With vUser
					.Name = vUserXmlElement.GetAttribute("Name", "")
					.MatchCode = vUserXmlElement.GetAttribute("MatchCode", "")
					' Type is parsed as a byte and cast to UserType; a non-numeric value throws.
					.Type = CType(Convert.ToByte(vUserXmlElement.GetAttribute("Type", "")), UserType)

					If Not vLanguageByCode.ContainsKey(vUserXmlElement.GetAttribute("LanguageCode", "")) Then
						Throw New Exception("User '" & vUserXmlElement.GetAttribute("Name", "") & "' references invalid language code '" & vUserXmlElement.GetAttribute("LanguageCode", "") & "'.")
					Else
						.Language = vLanguageByCode(vUserXmlElement.GetAttribute("LanguageCode", ""))
					End If

					.EMailAddress = vUserXmlElement.GetAttribute("EMailAddress", "")
					' Unknown time zone Ids and culture names throw from the .NET lookups and stop
					' the read.
					.TimeZone = TimeZoneInfo.FindSystemTimeZoneById(vUserXmlElement.GetAttribute("TimeZone", ""))
					.Culture = CultureInfo.GetCultureInfo(vUserXmlElement.GetAttribute("Culture", ""))

					' Convert.ToBoolean accepts "True" or "False" in any letter case; any other
					' text throws.
					.HasWindowsAccount = Convert.ToBoolean(vUserXmlElement.GetAttribute("HasWindowsAccount", ""))
					If .HasWindowsAccount Then
						.WindowsAccountName = vUserXmlElement.GetAttribute("WindowsAccountName", "")
					End If

					.HasCustomCredentials = Convert.ToBoolean(vUserXmlElement.GetAttribute("HasCustomCredentials", ""))
					' The initial password is read as plain text from the file and stored
					' encrypted.
					If .HasCustomCredentials Then
						.CustomUsername = vUserXmlElement.GetAttribute("CustomUsername", "")
						.CustomPassword = Data.EncryptedString.FromPlainText(vUserXmlElement.GetAttribute("InitialCustomPassword", ""))
					End If

					For Each vUserGroupMembershipElement In vUserXmlElement.GetChildElements("UserGroupMembership")
						If Not vUserGroupByUserDirectoryId.ContainsKey(vUserGroupMembershipElement.GetAttribute("UserGroupId", "")) Then
							Throw New Exception("User '" & .Name & "' references user group '" & vUserGroupMembershipElement.GetAttribute("UserGroupId", "") & "' which does not exist in the user directory.")
						Else
							' The user is added to the group's Users before it is added to the
							' content, so memberships are complete at that point.
							vUserGroupByUserDirectoryId(vUserGroupMembershipElement.GetAttribute("UserGroupId", "")).Users.Add(vUser)
						End If
					Next

					.UserDirectory = Me
					.UserDirectoryId = vUserXmlElement.GetAttribute("Id", "")
				End With

				vContent.AddOrUpdateUser(vUser)
			Next

			Return vContent
		End Function
	End Class
End Namespace
