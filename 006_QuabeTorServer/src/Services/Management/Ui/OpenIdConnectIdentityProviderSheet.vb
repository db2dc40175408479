' Edits an OpenID Connect identity provider entity in a management sheet with five pages: general
' connection settings, claim names, group mappings, user defaults and user property rules. The
' controls are created as fields and arranged into pages in InitializeUi. LoadSupportingData fills
' the drop-down choices, LoadEntityIntoUserInterface copies entity values into the controls, and
' WriteEntityFromUserInterface copies them back. Group mappings are handled differently: the
' create, edit and delete actions change Entity.GroupMappings immediately and then redraw the
' table. The selected provider type decides which general and claim fields are shown or enabled,
' and a read-only callback URL is previewed from the typed name.
Imports System.Globalization
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Web

Namespace Services.Management.Ui
  ''' <summary>
  ''' Entity, which is not declared here and so comes from EntitySheet, is the provider being
  ''' edited; the handlers and load and write methods below read it or write it directly.
  ''' </summary>
  Friend Class OpenIdConnectIdentityProviderSheet
    Inherits EntitySheet(Of OpenIdConnectIdentityProvider)

#Region "General page"

#Region "Controls"

    ''' <summary>
    ''' Its items are read back as tags of OpenIdConnectIdentityProviderType, and the selection
    ''' controls whether the authorization server ID and groups claim fields are shown and enabled.
    ''' </summary>
    Private _GeneralPage_TypeField As New DropDownField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.TypeField.Title@]")
    Private ReadOnly Property GeneralPage_TypeField As DropDownField
      Get
        Return _GeneralPage_TypeField
      End Get
    End Property

    Private _GeneralPage_NameField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.NameField.Title@]")
    Private ReadOnly Property GeneralPage_NameField As TextField
      Get
        Return _GeneralPage_NameField
      End Get
    End Property

    Private _GeneralPage_DomainField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.DomainField.Title@]")
    Private ReadOnly Property GeneralPage_DomainField As TextField
      Get
        Return _GeneralPage_DomainField
      End Get
    End Property

    ''' <summary>
    ''' Shown only while Okta is the selected type, but its text is still written to the entity for
    ''' every type.
    ''' </summary>
    Private _GeneralPage_AuthorizationServerIdField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.AuthorizationServerIdField.Title@]")
    Private ReadOnly Property GeneralPage_AuthorizationServerIdField As TextField
      Get
        Return _GeneralPage_AuthorizationServerIdField
      End Get
    End Property

    Private _GeneralPage_IssuerField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.IssuerField.Title@]")
    Private ReadOnly Property GeneralPage_IssuerField As TextField
      Get
        Return _GeneralPage_IssuerField
      End Get
    End Property

    Private _GeneralPage_ClientIdField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.ClientIdField.Title@]")
    Private ReadOnly Property GeneralPage_ClientIdField As TextField
      Get
        Return _GeneralPage_ClientIdField
      End Get
    End Property

    ''' <summary>
    ''' Loaded from the plain text of Entity.ClientSecret and written back through
    ''' EncryptedString.FromPlainText; InitializeUi masks it on screen.
    ''' </summary>
    Private _GeneralPage_ClientSecretField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.ClientSecretField.Title@]")
    Private ReadOnly Property GeneralPage_ClientSecretField As TextField
      Get
        Return _GeneralPage_ClientSecretField
      End Get
    End Property

    Private _GeneralPage_CustomScopesField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.CustomScopesField.Title@]")
    Private ReadOnly Property GeneralPage_CustomScopesField As TextField
      Get
        Return _GeneralPage_CustomScopesField
      End Get
    End Property

    Private _GeneralPage_QueryMetadataField As New CheckboxField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.QueryMetadataField.Title@]")
    Private ReadOnly Property GeneralPage_QueryMetadataField As CheckboxField
      Get
        Return _GeneralPage_QueryMetadataField
      End Get
    End Property

    ''' <summary>
    ''' Displays the entity's callback URL for the default HTTPS port and is refreshed whenever the
    ''' name field loses focus.
    ''' </summary>
    Private _GeneralPage_CallbackUrlField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.CallbackUrlField.Title@]")
    Private ReadOnly Property GeneralPage_CallbackUrlField As TextField
      Get
        Return _GeneralPage_CallbackUrlField
      End Get
    End Property

