' Edits one User entity through a General page and a Credentials page of fields. InitializeUi
' places the fields and hooks their events to UpdateUserInterface, and LoadSupportingData fills
' the drop-down lists. LoadEntityIntoUserInterface copies the entity into the fields, and
' WriteEntityFromUserInterface copies them back, clearing credential values whose checkbox is off.
' UpdateUserInterface is the shared refresh step: it toggles the credential inputs and shows a
' computed access key for API-level users with custom credentials. The fields are read-only
' auto-properties created once per sheet, so every method works on the same instances.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Diagnostics
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Sheet

Namespace Services.Management.Ui

	Class UserSheet
	Inherits EntitySheet(Of User)

  '#############################################################################################################################################################################

#Region "Variables"
#End Region

  '#############################################################################################################################################################################

#Region "Properties"

	''' <summary>
	''' Each field is built once with a bracketed resource key as its title; the same instance is
	''' placed on a page in InitializeUi and used by the load, write and update methods.
	''' </summary>
	Private ReadOnly Property GeneralPage_NameField As New TextField("[@ManagementService.Ui.UserSheet.GeneralPage.NameField.Title@]")
	Private ReadOnly Property GeneralPage_MatchCodeField As New TextField("[@ManagementService.Ui.UserSheet.GeneralPage.MatchCodeField.Title@]")
	Private ReadOnly Property GeneralPage_TypeField As New DropDownField("[@ManagementService.Ui.UserSheet.GeneralPage.TypeField.Title@]")
	Private ReadOnly Property GeneralPage_EMailAddressField As New TextField("[@ManagementService.Ui.UserSheet.GeneralPage.EMailAddressField.Title@]")
	Private ReadOnly Property GeneralPage_LanguageField As New DropDownField("[@ManagementService.Ui.UserSheet.GeneralPage.LanguageField.Title@]")
	Private ReadOnly Property GeneralPage_TimeZoneField As New DropDownField("[@ManagementService.Ui.UserSheet.GeneralPage.TimeZoneField.Title@]")
	Private ReadOnly Property GeneralPage_CultureField As New DropDownField("[@ManagementService.Ui.UserSheet.GeneralPage.CultureField.Title@]")
	Private ReadOnly Property GeneralPage_ThemeNameField As New DropDownField("[@ManagementService.Ui.UserSheet.GeneralPage.ThemeNameField.Title@]")

	''' <summary>
	''' In the SaaS edition the two Windows-account fields are hidden. The access key field is only
	''' written by UpdateUserInterface and never read back into the entity.
	''' </summary>
	Private ReadOnly Property CredentialsPage_HasWindowsAccountField As New CheckboxField("[@ManagementService.Ui.UserSheet.CredentialsPage.HasWindowsAccountField.Title@]")
	Private ReadOnly Property CredentialsPage_WindowsAccountNameField As New TextField("[@ManagementService.Ui.UserSheet.CredentialsPage.WindowsAccountNameField.Title@]")
	Private ReadOnly Property CredentialsPage_HasCustomCredentialsField As New CheckboxField("[@ManagementService.Ui.UserSheet.CredentialsPage.HasCustomCredentialsField.Title@]")
	Private ReadOnly Property CredentialsPage_CustomUsernameField As New TextField("[@ManagementService.Ui.UserSheet.CredentialsPage.CustomUsernameField.Title@]")
	Private ReadOnly Property CredentialsPage_CustomPasswordField As New TextField("[@ManagementService.Ui.UserSheet.CredentialsPage.CustomPasswordField.Title@]")
	Private ReadOnly Property CredentialsPage_AccessKeyField As New TextField("[@ManagementService.Ui.UserSheet.CredentialsPage.AccessKeyField.Title@]")

#End Region

  '#############################################################################################################################################################################

#Region "Ui"

	''' <summary>
	''' The parameterless constructor passes Nothing as pUser; Initialize runs only after the base
	''' constructor has received it.
	''' </summary>
	Friend Sub New(pUser As User)
		MyBase.New(Symbol.User, pUser)

		Initialize()
	End Sub

	Friend Sub New()
		Me.New(Nothing)
	End Sub

	Protected Overrides Sub InitializeUi()
		MyBase.InitializeUi()

		Dim lGeneralPage = Pages.AddItem(New SheetPage("[@ManagementService.Ui.UserSheet.GeneralPage.Title@]"))

#Region "Initialize General Group"
		With lGeneralPage.Components.AddItem(New Group()).CastAs(Of Group).Components
			.Add(GeneralPage_NameField)
			.Add(GeneralPage_MatchCodeField)
			.Add(GeneralPage_TypeField)
			' Changing the user type can cross the ApiUser threshold, so the access key visibility
			' is recomputed.
			AddHandler GeneralPage_TypeField.SelectionChanged, Sub() UpdateUserInterface()
			.Add(GeneralPage_EMailAddressField)
			.Add(GeneralPage_LanguageField)
			.Add(GeneralPage_TimeZoneField)
			.Add(GeneralPage_CultureField)
			.Add(GeneralPage_ThemeNameField)
		End With
