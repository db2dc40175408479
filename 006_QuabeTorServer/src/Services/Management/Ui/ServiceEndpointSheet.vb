' Provides an editing sheet for a service endpoint entity, with one general page holding a URL
' folder text box and four drop-downs. Picking a service type refills the authentication method
' list from that service's attribute. Picking a method shows either the user directory or the
' identity provider drop-down, filled from the repository. Loading selects the stored values by
' tag in dependency order, and writing copies them back, clearing whichever authentication
' reference the chosen method does not use.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services.Management
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.DropDownInput
Imports QuabeTor.Server.Ui.Sheet

Namespace Services.Management.Ui

	''' <summary>
	''' Edits a ServiceEndpoint. The base sheet supplies the page list, the entity and the load and
	''' write hooks that are overridden here.
	''' </summary>
	Friend Class ServiceEndpointSheet
		Inherits EntitySheet(Of ServiceEndpoint)

#Region "User interface"

#Region "General page"

		Private _GeneralPage_UrlFolderField As New TextField("[@ManagementService.Ui.ServiceEndpointSheet.GeneralPage.UrlFolderField.Title@]")
		Private ReadOnly Property GeneralPage_UrlFolderField As TextField
			Get
				Return _GeneralPage_UrlFolderField
			End Get
		End Property

		Private _GeneralPage_ServiceTypeNameField As New DropDownField("[@ManagementService.Ui.ServiceEndpointSheet.GeneralPage.ServiceTypeNameField.Title@]")
		Private ReadOnly Property GeneralPage_ServiceTypeNameField As DropDownField
			Get
				Return _GeneralPage_ServiceTypeNameField
			End Get
		End Property

		Private _GeneralPage_AuthenticationMethodField As New DropDownField("[@ManagementService.Ui.ServiceEndpointSheet.GeneralPage.AuthenticationMethodField.Title@]")
		Private ReadOnly Property GeneralPage_AuthenticationMethodField As DropDownField
			Get
				Return _GeneralPage_AuthenticationMethodField
			End Get
		End Property

		Private _GeneralPage_AuthenticationUserDirectoryField As New DropDownField("[@ManagementService.Ui.ServiceEndpointSheet.GeneralPage.AuthenticationUserDirectoryField.Title@]")
		Private ReadOnly Property GeneralPage_AuthenticationUserDirectoryField As DropDownField
			Get
				Return _GeneralPage_AuthenticationUserDirectoryField
			End Get
		End Property

		Private _GeneralPage_AuthenticationIdentityProviderField As New DropDownField("[@ManagementService.Ui.ServiceEndpointSheet.GeneralPage.AuthenticationIdentityProviderField.Title@]")
		Private ReadOnly Property GeneralPage_AuthenticationIdentityProviderField As DropDownField
			Get
				Return _GeneralPage_AuthenticationIdentityProviderField
			End Get
		End Property

#End Region

#End Region