#End Region

#End Region

#Region "Claims page"

#Region "Controls"

    Private _ClaimsPage_UserIdClaimNameField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.ClaimsPage.UserIdClaimNameField.Title@]")
    Private ReadOnly Property ClaimsPage_UserIdClaimNameField As TextField
      Get
        Return _ClaimsPage_UserIdClaimNameField
      End Get
    End Property

    Private _ClaimsPage_UserNameClaimNameField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.ClaimsPage.UserNameClaimNameField.Title@]")
    Private ReadOnly Property ClaimsPage_UserNameClaimNameField As TextField
      Get
        Return _ClaimsPage_UserNameClaimNameField
      End Get
    End Property

    Private _ClaimsPage_UserEMailAddressClaimNameField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.ClaimsPage.UserEMailAddressClaimNameField.Title@]")
    Private ReadOnly Property ClaimsPage_UserEMailAddressClaimNameField As TextField
      Get
        Return _ClaimsPage_UserEMailAddressClaimNameField
      End Get
    End Property

    ''' <summary>
    ''' Disabled for Keycloak, because WriteEntityFromUserInterface then stores the client ID as the
    ''' groups claim name instead of this field's text.
    ''' </summary>
    Private _ClaimsPage_UserGroupsClaimNameField As New TextField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.ClaimsPage.UserGroupsClaimNameField.Title@]")
    Private ReadOnly Property ClaimsPage_UserGroupsClaimNameField As TextField
      Get
        Return _ClaimsPage_UserGroupsClaimNameField
      End Get
    End Property

#End Region

#End Region

#Region "Group mappings page"