#End Region

		Dim lCredentialsPage = Pages.AddItem(New SheetPage("[@ManagementService.Ui.UserSheet.CredentialsPage.Title@]"))

#Region "Initialize Credentials Group"
		With lCredentialsPage.Components.AddItem(New Group()).CastAs(Of Group).Components
			' In the SaaS edition the Windows-account fields are still added, only hidden, so the
			' load and write methods use them unchanged.
			If RuntimeContext.InstanceConfiguration.Edition = Edition.Saas Then
				CredentialsPage_HasWindowsAccountField.Visible = False
			End If
			.Add(CredentialsPage_HasWindowsAccountField)
			AddHandler CredentialsPage_HasWindowsAccountField.CheckedChanged, Sub() UpdateUserInterface()
			If RuntimeContext.InstanceConfiguration.Edition = Edition.Saas Then
				CredentialsPage_WindowsAccountNameField.Visible = False
			End If
			.Add(CredentialsPage_WindowsAccountNameField)
			.Add(CredentialsPage_HasCustomCredentialsField)
			AddHandler CredentialsPage_HasCustomCredentialsField.CheckedChanged, Sub() UpdateUserInterface()
			.Add(CredentialsPage_CustomUsernameField)
			' Refreshing when the username or password field loses focus keeps the displayed
			' access key in step with the edited credentials.
			AddHandler CredentialsPage_CustomUsernameField.LostFocus, Sub() UpdateUserInterface()
			' The password is entered obscured, although it is loaded as plain text from the
			' entity's encrypted value.
			CredentialsPage_CustomPasswordField.ObscureText = True
			.Add(CredentialsPage_CustomPasswordField)
			AddHandler CredentialsPage_CustomPasswordField.LostFocus, Sub() UpdateUserInterface()
			.Add(CredentialsPage_AccessKeyField)
		End With
#End Region

	End Sub

	Friend Overrides Function GetWindowWidth() As ComponentLength
		Return ComponentLength.FromAbsolute(700)
	End Function

	Friend Overrides Function GetWindowHeight() As ComponentLength
		Return ComponentLength.FromAbsolute(435)
	End Function

#End Region

  '#############################################################################################################################################################################

#Region "Functions"

	Protected Overrides Sub LoadSupportingData()
		MyBase.LoadSupportingData()

#Region "GeneralPage"

		' Type options come from the UserType enum; the write and update methods read the
		' selection back as a UserType.
		GeneralPage_TypeField.PopulateEnumValues(Of UserType)()

#Region "Initialize Language Dropdown Field"
		With GeneralPage_LanguageField
			' Each list is cleared before filling, so repeated loads do not duplicate items.
			.Items.Clear()

			For Each lLanguage In From qLanguage In RuntimeContext.Repository.QueryEntities(Of Language)()
														Select qLanguage
														Order By qLanguage.Name
				' Items carry the Language entity as tag, which lets LoadEntityIntoUserInterface
				' select by the entity's Language and lets the write method store the selected
				' object directly.
				.Items.Add(New DropDownInput.DropDownItem(lLanguage.Id.ToString(), lLanguage.Name, lLanguage))
			Next

			' Defaults to the first language by name, or to none when the repository holds no
			' languages.
			.SelectFirstOrNone()
		End With
#End Region

#Region "Initialize TimeZone Dropdown Field"
		With GeneralPage_TimeZoneField
			.Items.Clear()

			For Each lTimezone In RuntimeContext.GetTimezones()
				.Items.Add(New DropDownInput.DropDownItem(lTimezone.Id, lTimezone.DisplayName, lTimezone))
			Next

			' Preselects the server's local time zone by matching its Id.
			.SelectItemByValue(RuntimeContext.GetLocalTimezone().Id)
		End With
#End Region

#Region "Initialize Culture Dropdown Field"
		With GeneralPage_CultureField
			.Items.Clear()

			For Each lCulture In RuntimeContext.GetCultures()
				' Cultures are keyed by LCID, and the current culture is preselected by that same
				' key.
				.Items.Add(New DropDownInput.DropDownItem(lCulture.LCID, lCulture.DisplayName, lCulture))
			Next

			.SelectItemByValue(RuntimeContext.GetCurrentCulture().LCID)
		End With
#End Region

#Region "Initialize ThemeName Dropdown Field"
		With GeneralPage_ThemeNameField
			.Items.Clear()

			For Each lThemeName In UiSupporter.GetThemeNames()
				' A theme name serves as key, display text and tag at once.
				.Items.Add(New DropDownInput.DropDownItem(lThemeName, lThemeName, lThemeName))
			Next

			.SelectFirstOrNone()
		End With
#End Region

