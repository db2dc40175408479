' Provides a two-page editor for a datasource entity that points at an app on a remote analytics
' server. InitializeUi places the fields, LoadSupportingData fills the fixed drop-down choices,
' LoadEntityIntoUserInterface copies entity values into the fields, and
' WriteEntityFromUserInterface copies them back. On write, values that belong to an unchosen
' authentication type or to a switched-off option are cleared. The app list is built by connecting
' with the values currently typed into the fields, then filtering the result by the current
' workspace's stream filter.
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
	Partial Friend Class QlikSenseServerAppDatasourceSheet
		Inherits DatasourceSheet(Of QlikSenseServerAppDatasource)

		Friend Sub New(pDatasource As QlikSenseServerAppDatasource)
			MyBase.New(pDatasource)
			Initialize()
		End Sub

		Friend Sub New()
			Me.New(Nothing)
		End Sub

#Region "Initialize UI"
		''' <summary>
		''' MyBase.InitializeUi must run first, because the general fields are appended to the last
		''' component of the first page, which must already exist and be a Group.
		''' </summary>
		Protected Overrides Sub InitializeUi()
			MyBase.InitializeUi()

			'==================
			'General page
			'==================
			With Pages.First.Components.Last.CastAs(Of Group).Components
				'------------------
				'Connection
				'------------------
				.Add(GeneralPage_HostField)
				.Add(GeneralPage_PortField)
				.Add(GeneralPage_ProtocolField)
				.Add(GeneralPage_VirtualProxyPathField)
				.Add(GeneralPage_AuthenticationTypeField)
				' Shows only the inputs the chosen authentication type uses: service account shows
				' none of the four, custom Windows account shows only the credentials editor, and
				' impersonation shows the key, user directory and user id. With nothing selected,
				' the service account case applies. WriteEntityFromUserInterface clears the same
				' hidden values.
				AddHandler GeneralPage_AuthenticationTypeField.SelectionChanged,
					Sub()
						Select Case GeneralPage_AuthenticationTypeField.GetSelectedTag(Of QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType)(QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.ServiceAccount)
							Case QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.ServiceAccount
								GeneralPage_CredentialsEditor.Visible = False
								GeneralPage_JwtPrivateKeyPemField.Visible = False
								GeneralPage_DefaultUserDirectoryField.Visible = False
								GeneralPage_DefaultUserIdField.Visible = False
							Case QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.CustomWindowsAccount
								GeneralPage_CredentialsEditor.Visible = True
								GeneralPage_JwtPrivateKeyPemField.Visible = False
								GeneralPage_DefaultUserDirectoryField.Visible = False
								GeneralPage_DefaultUserIdField.Visible = False
							Case QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.Impersonation
								GeneralPage_CredentialsEditor.Visible = False
								GeneralPage_JwtPrivateKeyPemField.Visible = True
								GeneralPage_DefaultUserDirectoryField.Visible = True
								GeneralPage_DefaultUserIdField.Visible = True
						End Select
					End Sub
				.Add(GeneralPage_CredentialsEditor)
				' Multiline at full height gives the key text room for its many lines.
				GeneralPage_JwtPrivateKeyPemField.Multiline = True
				GeneralPage_JwtPrivateKeyPemField.Height = ComponentLength.FromPercentage(100)
				.Add(GeneralPage_JwtPrivateKeyPemField)
				.Add(GeneralPage_DefaultUserDirectoryField)
				.Add(GeneralPage_DefaultUserIdField)


				'------------------
				'App
				'------------------
				GeneralPage_AppField.Buttons.AddItem(New Button(Symbol.Refresh, "[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.AppField.RefreshButton.Tooltip@]")).Key = "Refresh"
				.Add(GeneralPage_AppField)
				AddHandler GeneralPage_AppField.ButtonClicked, AddressOf GeneralPage_AppField_ButtonClicked
			End With

			'==================
			'Additional settings page
			'==================
			With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components

				'------------------
				'Filter
				'------------------
				.Add(AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField)
				' The filter name and value fields are editable only while the checkbox is ticked;
				' WriteEntityFromUserInterface drops their values when it is not.
				AddHandler AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.CheckedChanged,
					Sub()
						AdditionalSettingsPage_FilterFieldNameField.Enabled = AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.Checked
						AdditionalSettingsPage_FilterValueField.Enabled = AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.Checked
					End Sub

				' Both filter inputs start disabled, and only the CheckedChanged handler above
				' enables them.
				AdditionalSettingsPage_FilterFieldNameField.Enabled = False
				.Add(AdditionalSettingsPage_FilterFieldNameField)
				AdditionalSettingsPage_FilterValueField.Enabled = False
				.Add(AdditionalSettingsPage_FilterValueField)

				'------------------
				'Default settings
				'------------------
				.Add(AdditionalSettingsPage_DefaultThemeIdField)
				.Add(AdditionalSettingsPage_PreloadAppField)

				'------------------
				'Dynamic formatting
				'------------------
				.Add(AdditionalSettingsPage_HasDynamicCultureField)
				' Routing through UpdateUserInterface keeps the separator fields' enabled state in
				' one place, shared with any other caller of that method.
				AddHandler AdditionalSettingsPage_HasDynamicCultureField.CheckedChanged, Sub() UpdateUserInterface()
				' The separators start disabled until UpdateUserInterface sees the checkbox
				' ticked.
				AdditionalSettingsPage_DynamicThousandsSeparatorField.Enabled = False
				.Add(AdditionalSettingsPage_DynamicThousandsSeparatorField)

				AdditionalSettingsPage_DynamicDecimalSeparatorField.Enabled = False
				.Add(AdditionalSettingsPage_DynamicDecimalSeparatorField)
			End With
		End Sub