#Region "Controls"

    ''' <summary>
    ''' Has four columns: the provider group name and the mapped user group take 50 percent each,
    ''' followed by two centered columns 20 units wide that hold the Edit and Delete buttons added
    ''' to each row by ReloadGroupMappingsTable.
    ''' </summary>
    Private _GroupMappingsPage_GroupMappingsTable As New Table(New Table.TableColumn("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GroupMappingsPage.GroupMappingsTable.IdentityProviderGroupNameColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left, True),
                                                               New Table.TableColumn("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GroupMappingsPage.GroupMappingsTable.UserGroupColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left, True),
                                                               New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                                               New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
    Private ReadOnly Property GroupMappingsPage_GroupMappingsTable As Table
      Get
        Return _GroupMappingsPage_GroupMappingsTable
      End Get
    End Property

    Private _GroupMappingsPage_CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GroupMappingsPage.CreateButton.Caption@]", "[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GroupMappingsPage.CreateButton.Tooltip@]")
    Private ReadOnly Property GroupMappingsPage_CreateButton As Button
      Get
        Return _GroupMappingsPage_CreateButton
      End Get
    End Property

#End Region

#End Region

#Region "Defaults page"

#Region "Controls"

    ''' <summary>
    ''' Items are tagged with Language entities from the repository, and loading and saving go
    ''' through the tag rather than the displayed text.
    ''' </summary>
    Private _DefaultsPage_DefaultLanguageField As New DropDownField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.DefaultsPage.DefaultLanguageField.Title@]")
    Private ReadOnly Property DefaultsPage_DefaultLanguageField As DropDownField
      Get
        Return _DefaultsPage_DefaultLanguageField
      End Get
    End Property

    Private _DefaultsPage_DefaultTimeZoneField As New DropDownField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.DefaultsPage.DefaultTimeZoneField.Title@]")
    Private ReadOnly Property DefaultsPage_DefaultTimeZoneField As DropDownField
      Get
        Return _DefaultsPage_DefaultTimeZoneField
      End Get
    End Property

    Private _DefaultsPage_DefaultCultureField As New DropDownField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.DefaultsPage.DefaultCultureField.Title@]")
    Private ReadOnly Property DefaultsPage_DefaultCultureField As DropDownField
      Get
        Return _DefaultsPage_DefaultCultureField
      End Get
    End Property

#End Region

#End Region

#Region "Rules page"

#Region "Controls"

    ''' <summary>
    ''' All three rule fields use the same expression type,
    ''' OpenIdConnectIdentityProviderUserPropertyRule, and each maps to one rule property on the
    ''' entity.
    ''' </summary>
    Private _RulesPage_LanguageCodeRuleField As New ExpressionField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.RulesPage.LanguageCodeRuleField.Title@]", ExpressionField.ExpressionType.OpenIdConnectIdentityProviderUserPropertyRule)
    Private ReadOnly Property RulesPage_LanguageCodeRuleField As ExpressionField
      Get
        Return _RulesPage_LanguageCodeRuleField
      End Get
    End Property

    Private _RulesPage_TimeZoneRuleField As New ExpressionField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.RulesPage.TimeZoneRuleField.Title@]", ExpressionField.ExpressionType.OpenIdConnectIdentityProviderUserPropertyRule)
    Private ReadOnly Property RulesPage_TimeZoneRuleField As ExpressionField
      Get
        Return _RulesPage_TimeZoneRuleField
      End Get
    End Property

    Private _RulesPage_CultureRuleField As New ExpressionField("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.RulesPage.CultureRuleField.Title@]", ExpressionField.ExpressionType.OpenIdConnectIdentityProviderUserPropertyRule)
    Private ReadOnly Property RulesPage_CultureRuleField As ExpressionField
      Get
        Return _RulesPage_CultureRuleField
      End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' VB runs field initializers right after MyBase.New, so every control field above already
    ''' exists when Initialize is called.
    ''' </summary>
    Friend Sub New(pOpenIdConnectIdentityProvider As OpenIdConnectIdentityProvider)
      MyBase.New(Symbol.IdentityProvider, pOpenIdConnectIdentityProvider)

      Initialize()
    End Sub

    ''' <summary>
    ''' Hands Nothing on as the entity.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Each page holds one group, and controls are added to that group in the order of the .Add
    ''' calls.
    ''' </summary>
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GeneralPage.Title@]")).
          Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_TypeField)
        ' On Okta the groups claim field is enabled and the authorization server ID is shown; on
        ' Keycloak the groups claim field is disabled and the server ID is hidden. On Generic, or
        ' with no selection (GetSelectedTag then falls back to Generic), the groups claim field is
        ' enabled and the server ID is hidden.
        AddHandler GeneralPage_TypeField.SelectionChanged, Sub()
                                                             Select Case GeneralPage_TypeField.GetSelectedTag(Of OpenIdConnectIdentityProvider.OpenIdConnectIdentityProviderType)(OpenIdConnectIdentityProvider.OpenIdConnectIdentityProviderType.Generic)
                                                               Case OpenIdConnectIdentityProvider.OpenIdConnectIdentityProviderType.Okta
                                                                 ClaimsPage_UserGroupsClaimNameField.Enabled = True
                                                                 GeneralPage_AuthorizationServerIdField.Visible = True
                                                               Case OpenIdConnectIdentityProvider.OpenIdConnectIdentityProviderType.Keycloak
                                                                 ClaimsPage_UserGroupsClaimNameField.Enabled = False
                                                                 GeneralPage_AuthorizationServerIdField.Visible = False
                                                               Case Else
                                                                 ClaimsPage_UserGroupsClaimNameField.Enabled = True
                                                                 GeneralPage_AuthorizationServerIdField.Visible = False
                                                             End Select
                                                           End Sub

        .Add(GeneralPage_NameField)
        ' Previews the callback URL for the typed name without committing that name. The handler
        ' swaps the typed text into Entity.Name, calls GetCallbackUrl with the default HTTPS port,
        ' then restores the previous name, so only WriteEntityFromUserInterface changes
        ' Entity.Name.
        AddHandler GeneralPage_NameField.LostFocus, Sub()
                                                      Dim lNameBuffer As String = Entity.Name

                                                      Entity.Name = GeneralPage_NameField.Text
                                                      GeneralPage_CallbackUrlField.Text = Entity.GetCallbackUrl(WebSupporter.GetDefaultPort(WebProtocol.Https))
                                                      Entity.Name = lNameBuffer
                                                    End Sub

        .Add(GeneralPage_DomainField)
        .Add(GeneralPage_AuthorizationServerIdField)
        .Add(GeneralPage_IssuerField)
        .Add(GeneralPage_ClientIdField)
        ' The client secret is masked while it is typed and displayed.
        GeneralPage_ClientSecretField.ObscureText = True
        .Add(GeneralPage_ClientSecretField)
        .Add(GeneralPage_CustomScopesField)
        .Add(GeneralPage_QueryMetadataField)
        ' The callback URL is derived from the entity and never typed, so this field is read-only.
        GeneralPage_CallbackUrlField.IsReadOnly = True
        .Add(GeneralPage_CallbackUrlField)
      End With

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.ClaimsPage.Title@]")).
          Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(ClaimsPage_UserIdClaimNameField)
        .Add(ClaimsPage_UserNameClaimNameField)
        .Add(ClaimsPage_UserEMailAddressClaimNameField)
        .Add(ClaimsPage_UserGroupsClaimNameField)
      End With

      ' The table's cell buttons and the create button are wired to the handlers at the end of
      ' this class, and those handlers change Entity.GroupMappings right away.
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GroupMappingsPage.Title@]")).
          Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GroupMappingsPage_GroupMappingsTable)
        AddHandler GroupMappingsPage_GroupMappingsTable.CellButtonClicked, AddressOf GroupMappingsPage_GroupMappingsTable_CellButtonClicked
        .Add(GroupMappingsPage_CreateButton)
        AddHandler GroupMappingsPage_CreateButton.Clicked, AddressOf GroupMappingsPage_CreateButton_Clicked
      End With

      ' The defaults page holds the three drop-downs filled in LoadSupportingData.
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.DefaultsPage.Title@]")).
          Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(DefaultsPage_DefaultLanguageField)
        .Add(DefaultsPage_DefaultTimeZoneField)
        .Add(DefaultsPage_DefaultCultureField)
      End With

      ' The rules page holds one expression field for each of the language code, time zone and
      ' culture rules.
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.RulesPage.Title@]")).
          Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(RulesPage_LanguageCodeRuleField)
        .Add(RulesPage_TimeZoneRuleField)
        .Add(RulesPage_CultureRuleField)
      End With
    End Sub

    ''' <summary>
    ''' Returns a fixed window width of 750 absolute units, regardless of the entity or the page
    ''' content.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(750)
    End Function

    ''' <summary>
    ''' Returns a fixed window height of 480 absolute units.
    ''' </summary>
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(480)
    End Function

    ''' <summary>
    ''' Fills the type and defaults drop-downs. Each list is cleared before it is filled, so a
    ''' repeated call does not duplicate items. LoadEntityIntoUserInterface selects items by tag, so
    ''' these items must be present before it runs.
    ''' </summary>
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      GeneralPage_TypeField.PopulateEnumValues(Of OpenIdConnectIdentityProvider.OpenIdConnectIdentityProviderType)()

      With DefaultsPage_DefaultLanguageField
        .Items.Clear()
        ' Languages come from the repository sorted by name. Each item's value is the ID as text,
        ' and its tag is the Language entity itself, which SelectItemByTag and GetSelectedTag
        ' compare against.
        For Each lLanguage As Language In From qLanguage In RuntimeContext.Repository.QueryEntities(Of Language)() Order By qLanguage.Name
          .Items.Add(New DropDownInput.DropDownItem(lLanguage.Id.ToString, lLanguage.Name, lLanguage))
        Next

        ' Preselects the first language, or nothing at all when the repository holds no languages.
        .SelectFirstOrNone()
      End With

      With DefaultsPage_DefaultTimeZoneField
        .Items.Clear()
        For Each lTimeZone As TimeZoneInfo In RuntimeContext.GetTimezones()
          ' Time zone items are keyed by their ID string and tagged with the TimeZoneInfo.
          .Items.Add(New DropDownInput.DropDownItem(lTimeZone.Id, lTimeZone.DisplayName, lTimeZone))
        Next

        ' Preselects the runtime's local time zone, matched on its ID.
        .SelectItemByValue(RuntimeContext.GetLocalTimezone.Id)
      End With

      With DefaultsPage_DefaultCultureField
        .Items.Clear()
        For Each lCulture As CultureInfo In RuntimeContext.GetCultures()
          ' Culture items are keyed by LCID, so the preselection below matches the current culture
          ' by that number.
          .Items.Add(New DropDownInput.DropDownItem(lCulture.LCID, lCulture.DisplayName, lCulture))
        Next

        .SelectItemByValue(RuntimeContext.GetCurrentCulture.LCID)
      End With
    End Sub

    ''' <summary>
    ''' Rebuilds every row from Entity.GroupMappings, sorted by provider group name. Call it after
    ''' any change to that collection, or the table will show stale rows.
    ''' </summary>
    Private Sub ReloadGroupMappingsTable()
      With GroupMappingsPage_GroupMappingsTable.Rows
        .Clear()

        For Each lGroupMapping As IdentityProviderGroupMapping In From qGroupMapping In Entity.GroupMappings Order By qGroupMapping.IdentityProviderGroupName
          ' Each row's Tag is its mapping, which the cell button handler reads back. The button
          ' cell names Edit and Delete are the sender strings that handler matches. The user group
          ' column shows a dash when AddUsersToUserGroup is false, and because If evaluates only
          ' the chosen branch, UserGroup.Name is read only when that flag is true.
          .AddItem(New Table.TableRow(lGroupMapping)).Cells.
                            AddItems({New Table.TableTextCell(lGroupMapping.IdentityProviderGroupName, False),
                                      New Table.TableTextCell(If(lGroupMapping.AddUsersToUserGroup, lGroupMapping.UserGroup.Name, "-"), False),
                                      New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GroupMappingsPage.GroupMappingsTable.EditButton.Tooltip@]"),
                                      New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.OpenIdConnectIdentityProviderSheet.GroupMappingsPage.GroupMappingsTable.DeleteButton.Tooltip@]")})
        Next
      End With
    End Sub

    ''' <summary>
    ''' Copies each entity value into its control, and drop-downs are matched by tag. Group mappings
    ''' are shown from the entity's collection instead of being copied into a control value.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_TypeField.SelectItemByTag(Entity.Type)
      GeneralPage_NameField.Text = Entity.Name
      GeneralPage_DomainField.Text = Entity.Domain
      GeneralPage_AuthorizationServerIdField.Text = Entity.AuthorizationServerId
      GeneralPage_IssuerField.Text = Entity.Issuer
      GeneralPage_ClientIdField.Text = Entity.ClientId
      ' The stored secret is encrypted, and the field receives its plain text, which is masked on
      ' screen.
      GeneralPage_ClientSecretField.Text = Entity.ClientSecret.PlainText
      GeneralPage_CustomScopesField.Text = Entity.CustomScopes
      GeneralPage_QueryMetadataField.Checked = Entity.QueryMetadata
      ' Uses the saved entity name, unlike the name field's LostFocus preview, which uses the
      ' typed text.
      GeneralPage_CallbackUrlField.Text = Entity.GetCallbackUrl(WebSupporter.GetDefaultPort(WebProtocol.Https))
      ClaimsPage_UserIdClaimNameField.Text = Entity.UserIdClaimName
      ClaimsPage_UserNameClaimNameField.Text = Entity.UserNameClaimName
      ClaimsPage_UserEMailAddressClaimNameField.Text = Entity.UserEMailAddressClaimName
      ClaimsPage_UserGroupsClaimNameField.Text = Entity.UserGroupsClaimName
      ReloadGroupMappingsTable()
      DefaultsPage_DefaultLanguageField.SelectItemByTag(Entity.DefaultLanguage)
      DefaultsPage_DefaultTimeZoneField.SelectItemByTag(Entity.DefaultTimeZone)
      DefaultsPage_DefaultCultureField.SelectItemByTag(Entity.DefaultCulture)
      RulesPage_LanguageCodeRuleField.Expression = Entity.LanguageCodeRule
      RulesPage_TimeZoneRuleField.Expression = Entity.TimeZoneRule
      RulesPage_CultureRuleField.Expression = Entity.CultureRule
    End Sub

    ''' <summary>
    ''' Copies control values back onto the entity. Group mappings are not touched here because the
    ''' table handlers already edit Entity.GroupMappings directly.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()
      ' With no selection, the type falls back to Generic.
      Entity.Type = GeneralPage_TypeField.GetSelectedTag(Of OpenIdConnectIdentityProvider.OpenIdConnectIdentityProviderType)(OpenIdConnectIdentityProvider.OpenIdConnectIdentityProviderType.Generic)
      Entity.Name = GeneralPage_NameField.Text
      Entity.Domain = GeneralPage_DomainField.Text
      Entity.AuthorizationServerId = GeneralPage_AuthorizationServerIdField.Text
      Entity.Issuer = GeneralPage_IssuerField.Text
      Entity.ClientId = GeneralPage_ClientIdField.Text
      ' Wraps the typed text in a new EncryptedString through FromPlainText on every write,
      ' whether or not the secret was changed.
      Entity.ClientSecret = EncryptedString.FromPlainText(GeneralPage_ClientSecretField.Text)
      Entity.CustomScopes = GeneralPage_CustomScopesField.Text
      Entity.QueryMetadata = GeneralPage_QueryMetadataField.Checked
      Entity.UserIdClaimName = ClaimsPage_UserIdClaimNameField.Text
      Entity.UserNameClaimName = ClaimsPage_UserNameClaimNameField.Text
      Entity.UserEMailAddressClaimName = ClaimsPage_UserEMailAddressClaimNameField.Text
      Entity.UserGroupsClaimName = ClaimsPage_UserGroupsClaimNameField.Text
      ' For Keycloak the client ID becomes the groups claim name, which matches the disabled
      ' groups claim field; other types keep the field's text. For example, with type Keycloak and
      ' client ID portal, UserGroupsClaimName is saved as portal whatever the field shows.
      If Entity.Type = OpenIdConnectIdentityProvider.OpenIdConnectIdentityProviderType.Keycloak Then
        Entity.UserGroupsClaimName = Entity.ClientId
      Else
        Entity.UserGroupsClaimName = ClaimsPage_UserGroupsClaimNameField.Text
      End If
      ' When a defaults drop-down has no selection, Nothing is stored for that default.
      Entity.DefaultLanguage = DefaultsPage_DefaultLanguageField.GetSelectedTag(Of Language)(Nothing)
      Entity.DefaultTimeZone = DefaultsPage_DefaultTimeZoneField.GetSelectedTag(Of TimeZoneInfo)(Nothing)
      Entity.DefaultCulture = DefaultsPage_DefaultCultureField.GetSelectedTag(Of CultureInfo)(Nothing)
      Entity.LanguageCodeRule = RulesPage_LanguageCodeRuleField.Expression
      Entity.TimeZoneRule = RulesPage_TimeZoneRuleField.Expression
      Entity.CultureRule = RulesPage_CultureRuleField.Expression
    End Sub

    ''' <summary>
    ''' pSender is the button cell name set in ReloadGroupMappingsTable, and pData identifies the
    ''' row, whose Tag is the IdentityProviderGroupMapping. Any other sender string is ignored.
    ''' </summary>
    Private Sub GroupMappingsPage_GroupMappingsTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          ' Opens the mapping in its own entity window. The table is rebuilt only when the window
          ' reports changed data, so a cancelled edit leaves the rows as they are.
          Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(GroupMappingsPage_GroupMappingsTable.GetRow(pData).Tag, IdentityProviderGroupMapping), Sub(pResult As Window.WindowResult)
                                                                                                                                                                                  If pResult.HasDataBeenChanged Then
                                                                                                                                                                                    ReloadGroupMappingsTable()
                                                                                                                                                                                  End If
                                                                                                                                                                                End Sub))
        Case "Delete"
          ' Asks for confirmation, passing the row's mapping as the dialog entity. Unless the
          ' dialog is cancelled, the mapping returned as pResult.Entity is removed from the
          ' collection and the table is redrawn.
          Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification, GroupMappingsPage_GroupMappingsTable.GetRow(pData).Tag, Nothing, Sub(pResult)
                                                                                                                                                                               If Not pResult.HasBeenCancelled Then
                                                                                                                                                                                 Entity.GroupMappings.Remove(pResult.Entity)
                                                                                                                                                                                 ReloadGroupMappingsTable()
                                                                                                                                                                               End If
                                                                                                                                                                             End Sub))
      End Select
    End Sub

    ''' <summary>
    ''' Opens an entity window for a new IdentityProviderGroupMapping. Only when the window reports
    ''' changed data is the returned entity added to Entity.GroupMappings and the table redrawn, so
    ''' a cancelled create adds nothing.
    ''' </summary>
    Private Sub GroupMappingsPage_CreateButton_Clicked()
      Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(IdentityProviderGroupMapping), Sub(pResult As Window.WindowResult)
                                                                                                                     If pResult.HasDataBeenChanged Then
                                                                                                                       Entity.GroupMappings.Add(pResult.Entity)
                                                                                                                       ReloadGroupMappingsTable()
                                                                                                                     End If
                                                                                                                   End Sub))
    End Sub
  End Class
End Namespace