#Region "New/existing"

		''' <summary>
		''' Hands the Door symbol and the endpoint to the base sheet, then runs Initialize, which
		''' brings in the overridden setup below.
		''' </summary>
		Friend Sub New(pServiceEndpoint As ServiceEndpoint)
			MyBase.New(Symbol.Door, pServiceEndpoint)

			Me.Initialize()
		End Sub

		''' <summary>
		''' Passes Nothing as the endpoint to the base sheet.
		''' </summary>
		Friend Sub New()
			Me.New(Nothing)
		End Sub

#End Region

#Region "Initialize UI"

		Protected Overrides Sub InitializeUi()
			MyBase.InitializeUi()

			' General page
			With Me.Pages.AddItem(New SheetPage("[@ManagementService.Ui.ServiceEndpointSheet.GeneralPage.Title@]")) _
			.Components.AddItem(New Group).CastAs(Of Group).Components
				.Add(Me.GeneralPage_UrlFolderField)
				.Add(Me.GeneralPage_ServiceTypeNameField)
				AddHandler Me.GeneralPage_ServiceTypeNameField.SelectionChanged,
					Sub()
						' The selected tag is the service type name set in LoadSupportingData, and
						' ServiceModel looks the service's attribute up by that name.
						Dim tServiceAttribute As ServiceAttribute = ServiceModel.GetAttribute(Me.GeneralPage_ServiceTypeNameField.GetSelectedTag(Of String))
						Dim tSupportedAuthenticationMethods As New List(Of HttpAuthenticationMethod)
						For Each tSupportedAuthenticationMethod In tServiceAttribute.SupportedAuthenticationMethods
							' The SaaS edition never offers Windows authentication, even when the
							' service supports it.
							If tSupportedAuthenticationMethod = HttpAuthenticationMethod.Windows AndAlso RuntimeContext.InstanceConfiguration.Edition = Data.Edition.Saas Then Continue For
							tSupportedAuthenticationMethods.Add(tSupportedAuthenticationMethod)
						Next
						' Replaces the method choices with the filtered list, so a service without
						' Windows support shows only the methods it accepts.
						Me.GeneralPage_AuthenticationMethodField.PopulateSelectedEnumValues(tSupportedAuthenticationMethods.ToArray)
					End Sub
				.Add(Me.GeneralPage_AuthenticationMethodField)
				AddHandler Me.GeneralPage_AuthenticationMethodField.SelectionChanged,
					Sub()
						' Both dependent drop-downs are hidden first, so at most one is visible
						' after the Select below.
						Me.GeneralPage_AuthenticationUserDirectoryField.Visible = False
						Me.GeneralPage_AuthenticationIdentityProviderField.Visible = False
						' With no method selected the tag falls back to None, which lands in Case
						' Else and leaves both drop-downs hidden and empty.
						Select Case Me.GeneralPage_AuthenticationMethodField.GetSelectedTag(Of HttpAuthenticationMethod)(HttpAuthenticationMethod.None)
							Case HttpAuthenticationMethod.AzureAd
								With Me.GeneralPage_AuthenticationUserDirectoryField
									.Visible = True
									With .Items
										.Clear()
										' Lists every Azure AD user directory sorted by name. Each
										' item is keyed by the entity Id string and carries the
										' entity itself as its tag, which
										' WriteEntityFromUserInterface reads back.
										For Each tAzureAdUserDirectory As AzureAdUserDirectory In RuntimeContext.Repository.QueryEntities(Of AzureAdUserDirectory)().Select(Function(qUserDirectory) qUserDirectory).OrderBy(Function(qUserDirectory) qUserDirectory.Name)
											.Add(New DropDownItem(tAzureAdUserDirectory.Id.ToString, tAzureAdUserDirectory.Name, tAzureAdUserDirectory))
										Next
									End With
								End With
							Case HttpAuthenticationMethod.IdentityProvider
								With Me.GeneralPage_AuthenticationIdentityProviderField
									.Visible = True
									With .Items
										.Clear()
										' Same pattern as the directory list: identity providers
										' sorted by name, keyed by Id, with the entity as tag.
										For Each tIdentityProvider As IdentityProvider In RuntimeContext.Repository.QueryEntities(Of IdentityProvider)().Select(Function(qIdentityProvider) qIdentityProvider).OrderBy(Function(qIdentityProvider) qIdentityProvider.Name)
											.Add(New DropDownItem(tIdentityProvider.Id.ToString, tIdentityProvider.Name, tIdentityProvider))
										Next
									End With
								End With
							' Clearing the items as well as hiding them keeps an earlier directory
							' or provider list from staying selectable after the method changes.
							Case Else
								Me.GeneralPage_AuthenticationUserDirectoryField.Visible = False
								Me.GeneralPage_AuthenticationUserDirectoryField.Items.Clear
								Me.GeneralPage_AuthenticationIdentityProviderField.Visible = False
								Me.GeneralPage_AuthenticationIdentityProviderField.Items.Clear
						End Select
					End Sub
				.Add(Me.GeneralPage_AuthenticationUserDirectoryField)
				.Add(Me.GeneralPage_AuthenticationIdentityProviderField)
			End With
		End Sub

#End Region

#Region "Load supporting data"

		Protected Overrides Sub LoadSupportingData()
			With Me.GeneralPage_ServiceTypeNameField.Items
				.Clear()
				For Each tServicePair In ServiceModel.GetAllAttributes().Select(Function(qServicePair) qServicePair).OrderBy(Function(qServicePair) qServicePair.Key.DisplayName)
					' Services marked SaaS-admin-only are listed only while a SaaS edition
					' administrator is logged on.
					If tServicePair.Key.SaasAdminOnly And Not EditionSupporter.IsSaasEditionAdminLoggedOn Then Continue For
					' Built-in services are never offered as endpoint types.
					If tServicePair.Key.IsBuiltIn Then Continue For
					' The service name is both the item key and its tag, while the display name is
					' only the shown text and the sort key.
					.Add(New DropDownItem(tServicePair.Value.Name, tServicePair.Key.DisplayName, tServicePair.Value.Name))
				Next
		End With : End Sub

#End Region

#Region "Initialize dimensions"

		''' <summary>
		''' The dialog has a fixed size of 700 by 290, which fits the single page of five fields.
		''' </summary>
		Friend Overrides Function GetWindowWidth() As ComponentLength
			Return ComponentLength.FromAbsolute(700)
		End Function

		Friend Overrides Function GetWindowHeight() As ComponentLength
			Return ComponentLength.FromAbsolute(290)
		End Function

