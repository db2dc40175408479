' Edits the settings of an action that uploads content to SharePoint. The sheet has a connection
' group and a content group, and the chosen instance type decides which connection fields are
' shown. LoadSupportingData fills the fixed dropdowns, LoadEntityIntoUserInterface copies the
' entity into the controls, and change handlers keep field visibility in step with the selections.
' WriteEntityFromUserInterface then copies back only the values that belong to the selected type.
' For delegated online access, LinkSharepointAccount and ConfirmAuthorizationCode run an OAuth
' authorization-code flow with PKCE in two user steps, and MsGraphConnector lists the sites for
' the site dropdown.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Entities.UploadContentToSharePointAction
Imports QuabeTor.Server.Connectors.MsGraph
Imports QuabeTor.Server.Data
Imports System.IdentityModel.Tokens.Jwt
Imports System.Net.Http
Imports System.Text.Json.Nodes
Imports System.Web
Imports QuabeTor.Server.Cryptography

Namespace Services.Management.Ui
  ''' <summary>
  ''' Sheet for one UploadContentToSharePointAction entity. The OAuth state, the PKCE verifier and
  ''' the refresh token are held in this instance between button clicks, so linking an account and
  ''' confirming its code must both happen in the same open sheet.
  ''' </summary>
  Friend Class UploadContentToSharePointActionSheet
    Inherits ActionSheet(Of UploadContentToSharePointAction)

#Region "Instance Management"

    ''' <summary>
    ''' Builds the sheet around the given entity, using the upload symbol as its icon.
    ''' </summary>
    Friend Sub New(pUploadContentToSharePointAction As UploadContentToSharePointAction)
      MyBase.New(QuabeTor.Server.Ui.Symbol.Upload, pUploadContentToSharePointAction)
      Initialize()
    End Sub

    ''' <summary>
    ''' Passes Nothing as the entity to the main constructor.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Derives the PKCE S256 challenge: SHA-256 over the UTF-8 bytes of the verifier,
    ''' Base64-encoded, then made URL-safe by dropping "=" padding and mapping "+" to "-" and "/" to
    ''' "_". The 32-byte hash always encodes to 44 Base64 characters ending in one "=", so the
    ''' challenge is always 43 characters. The token request later sends the raw verifier, and the
    ''' login service recomputes this value from it to check that the two match.
    ''' </summary>
    Private Function GeneratePkceCodeChallenge(pCodeVerifier As String) As String
      Dim vCodeChallenge As String
      Using vSha256 As New System.Security.Cryptography.SHA256Managed()
        vCodeChallenge = System.Convert.ToBase64String(vSha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(pCodeVerifier))).Replace("=", "").Replace("+", "-").Replace("/", "_")
      End Using
      Return vCodeChallenge
    End Function

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()
      ' Account ID is filled only from the entity or from the token claims in
      ' ConfirmAuthorizationCode, so it is not editable by the user.
      GeneralPage_ConnectionGroup_AccountIdField.IsReadOnly = True
      GeneralPage_ConnectionGroup_RedirectUriField.IsReadOnly = True
      ' Built from the current request's scheme, host and port. The port is always written out, so
      ' a request on the default HTTPS port still gives ":443" in the text. The authorize request
      ' and the token request both send this exact text, and the two must match.
      GeneralPage_ConnectionGroup_RedirectUriField.Text = $"{ServiceRequestContext.Url.Scheme}://{ServiceRequestContext.Url.Host}:{ServiceRequestContext.Url.Port}/TextOutput?mode=oauthredirect"
      AddHandler GeneralPage_ConnectionGroup_LinkSharepointAccountButton.Clicked, AddressOf LinkSharepointAccount
      AddHandler GeneralPage_ConnectionGroup_ConfirmAuthorizationCodeButton.Clicked, AddressOf ConfirmAuthorizationCode

      With Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.Title@]")).Components
        With .AddItem(New QuabeTor.Server.Ui.Group("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.Title@]")).CastAs(Of QuabeTor.Server.Ui.Group)

          ' The connection group holds every connection field for all instance types, but only
          ' some are visible at once, so a fixed height of 380 is used.
          .Height = QuabeTor.Server.Ui.ComponentLength.FromAbsolute(380)

          With .Components
            .Add(GeneralPage_ConnectionGroup_InstanceTypeField)


            ' Changing the site selection method re-evaluates the delegated-auth controls. It then
            ' switches between the filter-and-dropdown pair and the site ID expression field.
            AddHandler GeneralPage_ConnectionGroup_SiteSelectionMethodField.SelectionChanged,
            Sub()
              UpdateDelegatedAuthUI()
              UpdateSiteSelectionMethodFields()
            End Sub

            ' UpdateDelegatedAuthUI must run before the Select below. Its fallback branch hides
            ' the certificate fields, and the OnPremiseHighTrust case then shows them again.
            ' Swapping the order would leave those fields hidden for that type.
            AddHandler GeneralPage_ConnectionGroup_InstanceTypeField.SelectionChanged,
            Sub()
              UpdateDelegatedAuthUI()

              ' When nothing is selected, Online is used as the fallback. The other readers of
              ' this dropdown in the sheet use the same default.
              Select Case GeneralPage_ConnectionGroup_InstanceTypeField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointInstanceType)(SharePointInstanceType.Online)
                Case SharePointInstanceType.Online
                  GeneralPage_ConnectionGroup_TenantIdField.Visible = True
                  GeneralPage_ConnectionGroup_ClientIdField.Visible = True
                  GeneralPage_ConnectionGroup_ClientSecretField.Visible = True
                  GeneralPage_ConnectionGroup_SiteSelectionMethodField.Visible = True
                  GeneralPage_ConnectionGroup_UrlField.Visible = False
                  GeneralPage_ConnectionGroup_UsernameField.Visible = False
                  GeneralPage_ConnectionGroup_PasswordField.Visible = False
                  GeneralPage_ContentGroup_DocumentLibraryField.Visible = True
                  GeneralPage_ConnectionGroup_CertificateAsBase64Field.Visible = False
                  GeneralPage_ConnectionGroup_CertificatePasswordField.Visible = False

                ' Shows the same fields as Online. The account, link and code controls that only
                ' this type needs are handled by UpdateDelegatedAuthUI.
                Case SharePointInstanceType.OnlineDelegated
                  GeneralPage_ConnectionGroup_TenantIdField.Visible = True
                  GeneralPage_ConnectionGroup_ClientIdField.Visible = True
                  GeneralPage_ConnectionGroup_ClientSecretField.Visible = True
                  GeneralPage_ConnectionGroup_SiteSelectionMethodField.Visible = True
                  GeneralPage_ConnectionGroup_UrlField.Visible = False
                  GeneralPage_ConnectionGroup_UsernameField.Visible = False
                  GeneralPage_ConnectionGroup_PasswordField.Visible = False
                  GeneralPage_ContentGroup_DocumentLibraryField.Visible = True
                  GeneralPage_ConnectionGroup_CertificateAsBase64Field.Visible = False
                  GeneralPage_ConnectionGroup_CertificatePasswordField.Visible = False

                ' Plain on-premise access needs only the URL, username and password. The document
                ' library field is hidden for this type.
                Case SharePointInstanceType.OnPremise
                  GeneralPage_ConnectionGroup_TenantIdField.Visible = False
                  GeneralPage_ConnectionGroup_ClientIdField.Visible = False
                  GeneralPage_ConnectionGroup_ClientSecretField.Visible = False
                  GeneralPage_ConnectionGroup_SiteSelectionMethodField.Visible = False
                  GeneralPage_ConnectionGroup_UrlField.Visible = True
                  GeneralPage_ConnectionGroup_UsernameField.Visible = True
                  GeneralPage_ConnectionGroup_PasswordField.Visible = True
                  GeneralPage_ContentGroup_DocumentLibraryField.Visible = False
                  GeneralPage_ConnectionGroup_CertificateAsBase64Field.Visible = False
                  GeneralPage_ConnectionGroup_CertificatePasswordField.Visible = False

                ' High-trust on-premise uses the client ID, the URL, the document library and the
                ' certificate with its password. The tenant, secret and username/password fields
                ' are hidden.
                Case SharePointInstanceType.OnPremiseHighTrust
                  GeneralPage_ConnectionGroup_TenantIdField.Visible = False
                  GeneralPage_ConnectionGroup_ClientIdField.Visible = True
                  GeneralPage_ConnectionGroup_ClientSecretField.Visible = False
                  GeneralPage_ConnectionGroup_SiteSelectionMethodField.Visible = False
                  GeneralPage_ConnectionGroup_UrlField.Visible = True
                  GeneralPage_ConnectionGroup_UsernameField.Visible = False
                  GeneralPage_ConnectionGroup_PasswordField.Visible = False
                  GeneralPage_ContentGroup_DocumentLibraryField.Visible = True
                  GeneralPage_ConnectionGroup_CertificateAsBase64Field.Visible = True
                  GeneralPage_ConnectionGroup_CertificatePasswordField.Visible = True
              End Select
              ' Runs last so the site controls follow the new type. For both on-premise types it
              ' hides all three site controls.
              UpdateSiteSelectionMethodFields()
            End Sub

            .Add(GeneralPage_ConnectionGroup_TenantIdField)
            .Add(GeneralPage_ConnectionGroup_ClientIdField)
            GeneralPage_ConnectionGroup_ClientSecretField.ObscureText = True
            .Add(GeneralPage_ConnectionGroup_ClientSecretField)
            .Add(GeneralPage_ConnectionGroup_RedirectUriField)
            .Add(GeneralPage_ConnectionGroup_AccountIdField)
            .Add(GeneralPage_ConnectionGroup_LinkSharepointAccountButton)
            .Add(GeneralPage_ConnectionGroup_AuthorizationCodeField)
            .Add(GeneralPage_ConnectionGroup_ConfirmAuthorizationCodeButton)
            .Add(GeneralPage_ConnectionGroup_CertificatePasswordField)
            .Add(GeneralPage_ConnectionGroup_CertificateAsBase64Field)
            ' Adds a refresh button to the site dropdown. Its key "Refresh" is what the
            ' ButtonClicked handler below matches on.
            GeneralPage_ConnectionGroup_SiteField.Buttons.AddItem(New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Refresh, "[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.SiteField.RefreshButton.Tooltip@]")).Key = "Refresh"

            .Add(GeneralPage_ConnectionGroup_SiteSelectionMethodField)
            .Add(GeneralPage_ConnectionGroup_SiteFilterField)
            .Add(GeneralPage_ConnectionGroup_SiteField)
            .Add(GeneralPage_ConnectionGroup_SiteIdExpressionField)
            ' Refreshing builds the site list from the current, possibly unsaved field values. Any
            ' error is shown in a notification dialog instead of leaving the handler.
            AddHandler GeneralPage_ConnectionGroup_SiteField.ButtonClicked,
              Sub(pKey As String)
                Try
                  Select Case pKey
                    Case "Refresh"
                      ReloadSitesDropDown()
                  End Select
                Catch ex As Exception
                  Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(Notification.CreateGeneralExceptionNotification(ex)))
                End Try
              End Sub

            .Add(GeneralPage_ConnectionGroup_UrlField)
            .Add(GeneralPage_ConnectionGroup_UsernameField)
            GeneralPage_ConnectionGroup_PasswordField.ObscureText = True
            .Add(GeneralPage_ConnectionGroup_PasswordField)

          End With

        End With

        ' The content group holds what is uploaded and where it goes: the content reference, the
        ' document library and the remote path.
        With .AddItem(New QuabeTor.Server.Ui.Group("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ContentGroup.Title@]")).CastAs(Of QuabeTor.Server.Ui.Group)
          .Height = QuabeTor.Server.Ui.ComponentLength.FromAbsolute(275)
          With .Components
            GeneralPage_ContentGroup_ContentReferenceEditor.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
            .Add(GeneralPage_ContentGroup_ContentReferenceEditor)
            .Add(GeneralPage_ContentGroup_DocumentLibraryField)
            .Add(GeneralPage_ContentGroup_RemotePathField)
          End With
        End With

      End With

      ' The appearance page is added after the general page, so it comes second in the page order.
      InitializeAppearancePage()

    End Sub

    ''' <summary>
    ''' Fixed window size of 600 wide by 780 high, sized to fit the tallest combination of visible
    ''' connection fields.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(780)
    End Function

    ''' <summary>
    ''' Shows delegated-auth controls only for OnlineDelegated. Without a stored refresh token the
    ''' account ID stays hidden. The link button is visible in both branches, so an account that is
    ''' already linked can be linked again. The code field and confirm button are always hidden
    ''' here; only LinkSharepointAccount shows them, so any call to this method ends a pending
    ''' confirmation step in the UI. The AccountId and RefreshToken setters call it as well.
    ''' </summary>
    Public Sub UpdateDelegatedAuthUI()
      Select Case GeneralPage_ConnectionGroup_InstanceTypeField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointInstanceType)(SharePointInstanceType.Online)
        Case SharePointInstanceType.OnlineDelegated
          If RefreshToken.PlainText = String.Empty Then
            GeneralPage_ConnectionGroup_AccountIdField.Visible = False
            GeneralPage_ConnectionGroup_LinkSharepointAccountButton.Visible = True
            GeneralPage_ConnectionGroup_AuthorizationCodeField.Visible = False
            GeneralPage_ConnectionGroup_ConfirmAuthorizationCodeButton.Visible = False
          Else
            GeneralPage_ConnectionGroup_AccountIdField.Visible = True
            GeneralPage_ConnectionGroup_LinkSharepointAccountButton.Visible = True
            GeneralPage_ConnectionGroup_AuthorizationCodeField.Visible = False
            GeneralPage_ConnectionGroup_ConfirmAuthorizationCodeButton.Visible = False
          End If
          GeneralPage_ConnectionGroup_RedirectUriField.Visible = True

        ' For every other type, hides all delegated controls and also the certificate fields. The
        ' instance type handler shows the certificate fields again for OnPremiseHighTrust.
        Case Else
          GeneralPage_ConnectionGroup_AccountIdField.Visible = False
          GeneralPage_ConnectionGroup_RedirectUriField.Visible = False
          GeneralPage_ConnectionGroup_LinkSharepointAccountButton.Visible = False
          GeneralPage_ConnectionGroup_AuthorizationCodeField.Visible = False
          GeneralPage_ConnectionGroup_ConfirmAuthorizationCodeButton.Visible = False
          GeneralPage_ConnectionGroup_CertificateAsBase64Field.Visible = False
          GeneralPage_ConnectionGroup_CertificatePasswordField.Visible = False
      End Select
    End Sub

    ''' <summary>
    ''' Shows either the site filter and dropdown or the site ID expression, depending on the site
    ''' selection method. This applies only to the two online types.
    ''' </summary>
    Public Sub UpdateSiteSelectionMethodFields()
      Select Case GeneralPage_ConnectionGroup_InstanceTypeField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointInstanceType)(SharePointInstanceType.Online)
        Case SharePointInstanceType.Online, SharePointInstanceType.OnlineDelegated
          ' Dropdown is the fallback when no method is selected, matching the default used in
          ' WriteEntityFromUserInterface.
          Select Case GeneralPage_ConnectionGroup_SiteSelectionMethodField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointSiteSelectionMethod)(SharePointSiteSelectionMethod.Dropdown)
            Case SharePointSiteSelectionMethod.Dropdown
              GeneralPage_ConnectionGroup_SiteFilterField.Visible = True
              GeneralPage_ConnectionGroup_SiteField.Visible = True
              GeneralPage_ConnectionGroup_SiteIdExpressionField.Visible = False
            Case SharePointSiteSelectionMethod.Expression
              GeneralPage_ConnectionGroup_SiteFilterField.Visible = False
              GeneralPage_ConnectionGroup_SiteField.Visible = False
              GeneralPage_ConnectionGroup_SiteIdExpressionField.Visible = True
          End Select

        ' On-premise types have no site selection, so all three site controls are hidden.
        Case Else
          GeneralPage_ConnectionGroup_SiteFilterField.Visible = False
          GeneralPage_ConnectionGroup_SiteField.Visible = False
          GeneralPage_ConnectionGroup_SiteIdExpressionField.Visible = False
      End Select
    End Sub

    ''' <summary>
    ''' Fills the instance type and site selection method dropdowns with fixed lists, in the order
    ''' shown. LoadEntityIntoUserInterface later selects the stored values among these items by tag.
    ''' </summary>
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()
      GeneralPage_ConnectionGroup_InstanceTypeField.PopulateSelectedEnumValues(Of UploadContentToSharePointAction.SharePointInstanceType)(New UploadContentToSharePointAction.SharePointInstanceType() {SharePointInstanceType.Online, SharePointInstanceType.OnlineDelegated, SharePointInstanceType.OnPremise, SharePointInstanceType.OnPremiseHighTrust})
      GeneralPage_ConnectionGroup_SiteSelectionMethodField.PopulateSelectedEnumValues(Of UploadContentToSharePointAction.SharePointSiteSelectionMethod)(New UploadContentToSharePointAction.SharePointSiteSelectionMethod() {SharePointSiteSelectionMethod.Dropdown, SharePointSiteSelectionMethod.Expression})
    End Sub

    ''' <summary>
    ''' Rebuilds the site list from Microsoft Graph, using the connection fields as currently typed
    ''' rather than the saved entity.
    ''' </summary>
    Private Sub ReloadSitesDropDown()
      Dim qMsGraphConnector As MsGraphConnector = Nothing

      ' The list is cleared before connecting. If the lookup fails, the dropdown stays empty
      ' instead of showing sites from earlier credentials.
      GeneralPage_ConnectionGroup_SiteField.Items.Clear()

      Select Case GeneralPage_ConnectionGroup_InstanceTypeField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointInstanceType)(SharePointInstanceType.Online)
        Case SharePointInstanceType.Online
          ' App-only access built from the tenant ID, client ID and client secret.
          qMsGraphConnector = MsGraphConnector.Create(GeneralPage_ConnectionGroup_TenantIdField.Text, GeneralPage_ConnectionGroup_ClientIdField.Text, GeneralPage_ConnectionGroup_ClientSecretField.Text)
        Case SharePointInstanceType.OnlineDelegated
          ' Delegated access starts from the stored refresh token. The callback receives a
          ' replacement refresh token and stores it encrypted through RefreshToken, so a later
          ' WriteEntityFromUserInterface saves the newest token.
          qMsGraphConnector = MsGraphConnector.CreateFromRefreshToken(GeneralPage_ConnectionGroup_TenantIdField.Text, GeneralPage_ConnectionGroup_ClientIdField.Text, GeneralPage_ConnectionGroup_ClientSecretField.Text, RefreshToken.PlainText, Sub(pNewRefreshToken As String)
                                                     Me.RefreshToken = EncryptedString.FromPlainText(pNewRefreshToken)
                                                   End Sub)
        ' On-premise types have no Graph site lookup. The exception reaches the Refresh handler's
        ' dialog, or is discarded during loading.
        Case Else
          Throw New Exception($"Unsupported sharepoint instance type '{Entity.InstanceType}")
      End Select

      With qMsGraphConnector
        ' The filter text is passed to GetSites, and the results are sorted by display name.
        For Each vSite In .GetSites(GeneralPage_ConnectionGroup_SiteFilterField.Text).Select(Function(qSite) qSite).OrderBy(Function(qSite) qSite.Name)
          ' Sites with an empty name are skipped. The site ID serves as both key and tag and the
          ' name as the visible text, so selecting by Entity.SiteId matches on the ID.
          If vSite.Name <> String.Empty Then
            GeneralPage_ConnectionGroup_SiteField.Items.Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(vSite.Id, vSite.Name, vSite.Id))
          End If
        Next
      End With

    End Sub

    ''' <summary>
    ''' Copies the entity into the controls, including values for fields that the selected instance
    ''' type keeps hidden.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Assigning through these properties also runs UpdateDelegatedAuthUI for each value.
      AccountId = Entity.AccountId
      RefreshToken = Entity.RefreshToken

      GeneralPage_ConnectionGroup_InstanceTypeField.SelectItemByTag(Entity.InstanceType)
      GeneralPage_ConnectionGroup_TenantIdField.Text = Entity.TenantId
      GeneralPage_ConnectionGroup_ClientIdField.Text = Entity.ClientId
      GeneralPage_ConnectionGroup_ClientSecretField.Text = Entity.ClientSecret.PlainText

      ' Only Dropdown and Expression are accepted. Any other stored value stops loading with an
      ' exception.
      Select Case Entity.SiteSelectionMethod
        Case UploadContentToSharePointAction.SharePointSiteSelectionMethod.Dropdown
          GeneralPage_ConnectionGroup_SiteSelectionMethodField.SelectItemByTag(Entity.SiteSelectionMethod)
        Case UploadContentToSharePointAction.SharePointSiteSelectionMethod.Expression
          GeneralPage_ConnectionGroup_SiteSelectionMethodField.SelectItemByTag(Entity.SiteSelectionMethod)
        Case Else
          Throw New Exception($"Unsupported {NameOf(Entity.SiteSelectionMethod)} '{Entity.SiteSelectionMethod}'")
      End Select

      ' The site list is loaded only for the online types. Lookup errors are discarded so the
      ' sheet still opens with wrong or expired credentials. In that case the stored SiteId is
      ' selected against an empty list.
      If Entity.InstanceType = SharePointInstanceType.Online Or Entity.InstanceType = SharePointInstanceType.OnlineDelegated Then
        Try
          ReloadSitesDropDown()
        Catch ex As Exception

        End Try
        GeneralPage_ConnectionGroup_SiteField.SelectItemByTag(Entity.SiteId)
      End If

      GeneralPage_ConnectionGroup_UrlField.Text = Entity.Url
      GeneralPage_ConnectionGroup_UsernameField.Text = Entity.Username
      GeneralPage_ConnectionGroup_PasswordField.Text = Entity.Password.PlainText
      GeneralPage_ConnectionGroup_CertificatePasswordField.Text = Entity.CertificatePassword.PlainText
      ' The certificate is stored as bytes and edited as Base64 text. With no certificate, the
      ' field keeps its initial text.
      If Entity.Certificate IsNot Nothing Then
        GeneralPage_ConnectionGroup_CertificateAsBase64Field.Text = System.Convert.ToBase64String(Entity.Certificate)
      End If


      GeneralPage_ContentGroup_ContentReferenceEditor.Entity = Entity.ContentReference
      GeneralPage_ContentGroup_RemotePathField.Expression = Entity.RemotePath
      GeneralPage_ContentGroup_DocumentLibraryField.Expression = Entity.DocumentLibrary
      GeneralPage_ConnectionGroup_SiteIdExpressionField.Expression = Entity.SiteIdExpression

    End Sub

    ''' <summary>
    ''' Copies the controls back into the entity, taking only the fields that belong to the selected
    ''' instance type. The Online and OnPremise branches also overwrite the other type's connection
    ''' values with empty ones. The content group fields are written for every type.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()


      ' Same fallbacks as the visibility methods: Online when no type is selected, Dropdown when
      ' no method is selected.
      Entity.InstanceType = GeneralPage_ConnectionGroup_InstanceTypeField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointInstanceType)(SharePointInstanceType.Online)
      Entity.SiteSelectionMethod = GeneralPage_ConnectionGroup_SiteSelectionMethodField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointSiteSelectionMethod)(SharePointSiteSelectionMethod.Dropdown)

      Select Case Entity.InstanceType
        Case SharePointInstanceType.Online
          Entity.TenantId = GeneralPage_ConnectionGroup_TenantIdField.Text
          Entity.ClientId = GeneralPage_ConnectionGroup_ClientIdField.Text
          Entity.ClientSecret = EncryptedString.FromPlainText(GeneralPage_ConnectionGroup_ClientSecretField.Text)
          ' The tag of the selected site item, which is its site ID, or Nothing when no site is
          ' chosen.
          Entity.SiteId = GeneralPage_ConnectionGroup_SiteField.GetSelectedTag(Of String)(Nothing)
          Entity.Url = String.Empty
          Entity.Username = String.Empty
          Entity.Password = EncryptedString.FromPlainText(String.Empty)
          Entity.SiteSelectionMethod = GeneralPage_ConnectionGroup_SiteSelectionMethodField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointSiteSelectionMethod)(SharePointSiteSelectionMethod.Dropdown)
          Entity.SiteIdExpression = GeneralPage_ConnectionGroup_SiteIdExpressionField.Expression

        ' Besides the shared online settings, this type stores the linked account and the refresh
        ' token. The token comes from the property, so it includes a new token from
        ' ConfirmAuthorizationCode or a replacement received during ReloadSitesDropDown.
        Case SharePointInstanceType.OnlineDelegated
          Entity.AccountId = GeneralPage_ConnectionGroup_AccountIdField.Text
          Entity.RefreshToken = RefreshToken
          Entity.TenantId = GeneralPage_ConnectionGroup_TenantIdField.Text
          Entity.ClientId = GeneralPage_ConnectionGroup_ClientIdField.Text
          Entity.ClientSecret = EncryptedString.FromPlainText(GeneralPage_ConnectionGroup_ClientSecretField.Text)
          Entity.SiteId = GeneralPage_ConnectionGroup_SiteField.GetSelectedTag(Of String)(Nothing)
          Entity.SiteSelectionMethod = GeneralPage_ConnectionGroup_SiteSelectionMethodField.GetSelectedTag(Of UploadContentToSharePointAction.SharePointSiteSelectionMethod)(SharePointSiteSelectionMethod.Dropdown)
          Entity.SiteIdExpression = GeneralPage_ConnectionGroup_SiteIdExpressionField.Expression

        ' Clears all online connection values and keeps only the URL and the username/password
        ' pair.
        Case SharePointInstanceType.OnPremise
          Entity.TenantId = String.Empty
          Entity.ClientId = String.Empty
          Entity.ClientSecret = EncryptedString.FromPlainText(String.Empty)
          Entity.SiteId = String.Empty
          Entity.Url = GeneralPage_ConnectionGroup_UrlField.Text
          Entity.Username = GeneralPage_ConnectionGroup_UsernameField.Text
          Entity.Password = EncryptedString.FromPlainText(GeneralPage_ConnectionGroup_PasswordField.Text)

        ' An empty certificate field yields an empty byte array. Text that is not valid Base64
        ' makes FromBase64String throw a FormatException, and the entity is left partly written.
        Case SharePointInstanceType.OnPremiseHighTrust
          Entity.ClientId = GeneralPage_ConnectionGroup_ClientIdField.Text
          Entity.Url = GeneralPage_ConnectionGroup_UrlField.Text
          Entity.Certificate = Convert.FromBase64String(GeneralPage_ConnectionGroup_CertificateAsBase64Field.Text)
          Entity.CertificatePassword = EncryptedString.FromPlainText(GeneralPage_ConnectionGroup_CertificatePasswordField.Text)

      End Select


      Entity.ContentReference = GeneralPage_ContentGroup_ContentReferenceEditor.GetEntity()
      Entity.RemotePath = GeneralPage_ContentGroup_RemotePathField.Expression
      Entity.DocumentLibrary = GeneralPage_ContentGroup_DocumentLibraryField.Expression
    End Sub

    ''' <summary>
    ''' First step of delegated linking. It requires the tenant ID, client ID and client secret; the
    ''' secret is not sent here but the later token request needs it. It then creates a new state
    ''' and PKCE verifier and opens the Microsoft sign-in page in a new browser target. Finally it
    ''' swaps the link button for the code field and confirm button.
    ''' </summary>
    Private Sub LinkSharepointAccount()
      Try
        ' offline_access is what makes the token endpoint return a refresh token. The scopes are
        ' sent as one space-separated string.
        Dim vScopesarray() As String = {"Sites.ReadWrite.All", "Files.ReadWrite.All", "offline_access"}
        Dim vScopes As String = String.Join(" ", vScopesarray)
        Dim vTenantId As String = GeneralPage_ConnectionGroup_TenantIdField.Text
        Dim vClientId As String = GeneralPage_ConnectionGroup_ClientIdField.Text

        Dim vParamters As New Dictionary(Of String, String)
        Dim vRestRequestPath As String = String.Empty

        ' A missing value throws before any state changes. The catch below shows it as a dialog
        ' and leaves the UI as it was.
        If String.IsNullOrEmpty(vTenantId) = True Then Throw New Exception($"{GeneralPage_ConnectionGroup_TenantIdField.Title} must be populated")
        If String.IsNullOrEmpty(vClientId) = True Then Throw New Exception($"{GeneralPage_ConnectionGroup_ClientIdField.Title} must be populated")
        If String.IsNullOrEmpty(GeneralPage_ConnectionGroup_ClientSecretField.Text) = True Then Throw New Exception($"{GeneralPage_ConnectionGroup_ClientSecretField.Title} must be populated")

        ' Each click creates a new state and verifier. A callback from an earlier click then fails
        ' the state check in ConfirmAuthorizationCode.
        m_OAuth2State = CryptographySupporter.CreateRandomAlphaNumericString(24)
        ' 128 alphanumeric characters, the maximum verifier length PKCE allows.
        m_CodeVerifier = CryptographySupporter.CreateRandomAlphaNumericString(128)

        vParamters("client_id") = vClientId
        vParamters("response_type") = "code"
        vParamters("scope") = vScopes
        vParamters("redirect_uri") = GeneralPage_ConnectionGroup_RedirectUriField.Text
        vParamters("state") = m_OAuth2State
        vParamters("code_challenge_method") = "S256"
        vParamters("code_challenge") = GeneratePkceCodeChallenge(m_CodeVerifier)
        ' Builds the query string with each value URL-encoded. HttpUtility.UrlEncode turns the
        ' spaces between scopes into "+".
        vRestRequestPath = String.Join(
          "&",
          vParamters.Select(Function(pKVP) $"{pKVP.Key}={HttpUtility.UrlEncode(pKVP.Value)}")
        )

        ' The response redirects the browser to the tenant's authorize endpoint, opened in a new
        ' window or tab.
        UiServiceRequestContext.RedirectionUrl = $"https://login.microsoftonline.com/{vTenantId}/oauth2/v2.0/authorize?{vRestRequestPath}"
        UiServiceRequestContext.RedirectionTarget = QuabeTor.Server.Web.HtmlLinkTarget.Blank

        ' Hides the link button and shows an emptied code field with its confirm button, so the
        ' user can paste the callback.
        GeneralPage_ConnectionGroup_AccountIdField.Visible = False
        GeneralPage_ConnectionGroup_LinkSharepointAccountButton.Visible = False
        GeneralPage_ConnectionGroup_AuthorizationCodeField.Visible = True
        GeneralPage_ConnectionGroup_AuthorizationCodeField.Text = ""
        GeneralPage_ConnectionGroup_ConfirmAuthorizationCodeButton.Visible = True
      Catch ex As Exception
        Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(Notification.CreateGeneralExceptionNotification(ex)))
      End Try
    End Sub

    ''' <summary>
    ''' Second step of delegated linking. It expects the pasted text to be a query string holding
    ''' code and state, for example "code=...&amp;state=...". It redeems the code at the token
    ''' endpoint, takes the account name from the access token, and keeps the refresh token for
    ''' saving.
    ''' </summary>
    Private Sub ConfirmAuthorizationCode()
      Try
        Dim vParamters As New Dictionary(Of String, String)
        Dim vRestResponseJson As JsonObject = Nothing
        Dim vAuthorizationCode As String = String.Empty

        Dim vHttpClient As New HttpClient()
        ' ParseQueryString splits the pasted text at "&" and "=", and a key that is absent reads
        ' back as Nothing.
        Dim vCallbackQueryArguments = HttpUtility.ParseQueryString(GeneralPage_ConnectionGroup_AuthorizationCodeField.Text)

        ' The state must equal the value created by the latest LinkSharepointAccount call in this
        ' sheet.
        If vCallbackQueryArguments("state") <> m_OAuth2State Then
          Throw New Exception("OAuth error")
        End If

        vAuthorizationCode = vCallbackQueryArguments("code")
        If String.IsNullOrEmpty(vAuthorizationCode) = True Then Throw New Exception("Missing code")

        ' The code_verifier is the raw verifier whose hash was sent as the challenge. The
        ' redirect_uri comes from the same read-only field used in the authorize request, so the
        ' two stay identical.
        vParamters("client_id") = GeneralPage_ConnectionGroup_ClientIdField.Text
        vParamters("client_secret") = GeneralPage_ConnectionGroup_ClientSecretField.Text
        vParamters("grant_type") = "authorization_code"
        vParamters("code") = vAuthorizationCode
        vParamters("code_verifier") = m_CodeVerifier
        vParamters("redirect_uri") = GeneralPage_ConnectionGroup_RedirectUriField.Text

        ' Both async calls are blocked on with Wait, so the handler returns only after the token
        ' response has been read.
        Dim vResponseTask = vHttpClient.PostAsync($"https://login.microsoftonline.com/{GeneralPage_ConnectionGroup_TenantIdField.Text}/oauth2/v2.0/token", New FormUrlEncodedContent(vParamters))
        vResponseTask.Wait()

        Dim vResponse = vResponseTask.Result
        Dim vResponseStringTask = vResponse.Content.ReadAsStringAsync()
        vResponseStringTask.Wait()

        Dim vResponseJson = vResponseStringTask.Result

        ' Any status other than 200 throws with the response body as its message, which the catch
        ' shows to the user.
        If vResponse.StatusCode <> System.Net.HttpStatusCode.OK Then Throw New Exception(vResponseJson)

        vRestResponseJson = CType(JsonNode.Parse(vResponseJson), JsonObject)

        ' ReadJwtToken only parses the access token to read its claims.
        Dim vAccessToken As String = CStr(vRestResponseJson("access_token"))
        Dim vHandler As New JwtSecurityTokenHandler()
        Dim vAccessTokenObject As JwtSecurityToken = vHandler.ReadJwtToken(vAccessToken)

        Dim vUserPrincipalNameClaims = vAccessTokenObject.Claims.Where(Function(pClaim) pClaim.Type = "unique_name")
        ' Exactly one unique_name claim is required. Zero or several stop the linking with a
        ' message giving the count.
        If vUserPrincipalNameClaims.Count <> 1 Then Throw New Exception($"Found {vUserPrincipalNameClaims.Count} claims providing unique_name")

        ' Both setters call UpdateDelegatedAuthUI. Because the token is now non-empty, the account
        ' ID is shown and the code controls are hidden. Nothing reaches the entity until
        ' WriteEntityFromUserInterface runs.
        AccountId = vUserPrincipalNameClaims.First.Value
        RefreshToken = EncryptedString.FromPlainText(CStr(vRestResponseJson("refresh_token")))
        UpdateDelegatedAuthUI()

      Catch ex As Exception
        ' On failure, the dialog is shown and UpdateDelegatedAuthUI restores the link button and
        ' hides the code controls. The previously stored token is kept.
        Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(Notification.CreateGeneralExceptionNotification(ex)))
        UpdateDelegatedAuthUI()
      End Try
    End Sub