#End Region

		''' <summary>
		''' Fixed size in absolute units: 700 wide and 770 high.
		''' </summary>
		Friend Overrides Function GetWindowWidth() As ComponentLength
			Return ComponentLength.FromAbsolute(700)
		End Function

		Friend Overrides Function GetWindowHeight() As ComponentLength
			Return ComponentLength.FromAbsolute(770)
		End Function

		''' <summary>
		''' The protocol list is limited to Http and Https, while the authentication list gets every
		''' enum value. LoadEntityIntoUserInterface selects items by tag, so it needs these items to
		''' be present.
		''' </summary>
		Protected Overrides Sub LoadSupportingData()
			MyBase.LoadSupportingData()

			GeneralPage_ProtocolField.PopulateSelectedEnumValues(Of Web.WebProtocol)(Web.WebProtocol.Http, Web.WebProtocol.Https)
			GeneralPage_AuthenticationTypeField.PopulateEnumValues(Of QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType)()
		End Sub

#Region "Load entity"
		''' <summary>
		''' Lists the apps a connection built from the current field values can see, so unsaved
		''' changes to host, port or authentication are used. Connection errors are not caught here;
		''' each caller handles them in its own way.
		''' </summary>
		Private Sub ReloadAppsDropDown()
			Dim lDatasource As New QlikSenseServerAppDatasource
			Dim lAllStreams As Boolean = True
			Dim lAllowedStreams As New List(Of String)
			Dim lWorkspace As Workspace = Nothing
			' The workspace is read fresh from the repository by the session's current workspace
			' id, so it reflects the latest saved stream filter.
			lWorkspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(UiServiceRequestContext.Session.CurrentWorkspace.Id)

			' In VB a Nothing string compares equal to String.Empty, so a missing filter also
			' allows all streams.
			If lWorkspace.QlikSenseStreamFilter = String.Empty Then
				lAllStreams = True
			Else
				lAllStreams = False
				' For example, "Sales;Finance" allows containers named exactly "Sales" or
				' "Finance". Matching is exact, so a space after a semicolon becomes part of the
				' next name.
				lAllowedStreams.AddRange(lWorkspace.QlikSenseStreamFilter.Split(";"c))
			End If

			' The temporary datasource receives the field values, not Entity, so probing the
			' server does not change the entity being edited.
			WriteEntityFromUserInterface(lDatasource)

			With GeneralPage_AppField
				.Items.Clear()

				' Apps are sorted by full name for display. Each item shows the full name and
				' carries the app id as both key and tag, which is what SelectItemByTag and
				' GetSelectedTag use.
				For Each lApp In From qApp In lDatasource.CreateQsConnection(Nothing).GetAppIdentifiers() Order By qApp.FullName
					If lAllStreams OrElse lAllowedStreams.Contains(lApp.ContainerName) Then
						.Items.Add(New DropDownInput.DropDownItem(lApp.AppId, lApp.FullName, lApp.AppId))
					End If
				Next
			End With
		End Sub

		Protected Overrides Sub LoadEntityIntoUserInterface()
			MyBase.LoadEntityIntoUserInterface()

			GeneralPage_HostField.Text = Entity.Host
			GeneralPage_PortField.Value = Entity.Port
			GeneralPage_ProtocolField.SelectItemByTag(Entity.Protocol)
			GeneralPage_VirtualProxyPathField.Text = Entity.VirtualProxyPath
			GeneralPage_AuthenticationTypeField.SelectItemByTag(Entity.AuthenticationType)
			GeneralPage_CredentialsEditor.Entity = Entity.Credentials
			GeneralPage_JwtPrivateKeyPemField.Text = Entity.JwtPrivateKeyPem
			GeneralPage_DefaultUserDirectoryField.Text = Entity.DefaultUserDirectory
			GeneralPage_DefaultUserIdField.Text = Entity.DefaultUserId

			' Errors while listing apps are ignored here so the sheet still opens when the server
			' can't be reached. In that case the stored app is listed by its id alone, so it
			' stays selected and is kept on write.
			Try
				ReloadAppsDropDown()
			Catch ex As Exception
				If Not String.IsNullOrEmpty(Entity.AppId) Then GeneralPage_AppField.Items.Add(New DropDownInput.DropDownItem(Entity.AppId, Entity.AppId, Entity.AppId))
			End Try
			' Runs after either branch, so the stored id is selected from the live list or from
			' the id-only fallback item.
			GeneralPage_AppField.SelectItemByTag(Entity.AppId)

			' The enabled state of the filter inputs follows this checkbox through its
			' CheckedChanged handler.
			AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.Checked = Entity.SetFilterBeforeRebuildingCache
			AdditionalSettingsPage_FilterFieldNameField.Text = Entity.FilterFieldName
			AdditionalSettingsPage_FilterValueField.Expression = Entity.FilterValue
			AdditionalSettingsPage_DefaultThemeIdField.Text = Entity.DefaultThemeId
			AdditionalSettingsPage_PreloadAppField.Checked = Entity.PreloadApp
			AdditionalSettingsPage_HasDynamicCultureField.Checked = Entity.HasDynamicCulture
			AdditionalSettingsPage_DynamicThousandsSeparatorField.Text = Entity.DynamicThousandsSeparator
			AdditionalSettingsPage_DynamicDecimalSeparatorField.Text = Entity.DynamicDecimalSeparator
		End Sub
#End Region

#Region "Write entity"
		''' <summary>
		''' For the chosen authentication type, only the fields it uses are kept, and the others are
		''' reset. For example, switching from impersonation to service account writes an empty key,
		''' directory and user id, and sets Credentials to Nothing.
		''' </summary>
		Protected Overrides Sub WriteEntityFromUserInterface()
			MyBase.WriteEntityFromUserInterface()

			Entity.Host = GeneralPage_HostField.Text
			' The port field is limited to 1–32767, which fits the Short range, so CShort cannot
			' overflow from this input.
			Entity.Port = CShort(GeneralPage_PortField.Value)
			Entity.Protocol = GeneralPage_ProtocolField.GetSelectedTag(Of Web.WebProtocol)(Web.WebProtocol.Http)
			Entity.VirtualProxyPath = GeneralPage_VirtualProxyPathField.Text
			Entity.AuthenticationType = GeneralPage_AuthenticationTypeField.GetSelectedTag(Of QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType)(QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.ServiceAccount)
			Select Case Entity.AuthenticationType
				Case QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.ServiceAccount
					Entity.Credentials = Nothing
					Entity.JwtPrivateKeyPem = String.Empty
					Entity.DefaultUserDirectory = String.Empty
					Entity.DefaultUserId = String.Empty

				Case QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.CustomWindowsAccount
					Entity.Credentials = GeneralPage_CredentialsEditor.GetEntity()
					Entity.JwtPrivateKeyPem = String.Empty
					Entity.DefaultUserDirectory = String.Empty
					Entity.DefaultUserId = String.Empty

				Case QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.Impersonation
					Entity.Credentials = Nothing
					Entity.JwtPrivateKeyPem = GeneralPage_JwtPrivateKeyPemField.Text
					Entity.DefaultUserDirectory = GeneralPage_DefaultUserDirectoryField.Text
					Entity.DefaultUserId = GeneralPage_DefaultUserIdField.Text
			End Select
			' When no app is selected, AppId becomes an empty string rather than Nothing.
			Entity.AppId = GeneralPage_AppField.GetSelectedTag(Of String)(String.Empty)
			Entity.SetFilterBeforeRebuildingCache = AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField.Checked
			' When filtering is off, the name becomes empty and the value becomes Nothing, even if
			' the disabled inputs still hold text.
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
			' As with the filter, the separators are stored only while dynamic culture is on;
			' otherwise both are emptied.
			If Entity.HasDynamicCulture Then
				Entity.DynamicThousandsSeparator = AdditionalSettingsPage_DynamicThousandsSeparatorField.Text
				Entity.DynamicDecimalSeparator = AdditionalSettingsPage_DynamicDecimalSeparatorField.Text
			Else
				Entity.DynamicThousandsSeparator = String.Empty
				Entity.DynamicDecimalSeparator = String.Empty
			End If
		End Sub