#End Region

	End Sub

	''' <summary>
	''' Drop-down values are matched by tag against the items LoadSupportingData placed in the
	''' lists, so a value absent from those items has nothing to select.
	''' </summary>
	Protected Overrides Sub LoadEntityIntoUserInterface()
		' General page.
		GeneralPage_NameField.Text = Entity.Name
		GeneralPage_MatchCodeField.Text = Entity.MatchCode
		GeneralPage_TypeField.SelectItemByTag(Entity.Type)
		GeneralPage_EMailAddressField.Text = Entity.EMailAddress
		GeneralPage_LanguageField.SelectItemByTag(Entity.Language)
		GeneralPage_TimeZoneField.SelectItemByTag(Entity.TimeZone)
		GeneralPage_CultureField.SelectItemByTag(Entity.Culture)
		GeneralPage_ThemeNameField.SelectItemByTag(Entity.ThemeName)
		' Credentials page.
		CredentialsPage_HasWindowsAccountField.Checked = Entity.HasWindowsAccount
		CredentialsPage_WindowsAccountNameField.Text = Entity.WindowsAccountName
		CredentialsPage_HasCustomCredentialsField.Checked = Entity.HasCustomCredentials
		CredentialsPage_CustomUsernameField.Text = Entity.CustomUsername
		' The stored EncryptedString is shown decrypted in the obscured password field.
		CredentialsPage_CustomPasswordField.Text = Entity.CustomPassword.PlainText
	End Sub

	Protected Overrides Sub WriteEntityFromUserInterface()
		' General page.
		Entity.Name = GeneralPage_NameField.Text
		Entity.MatchCode = GeneralPage_MatchCodeField.Text
		' With no selection, the type falls back to StandardUser and the other drop-downs to
		' Nothing.
		Entity.Type = GeneralPage_TypeField.GetSelectedTag(Of UserType)(UserType.StandardUser)
		Entity.EMailAddress = GeneralPage_EMailAddressField.Text
		Entity.Language = GeneralPage_LanguageField.GetSelectedTag(Of Language)(Nothing)
		Entity.TimeZone = GeneralPage_TimeZoneField.GetSelectedTag(Of TimeZoneInfo)(Nothing)
		Entity.Culture = GeneralPage_CultureField.GetSelectedTag(Of Globalization.CultureInfo)(Nothing)
		Entity.ThemeName = GeneralPage_ThemeNameField.GetSelectedTag(Of String)(Nothing)
		' Credentials page.
		Entity.HasWindowsAccount = CredentialsPage_HasWindowsAccountField.Checked
		' When the checkbox is off, any typed account name is discarded rather than kept on the
		' entity.
		If Entity.HasWindowsAccount Then
			Entity.WindowsAccountName = CredentialsPage_WindowsAccountNameField.Text
		Else
			Entity.WindowsAccountName = String.Empty
		End If
		Entity.HasCustomCredentials = CredentialsPage_HasCustomCredentialsField.Checked
		If Entity.HasCustomCredentials Then
			Entity.CustomUsername = CredentialsPage_CustomUsernameField.Text
			' The password is re-encrypted from the field's plain text on every write; with custom
			' credentials unchecked an encrypted empty string is stored instead of Nothing.
			Entity.CustomPassword = EncryptedString.FromPlainText(CredentialsPage_CustomPasswordField.Text)
		Else
			Entity.CustomUsername = String.Empty
			Entity.CustomPassword = EncryptedString.FromPlainText(String.Empty)
		End If
	End Sub

	''' <summary>
	''' Called by the field event handlers, it recomputes enablement and the access key from the
	''' current field contents rather than from the entity, so unsaved edits show immediately.
	''' </summary>
	Protected Overrides Sub UpdateUserInterface()
		Dim lCredentials As Credentials = Nothing

		MyBase.UpdateUserInterface()

		' Dependent inputs follow their checkboxes, matching which values
		' WriteEntityFromUserInterface keeps.
		CredentialsPage_WindowsAccountNameField.Enabled = CredentialsPage_HasWindowsAccountField.Checked
		CredentialsPage_CustomUsernameField.Enabled = CredentialsPage_HasCustomCredentialsField.Checked
		CredentialsPage_CustomPasswordField.Enabled = CredentialsPage_HasCustomCredentialsField.Checked

		' The >= test relies on UserType declaration order: ApiUser and any value declared after
		' it qualify. Example: type ApiUser with the box checked shows the key, while the same
		' type with the box unchecked hides the field.
		If GeneralPage_TypeField.GetSelectedTag(Of UserType)(UserType.StandardUser) >= UserType.ApiUser AndAlso CredentialsPage_HasCustomCredentialsField.Checked Then
			' A temporary Credentials object built from the unsaved username and password produces
			' the access key; it is not stored on the entity.
			lCredentials = New Credentials
			lCredentials.Type = Credentials.CredentialsType.Custom
			lCredentials.Username = CredentialsPage_CustomUsernameField.Text
			lCredentials.Password = EncryptedString.FromPlainText(CredentialsPage_CustomPasswordField.Text)

			CredentialsPage_AccessKeyField.Text = lCredentials.GetAccessKey()
			CredentialsPage_AccessKeyField.Visible = True
		Else
			CredentialsPage_AccessKeyField.Visible = False
		End If
	End Sub

#End Region

  '#############################################################################################################################################################################

#Region "Notification Handlers"

	Private Sub CredentialsPage_HasWindowsAccount_CheckedChanged()
		UpdateUserInterface()
	End Sub

	Private Sub CredentialsPage_HasCustomCredentials_CheckedChanged()
		UpdateUserInterface()
	End Sub

#End Region

	End Class

End Namespace