#End Region

#Region "User Interface"

    ''' <summary>
    ''' Starts as an encrypted empty string, so the PlainText check in UpdateDelegatedAuthUI works
    ''' before any entity is loaded.
    ''' </summary>
    Private m_RefreshToken As EncryptedString = EncryptedString.FromPlainText(String.Empty)
    ''' <summary>
    ''' The state and verifier exist only in this sheet's memory, from LinkSharepointAccount until
    ''' ConfirmAuthorizationCode.
    ''' </summary>
    Private m_OAuth2State As String = String.Empty
    Private m_CodeVerifier As String = String.Empty

    ''' <summary>
    ''' Has no backing field; the value lives in the account ID text field itself. Setting it also
    ''' refreshes the delegated-auth controls.
    ''' </summary>
    Friend Property AccountId As String
      Get
        Return GeneralPage_ConnectionGroup_AccountIdField.Text
      End Get
      Set(value As String)
        GeneralPage_ConnectionGroup_AccountIdField.Text = value
        UpdateDelegatedAuthUI()
      End Set
    End Property

    ''' <summary>
    ''' The setter refreshes the delegated-auth controls, so the account ID appears or hides as the
    ''' token becomes set or empty.
    ''' </summary>
    Friend Property RefreshToken As EncryptedString
      Get
        Return m_RefreshToken
      End Get
      Set(value As EncryptedString)
        m_RefreshToken = value
        UpdateDelegatedAuthUI()
      End Set
    End Property