#End Region

		''' <summary>
		''' Wraps a connection error as an exception notification with the localization key, no
		''' format arguments, the exception message and its stack trace.
		''' </summary>
		Private Shared Function CreateExceptionWhenConnectingToQlikSenseNotification(pException As Exception) As Data.Notification
			Return New Data.Notification(Data.Notification.NotificationType.Exception, "ManagementService.Ui.QlikSenseServerAppDatasourceSheet.Notification.ExceptionWhenConnectingToQlikSense", {}, pException.Message, Data.NotificationSupporter.GetStackTrace(pException))
		End Function

#Region "Update user interface"
		''' <summary>
		''' Recomputes the separator fields' enabled state from the dynamic culture checkbox each
		''' time the UI is refreshed.
		''' </summary>
		Protected Overrides Sub UpdateUserInterface()
			MyBase.UpdateUserInterface()

			AdditionalSettingsPage_DynamicThousandsSeparatorField.Enabled = AdditionalSettingsPage_HasDynamicCultureField.Checked
			AdditionalSettingsPage_DynamicDecimalSeparatorField.Enabled = AdditionalSettingsPage_HasDynamicCultureField.Checked
		End Sub
#End Region

#Region "UI events"
		''' <summary>
		''' Unlike loading, a failed refresh is reported to the user in a notification dialog. After
		''' a successful refresh, the id stored on Entity is selected again, because reloading
		''' clears the previous items and their selection.
		''' </summary>
		Private Sub GeneralPage_AppField_ButtonClicked(pSender As String)
			Select Case pSender
				Case "Refresh"
					Try
						ReloadAppsDropDown()
						If Not String.IsNullOrEmpty(Entity.AppId) Then GeneralPage_AppField.SelectItemByTag(Entity.AppId)
					Catch ex As Exception
						Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingToQlikSenseNotification(ex)))
					End Try
			End Select
		End Sub
#End Region

#Region "General page"
		''' <summary>
		''' Each field is created once per sheet instance and kept for the sheet's lifetime, so
		''' handlers added in InitializeUi stay attached to the same objects.
		''' </summary>
		Private ReadOnly Property GeneralPage_HostField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.HostField.Title@]")
		''' <summary>
		''' Port input accepts only 1 through 32767.
		''' </summary>
		Private ReadOnly Property GeneralPage_PortField As New NumberField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.PortField.Title@]", 1, 32767)
		Private ReadOnly Property GeneralPage_ProtocolField As New DropDownField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.ProtocolField.Title@]")
		Private ReadOnly Property GeneralPage_VirtualProxyPathField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.VirtualProxyPathField.Title@]")
		Private ReadOnly Property GeneralPage_AuthenticationTypeField As New DropDownField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.AuthenticationTypeField.Title@]")
		''' <summary>
		''' The credentials editor is fixed to Windows credentials, matching the custom Windows
		''' account authentication type.
		''' </summary>
		Private ReadOnly Property GeneralPage_CredentialsEditor As New CredentialsEditor(Credentials.CredentialsType.Windows)
		Private ReadOnly Property GeneralPage_JwtPrivateKeyPemField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.JwtPrivateKeyPemField.Title@]")
		Private ReadOnly Property GeneralPage_DefaultUserDirectoryField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.DefaultUserDirectoryField.Title@]")
		Private ReadOnly Property GeneralPage_DefaultUserIdField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.DefaultUserIdField.Title@]")
		Private ReadOnly Property GeneralPage_AppField As New DropDownField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.GeneralPage.AppField.Title@]")
