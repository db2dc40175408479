' Builds the editing sheet for a Qlik Sense SaaS app datasource. InitializeUi places the fields on
' the inherited general page and on a new additional-settings page. LoadEntityIntoUserInterface
' copies the entity into those fields, and WriteEntityFromUserInterface copies them back. The app
' dropdown is filled live by a QsSaasConnector built from whatever the URL, authentication and
' token fields currently hold, then narrowed by the current workspace's stream filter. Handlers on
' the authentication dropdown and two checkboxes drive field visibility and enabled state, and on
' save the values of hidden or disabled fields are cleared rather than stored.
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
	''' <summary>
	''' Sheet whose Entity is a QlikSenseSaasAppDatasource; each Sub override calls its base first,
	''' so the inherited fields are set up, loaded or written before the SaaS-specific ones.
	''' </summary>
	Friend Class QlikSenseSaasAppDatasourceSheet
		Inherits DatasourceSheet(Of QlikSenseSaasAppDatasource)


		''' <summary>
		''' Hands the datasource to the base sheet before Initialize runs, so the base already holds
		''' it during setup.
		''' </summary>
		Friend Sub New(pDatasource As QlikSenseSaasAppDatasource)
			MyBase.New(pDatasource)

			Initialize()
		End Sub

		''' <summary>
		''' Passes Nothing to the other constructor, so Initialize still runs for a sheet opened
		''' without a datasource.
		''' </summary>
		Friend Sub New()
			Me.New(Nothing)
		End Sub


#Region "User Interface - General"
		''' <summary>
		''' Fields are created with their localisation keys as titles when the sheet object is
		''' built, before InitializeUi places them on a page.
		''' </summary>
		Private WithEvents GeneralPage_UrlField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.UrlField.Title@]")
		Private WithEvents GeneralPage_AuthenticationTypeField As New DropDownField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.AuthenticationTypeField.Title@]")
		Private WithEvents GeneralPage_ApiKeyField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.ApiKeyField.Title@]")
		Private WithEvents GeneralPage_JwtKeyIdField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.JwtKeyIdField.Title@]")
		Private WithEvents GeneralPage_JwtIssuerField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.JwtIssuerField.Title@]")
		Private WithEvents GeneralPage_JwtPrivateKeyPemField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.JwtPrivateKeyPemField.Title@]")
		Private WithEvents GeneralPage_DefaultUserSubjectField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.DefaultUserSubjectField.Title@]")
		Private WithEvents GeneralPage_AppField As New DropDownField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.AppField.Title@]")

		''' <summary>
		''' The filter and culture fields on this page are enabled only while their controlling
		''' checkbox is ticked.
		''' </summary>
		Private WithEvents AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField As New CheckboxField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.SetFilterBeforeRebuildingCacheField.Title@]")
		Private WithEvents AdditionalSettingsPage_FilterFieldNameField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.FilterFieldNameField.Title@]")
		Private WithEvents AdditionalSettingsPage_FilterValueField As New ExpressionField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.FilterValueField.Title@]", ExpressionField.ExpressionType.DatasourcePreCacheRebuildFilterValue)
		Private WithEvents AdditionalSettingsPage_DefaultThemeIdField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.DefaultThemeIdField.Title@]")
		Private WithEvents AdditionalSettingsPage_PreloadAppField As New CheckboxField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.PreloadAppField.Title@]")
		Private WithEvents AdditionalSettingsPage_HasDynamicCultureField As New CheckboxField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.HasDynamicCultureField.Title@]")
		Private WithEvents AdditionalSettingsPage_DynamicThousandsSeparatorField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.DynamicThousandsSeparatorField.Title@]")
		Private WithEvents AdditionalSettingsPage_DynamicDecimalSeparatorField As New TextField("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.DynamicDecimalSeparatorField.Title@]")
#End Region


		Protected Overrides Sub InitializeUi()
			MyBase.InitializeUi()