#End Region

#Region "Load data"

		Protected Overrides Sub LoadEntityIntoUserInterface()
			With Me.Entity
				Me.GeneralPage_UrlFolderField.Text = .UrlFolder
				' The fields are selected in dependency order: service type, then method, then the
				' directory or provider. If selecting an item raises SelectionChanged, each list
				' is filled before its stored value is looked up.
				Me.GeneralPage_ServiceTypeNameField.SelectItemByTag(.ServiceTypeName)
				Me.GeneralPage_AuthenticationMethodField.SelectItemByTag(.AuthenticationMethod)
				Me.GeneralPage_AuthenticationUserDirectoryField.SelectItemByTag(.AuthenticationUserDirectory)
				Me.GeneralPage_AuthenticationIdentityProviderField.SelectItemByTag(.AuthenticationIdentityProvider)
		End With : End Sub

#End Region

#Region "Write data"

		Protected Overrides Sub WriteEntityFromUserInterface()
			Me.Entity.UrlFolder = Me.GeneralPage_UrlFolderField.Text
			' When no service type is selected, the stored name becomes Nothing.
			Me.Entity.ServiceTypeName = Me.GeneralPage_ServiceTypeNameField.GetSelectedTag(Of String)(Nothing)
			Me.Entity.AuthenticationMethod = Me.GeneralPage_AuthenticationMethodField.GetSelectedTag(Of HttpAuthenticationMethod)(HttpAuthenticationMethod.None)
			' Only the reference that matches the method is kept. For example, switching from
			' AzureAd to IdentityProvider sets the user directory to Nothing and stores the chosen
			' provider.
			Select Case Me.Entity.AuthenticationMethod
				Case HttpAuthenticationMethod.AzureAd
					Me.Entity.AuthenticationUserDirectory = Me.GeneralPage_AuthenticationUserDirectoryField.GetSelectedTag(Of AzureAdUserDirectory)(Nothing)
					Me.Entity.AuthenticationIdentityProvider = Nothing
				Case HttpAuthenticationMethod.IdentityProvider
					Me.Entity.AuthenticationUserDirectory = Nothing
					Me.Entity.AuthenticationIdentityProvider = Me.GeneralPage_AuthenticationIdentityProviderField.GetSelectedTag(Of IdentityProvider)(Nothing)
				Case Else
					Me.Entity.AuthenticationUserDirectory = Nothing
					Me.Entity.AuthenticationIdentityProvider = Nothing
			End Select
		End Sub

#End Region

	End Class

End Namespace