#End Region

#Region "Additional settings page"
		'------------------
		'Filter
		'------------------
		Private ReadOnly Property AdditionalSettingsPage_SetFilterBeforeRebuildingCacheField As New CheckboxField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.SetFilterBeforeRebuildingCacheField.Title@]")
		Private ReadOnly Property AdditionalSettingsPage_FilterFieldNameField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.FilterFieldNameField.Title@]")
		''' <summary>
		''' The filter value is an expression of the pre-cache-rebuild filter type, read and written
		''' through its Expression property instead of Text.
		''' </summary>
		Private ReadOnly Property AdditionalSettingsPage_FilterValueField As New ExpressionField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.FilterValueField.Title@]", ExpressionField.ExpressionType.DatasourcePreCacheRebuildFilterValue)

		'------------------
		'Default settings
		'------------------
		Private ReadOnly Property AdditionalSettingsPage_DefaultThemeIdField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.DefaultThemeIdField.Title@]")
		''' <summary>
		''' Loaded from and written straight to Entity.PreloadApp, with no dependency on other
		''' fields.
		''' </summary>
		Private ReadOnly Property AdditionalSettingsPage_PreloadAppField As New CheckboxField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.PreloadAppField.Title@]")

		'------------------
		'Dynamic formatting
		'------------------
		Private ReadOnly Property AdditionalSettingsPage_HasDynamicCultureField As New CheckboxField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.HasDynamicCultureField.Title@]")
		''' <summary>
		''' Both separators are edited as free text, and empty values are stored whenever dynamic
		''' culture is off.
		''' </summary>
		Private ReadOnly Property AdditionalSettingsPage_DynamicThousandsSeparatorField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.DynamicThousandsSeparatorField.Title@]")
		Private ReadOnly Property AdditionalSettingsPage_DynamicDecimalSeparatorField As New TextField("[@ManagementService.Ui.QlikSenseServerAppDatasourceSheet.AdditionalSettingsPage.DynamicDecimalSeparatorField.Title@]")
#End Region

	End Class
End Namespace