#Region "General"
			' Appends the general fields to the last component of the first page, so the code
			' relies on the base InitializeUi having created that page with a Group as its last
			' component.
			With Pages.First.Components.Last.CastAs(Of Group).Components
				.Add(GeneralPage_UrlField)
				.Add(GeneralPage_AuthenticationTypeField)
				' The API key field is shown for both types, while only the four JWT fields follow
				' the selection; with nothing selected the default tag Nothing converts to the
				' enum's zero value, so which case runs depends on that value.
				AddHandler GeneralPage_AuthenticationTypeField.SelectionChanged, Sub()
																					 GeneralPage_ApiKeyField.Visible = True
																					 Select Case GeneralPage_AuthenticationTypeField.GetSelectedTag(Of QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType)(Nothing)
																						 Case QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType.ApiKey
																							 GeneralPage_JwtKeyIdField.Visible = False
																							 GeneralPage_JwtIssuerField.Visible = False
																							 GeneralPage_JwtPrivateKeyPemField.Visible = False
																							 GeneralPage_DefaultUserSubjectField.Visible = False
																						 Case QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType.Impersonation
																							 GeneralPage_JwtKeyIdField.Visible = True
																							 GeneralPage_JwtIssuerField.Visible = True
																							 GeneralPage_JwtPrivateKeyPemField.Visible = True
																							 GeneralPage_DefaultUserSubjectField.Visible = True
																					 End Select
																				 End Sub
				' Makes the key field multiline at 100 percent of the available height, the same
				' layout the PEM field gets below.
				With GeneralPage_ApiKeyField
					.Multiline = True
					.Height = ComponentLength.FromPercentage(100)
				End With
				.Add(GeneralPage_ApiKeyField)
				.Add(GeneralPage_JwtKeyIdField)
				.Add(GeneralPage_JwtIssuerField)
				GeneralPage_JwtPrivateKeyPemField.Multiline = True
				GeneralPage_JwtPrivateKeyPemField.Height = ComponentLength.FromPercentage(100)
				.Add(GeneralPage_JwtPrivateKeyPemField)
				.Add(GeneralPage_DefaultUserSubjectField)

				' The button's Key "Refresh" is the string GeneralPage_AppField_ButtonClicked
				' matches on, so both must change together.
				GeneralPage_AppField.Buttons.AddItem(New Button(Symbol.Refresh, "[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.GeneralPage.AppField.RefreshButton.Tooltip@]")).Key = "Refresh"
				.Add(GeneralPage_AppField)
				AddHandler GeneralPage_AppField.ButtonClicked, AddressOf GeneralPage_AppField_ButtonClicked
			End With
#End Region

#Region "Additional Settings"
			' Adds a second page holding one new Group and places the remaining fields in it.
			With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.AdditionalSettingsPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
				.Add(AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField)
				' Both filter fields follow the checkbox; they start disabled below so an unticked
				' box leaves them inert.
				AddHandler AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.CheckedChanged, Sub()
																										  AdditionalSettingsPage_FilterFieldNameField.Enabled = AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.Checked
																										  AdditionalSettingsPage_FilterValueField.Enabled = AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.Checked
																									  End Sub
				AdditionalSettingsPage_FilterFieldNameField.Enabled = False
				.Add(AdditionalSettingsPage_FilterFieldNameField)
				AdditionalSettingsPage_FilterValueField.Enabled = False
				.Add(AdditionalSettingsPage_FilterValueField)
				.Add(AdditionalSettingsPage_DefaultThemeIdField)
				.Add(AdditionalSettingsPage_PreloadAppField)
				.Add(AdditionalSettingsPage_HasDynamicCultureField)
				' Culture toggling goes through UpdateUserInterface instead of a local rule, so
				' the same enable logic applies wherever that method is called.
				AddHandler AdditionalSettingsPage_HasDynamicCultureField.CheckedChanged, Sub()
																							 UpdateUserInterface()
																						 End Sub
				AdditionalSettingsPage_DynamicThousandsSeparatorField.Enabled = False
				.Add(AdditionalSettingsPage_DynamicThousandsSeparatorField)
				AdditionalSettingsPage_DynamicDecimalSeparatorField.Enabled = False
				.Add(AdditionalSettingsPage_DynamicDecimalSeparatorField)
			End With