#End Region

#Region "Controls"

    ''' <summary>
    ''' Each control is created once per sheet. InitializeUi places it on a page, and the load and
    ''' write methods read and fill it.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ConnectionGroup_InstanceTypeField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.InstanceTypeField.Title@]")
    Friend ReadOnly Property GeneralPage_ConnectionGroup_TenantIdField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.TenantIdField.Title@]")
    Friend ReadOnly Property GeneralPage_ConnectionGroup_ClientIdField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.ClientIdField.Title@]")
    Friend ReadOnly Property GeneralPage_ConnectionGroup_ClientSecretField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.ClientSecretField.Title@]")
    Friend ReadOnly Property GeneralPage_ConnectionGroup_SiteFilterField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.SiteFilterField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_SiteField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.SiteField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_SiteSelectionMethodField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.SiteSelectionMethodField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_SiteIdExpressionField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.SiteIdExpressionField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_ConnectionGroup_UrlField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.UrlField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_UsernameField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.UsernameField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_PasswordField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.PasswordField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_RedirectUriField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.RedirectUriField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_AccountIdField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.AccountIdField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_LinkSharepointAccountButton As New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Microsoft, "[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.LinkSharepointAccountButton.Caption@]", "[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.LinkSharepointAccountButton.Tooltip@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_AuthorizationCodeField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.AuthorizationCodeField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_ConfirmAuthorizationCodeButton As New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Okay, "[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.ConfirmAuthorizationCodeButton.Caption@]", "[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.ConfirmAuthorizationCodeButton.Tooltip@]")
    ''' <summary>
    ''' Built from the current action hierarchy and parent action. CType throws InvalidCastException
    ''' when the parent is not a ContainerAction.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ContentGroup_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy(), CType(ManagementServiceContext.GetCurrentParentAction(), ContainerAction))
    Private ReadOnly Property GeneralPage_ContentGroup_DocumentLibraryField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ContentGroup.DocumentLibraryField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_ContentGroup_RemotePathField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ContentGroup.RemotePathField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    ''' <summary>
    ''' Holds the certificate as Base64 text, converted from bytes on load and back to bytes on
    ''' write.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ConnectionGroup_CertificateAsBase64Field As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.CertificateAsBase64Field.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_CertificatePasswordField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.ConnectionGroup.CertificatePasswordField.Title@]")

#End Region

  End Class

End Namespace