#End Region
		End Sub


		''' <summary>
		''' Fixed window width of 700 units; the height below is fixed at 735.
		''' </summary>
		Friend Overrides Function GetWindowWidth() As ComponentLength
			Return ComponentLength.FromAbsolute(700)
		End Function

		Friend Overrides Function GetWindowHeight() As ComponentLength
			Return ComponentLength.FromAbsolute(735)
		End Function

		''' <summary>
		''' Fills the authentication dropdown from the enum's values; the tag lookups in loading,
		''' saving and the visibility handler read these items.
		''' </summary>
		Protected Overrides Sub LoadSupportingData()
			MyBase.LoadSupportingData()

			GeneralPage_AuthenticationTypeField.PopulateEnumValues(Of QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType)()
		End Sub

		Private Sub ReloadAppsDropDown()
			Dim lBogus As New QlikSenseServerAppDatasource
			Dim lAllQmcStreams As Boolean = True
			Dim lAllowedQmcStreams As New List(Of String)

			' The stream filter comes from the session's current workspace as stored in the
			' repository, not from this datasource.
			Dim lWorkspace As Workspace = Nothing
			lWorkspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(UiServiceRequestContext.Session.CurrentWorkspace.Id)

			' An empty filter admits every app, and in VB a Nothing string also compares equal to
			' String.Empty; otherwise it is split on semicolons, so "Sales;Finance" admits only
			' apps whose ContainerName is exactly "Sales" or "Finance", matched case-sensitively.
			If lWorkspace.QlikSenseStreamFilter = String.Empty Then
				lAllQmcStreams = True
			Else
				lAllQmcStreams = False
				lAllowedQmcStreams.AddRange(lWorkspace.QlikSenseStreamFilter.Split(";"c))
			End If


			With GeneralPage_AppField
				' Clearing drops any previous selection, which is why callers reselect the stored
				' app id afterwards.
				.Items.Clear()
				' Connects with the unsaved field values: API-key mode passes no user identity,
				' while impersonation passes a UserIdentity built from the default user subject.
				' Apps come back sorted by FullName, and any connection failure propagates to the
				' caller.
				For Each lApp In (New QsSaasConnector(GeneralPage_UrlField.Text, GeneralPage_ApiKeyField.Text,
													  If(GeneralPage_AuthenticationTypeField.GetSelectedTag(Of QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType)(Nothing) = QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType.ApiKey, Nothing, New UserIdentity(String.Empty, GeneralPage_DefaultUserSubjectField.Text)),
													  GeneralPage_JwtKeyIdField.Text, GeneralPage_JwtIssuerField.Text, GeneralPage_JwtPrivateKeyPemField.Text).GetAppIdentifiers).OrderBy(Function(qApp As QsAppIdentifier) As String
																																													Return qApp.FullName
																																												End Function)
					' Each kept item shows FullName and carries AppId as both value and tag, and
					' the tag is what saving reads.
					If lAllQmcStreams OrElse lAllowedQmcStreams.Contains(lApp.ContainerName) Then
						.Items.Add(New DropDownInput.DropDownItem(lApp.AppId, lApp.FullName, lApp.AppId))
					End If
				Next
			End With
		End Sub

		Protected Overrides Sub LoadEntityIntoUserInterface()
			MyBase.LoadEntityIntoUserInterface()

			'GENERAL
			GeneralPage_UrlField.Text = Entity.Url
			GeneralPage_AuthenticationTypeField.SelectItemByTag(Entity.AuthenticationType)
			GeneralPage_ApiKeyField.Text = Entity.ApiKey
			GeneralPage_JwtKeyIdField.Text = Entity.JwtKeyId
			GeneralPage_JwtIssuerField.Text = Entity.JwtIssuer
			GeneralPage_JwtPrivateKeyPemField.Text = Entity.JwtPrivateKeyPem
			GeneralPage_DefaultUserSubjectField.Text = Entity.DefaultUserSubject
			' The dropdown is reloaded only after the URL, authentication and token fields are
			' filled, because the connector reads those fields rather than the entity. A failure
			' here is swallowed so the sheet still opens. The app list then holds only the stored
			' app id, so saving keeps it.
			Try
				'This might throw an exception.
				ReloadAppsDropDown()
			Catch ex As Exception
				If Not String.IsNullOrEmpty(Entity.AppId) Then GeneralPage_AppField.Items.Add(New DropDownInput.DropDownItem(Entity.AppId, Entity.AppId, Entity.AppId))
			End Try
			' This runs after the reload because selecting by tag needs the app items to exist. If
			' the reload failed, the stored app id stays selected.
			GeneralPage_AppField.SelectItemByTag(Entity.AppId)

			'ADDITIONAL SETTINGS
			AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.Checked = Entity.SetFilterBeforeRebuildingCache
			AdditionalSettingsPage_FilterFieldNameField.Text = Entity.FilterFieldName
			AdditionalSettingsPage_FilterValueField.Expression = Entity.FilterValue
			AdditionalSettingsPage_DefaultThemeIdField.Text = Entity.DefaultThemeId
			AdditionalSettingsPage_PreloadAppField.Checked = Entity.PreloadApp
			AdditionalSettingsPage_HasDynamicCultureField.Checked = Entity.HasDynamicCulture
			AdditionalSettingsPage_DynamicThousandsSeparatorField.Text = Entity.DynamicThousandsSeparator
			AdditionalSettingsPage_DynamicDecimalSeparatorField.Text = Entity.DynamicDecimalSeparator
		End Sub

		Protected Overrides Sub WriteEntityFromUserInterface()
			MyBase.WriteEntityFromUserInterface()

			'GENERAL
			Entity.Url = GeneralPage_UrlField.Text
			' An empty selection yields Nothing, which becomes the enum's zero value.
			Entity.AuthenticationType = GeneralPage_AuthenticationTypeField.GetSelectedTag(Of QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType)(Nothing)
			' The API key is saved under both authentication types, matching its field never being
			' hidden.
			Entity.ApiKey = GeneralPage_ApiKeyField.Text
			' JWT values typed while in API-key mode are discarded on save, so reopening the sheet
			' shows those fields empty.
			Select Case Entity.AuthenticationType
				Case QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType.ApiKey
					Entity.JwtKeyId = String.Empty
					Entity.JwtIssuer = String.Empty
					Entity.JwtPrivateKeyPem = String.Empty
					Entity.DefaultUserSubject = String.Empty
				Case QlikSenseSaasAppDatasource.QlikSenseSaasAppDatasourceAuthenticationType.Impersonation
					Entity.JwtKeyId = GeneralPage_JwtKeyIdField.Text
					Entity.JwtIssuer = GeneralPage_JwtIssuerField.Text
					Entity.JwtPrivateKeyPem = GeneralPage_JwtPrivateKeyPemField.Text
					Entity.DefaultUserSubject = GeneralPage_DefaultUserSubjectField.Text
			End Select
			' Stores the selected item's tag, which is the AppId both for connector items and for
			' the fallback item added when loading fails; no selection stores Nothing.
			Entity.AppId = GeneralPage_AppField.GetSelectedTag(Of String)(Nothing)

			'ADDITIONAL SETTINGS
			Entity.SetFilterBeforeRebuildingCache = AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.Checked
			' An unticked filter clears the name to empty and the expression to Nothing, so stale
			' values from the disabled fields are not kept.
			If Entity.SetFilterBeforeRebuildingCache Then
				Entity.FilterFieldName = AdditionalSettingsPage_FilterFieldNameField.Text
				Entity.FilterValue = AdditionalSettingsPage_FilterValueField.Expression
			Else
				Entity.FilterFieldName = String.Empty
				Entity.FilterValue = Nothing
			End If
			Entity.DefaultThemeId = AdditionalSettingsPage_DefaultThemeIdField.Text
			Entity.PreloadApp = AdditionalSettingsPage_PreloadAppField.Checked
			Entity.HasDynamicCulture = AdditionalSettingsPage_HasDynamicCultureField.Checked
			' Separators are kept only while dynamic culture is on; otherwise both are stored
			' empty, mirroring the disabled fields.
			If Entity.HasDynamicCulture Then
				Entity.DynamicThousandsSeparator = AdditionalSettingsPage_DynamicThousandsSeparatorField.Text
				Entity.DynamicDecimalSeparator = AdditionalSettingsPage_DynamicDecimalSeparatorField.Text
			Else
				Entity.DynamicThousandsSeparator = String.Empty
				Entity.DynamicDecimalSeparator = String.Empty
			End If
		End Sub

		''' <summary>
		''' Wraps a connection exception as an exception notification under a fixed localisation key
		''' with no parameters, carrying the message and the stack trace from NotificationSupporter.
		''' </summary>
		Private Shared Function CreateExceptionWhenConnectingToQlikSenseNotification(pException As Exception) As Notification
			Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.QlikSenseSaasAppDatasourceSheet.Notification.ExceptionWhenConnectingToQlikSense", New Localization.LocalizableString() {},
									pException.Message, NotificationSupporter.GetStackTrace(pException))
		End Function

		''' <summary>
		''' Re-applies the dynamic-culture rule: both separator fields are enabled exactly when the
		''' checkbox is ticked.
		''' </summary>
		Protected Overrides Sub UpdateUserInterface()
			MyBase.UpdateUserInterface()

			AdditionalSettingsPage_DynamicThousandsSeparatorField.Enabled = AdditionalSettingsPage_HasDynamicCultureField.Checked
			AdditionalSettingsPage_DynamicDecimalSeparatorField.Enabled = AdditionalSettingsPage_HasDynamicCultureField.Checked
		End Sub

		''' <summary>
		''' pSender is the Key given to the clicked button; only "Refresh" is handled.
		''' </summary>
		Private Sub GeneralPage_AppField_ButtonClicked(pSender As String)
			Select Case pSender
				Case "Refresh"
					Try
						ReloadAppsDropDown()
						' Reselects the saved app rather than the one picked before the refresh;
						' if the saved id is absent from the new list, no item carries that tag.
						If Not String.IsNullOrEmpty(Entity.AppId) Then GeneralPage_AppField.SelectItemByTag(Entity.AppId)
					Catch ex As Exception
						' Unlike loading, a refresh failure is shown to the user, and the list may
						' be left empty because it is cleared before the connector is queried.
						Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingToQlikSenseNotification(ex)))
					End Try
			End Select
		End Sub
	End Class
End Namespace
