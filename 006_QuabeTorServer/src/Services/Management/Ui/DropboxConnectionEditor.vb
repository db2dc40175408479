Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Nodes
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Web

Namespace Services.Management.Ui

  ''' <summary>
  ''' User interface used to edit a Dropbox connection.
  ''' </summary>
  Friend Class DropboxConnectionEditor : Inherits QuabeTor.Server.Ui.Control

#Region "Constructors"

    ''' <summary>
    ''' Creates a new user interface component.
    ''' </summary>
    Friend Sub New()

      ' Children are added in display order, and the box stacks them vertically with 10 units
      ' between items.
      ChildComponents.AddItems(AccountIdField, LinkDropboxAccountButton, AuthorizationCodeField, ConfirmAuthorizationCodeButton)

      'Initialize components
      AccountIdField.IsReadOnly = True

      AddHandler LinkDropboxAccountButton.Clicked, Sub()

                                                     ' A new verifier is made on every click and kept in
                                                     ' m_CodeVerifier until the code is confirmed.
                                                     ' Clicking again replaces it, so a code from an
                                                     ' earlier authorization page will no longer match.
                                                     ' It uses only alphanumeric characters, so it needs
                                                     ' no URL encoding. The redirect asks for offline
                                                     ' access, so the token response carries a refresh
                                                     ' token, and it sends only the S256 challenge, never
                                                     ' the verifier.
                                                     m_CodeVerifier = Cryptography.CryptographySupporter.CreateRandomAlphaNumericString(128)

                                                     'https://www.dropbox.com/developers/documentation/http/documentation#oauth2-token

                                                     UiServiceRequestContext.RedirectionUrl = "https://www.dropbox.com/oauth2/authorize?client_id=" & UploadContentToDropboxAction.AppKey + "&response_type=code&token_access_type=offline&code_challenge_method=S256&code_challenge=" & GeneratePkceCodeChallenge(m_CodeVerifier)

                                                     ' The authorization page opens in a new browser
                                                     ' target, so this editor stays open for the user to
                                                     ' paste the code.
                                                     UiServiceRequestContext.RedirectionTarget = HtmlLinkTarget.Blank

                                                     ' The fields are switched directly instead of
                                                     ' through UpdateUserInterface, which would hide the
                                                     ' code entry again while the refresh token is still
                                                     ' empty.
                                                     AccountIdField.Visible = False
                                                     LinkDropboxAccountButton.Visible = False
                                                     AuthorizationCodeField.Visible = True
                                                     ConfirmAuthorizationCodeButton.Visible = True

                                                   End Sub

      AddHandler ConfirmAuthorizationCodeButton.Clicked, Sub()

                                                           Dim lHttpClient As HttpClient = Nothing
                                                           Dim lParameters As New Dictionary(Of String, String)()
                                                           Dim lJsonObject As JsonObject = Nothing

                                                           ' The parameters are sent as a form-encoded body.
                                                           lHttpClient = New HttpClient()

                                                           'Fill post parameters
                                                           lParameters("client_id") = UploadContentToDropboxAction.AppKey
                                                           lParameters("client_secret") = UploadContentToDropboxAction.AppSecret
                                                           lParameters("grant_type") = "authorization_code"
                                                           lParameters("code") = AuthorizationCodeField.Text
                                                           lParameters("code_verifier") = m_CodeVerifier

                                                           'Acquire tokens
                                                           Try

                                                             ' The handler waits for each task synchronously. Any
                                                             ' failure surfaces as an AggregateException and is
                                                             ' caught below.
                                                             With lHttpClient.PostAsync("https://api.dropboxapi.com/oauth2/token", New FormUrlEncodedContent(lParameters))

                                                               .Wait()

                                                               ' A refused code (an error status) throws here and is
                                                               ' reported by the catch block.
                                                               .Result.EnsureSuccessStatusCode()

                                                               Dim lPostTask = .Result.Content.ReadAsStringAsync()

                                                               lPostTask.Wait()

                                                               ' If the response is not a JSON object, the cast
                                                               ' throws and the failure is reported by the catch
                                                               ' block.
                                                               lJsonObject = CType(JsonNode.Parse(lPostTask.Result), JsonObject)

                                                               ' Each setter refreshes the visibility. While the
                                                               ' refresh token is still empty, this first refresh
                                                               ' shows the initial link state. The final state
                                                               ' follows once the token is set.
                                                               AccountId = lJsonObject("account_id")

                                                               ' Only the refresh token is kept, and only in
                                                               ' encrypted form. Other values in the response are
                                                               ' discarded.
                                                               RefreshToken = EncryptedString.FromPlainText(lJsonObject("refresh_token"))

                                                               UpdateUserInterface()

                                                             End With

                                                           Catch pException As Exception

                                                             ' On failure the code field stays visible and
                                                             ' m_CodeVerifier is unchanged, so the same code can
                                                             ' be confirmed again.
                                                             Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(Notification.CreateGeneralExceptionNotification(pException)))

                                                           End Try

                                                         End Sub

    End Sub

#End Region 'Constructors

#Region "Methods"

#Region "Ui"

    ''' <summary>
    ''' Gets the stack direction of the control box.
    ''' </summary>
    ''' <returns>
    ''' Stack direction of the control box.
    ''' </returns>
    Friend Overrides Function GetBoxStackDirection() As QuabeTor.Server.Ui.ControlStackDirection
      Return QuabeTor.Server.Ui.ControlStackDirection.Vertical
    End Function


    ''' <summary>
    ''' Gets the space that will be added around each item in the stack.
    ''' </summary>
    ''' <returns>
    ''' Space that will be added between each item in the stack.
    ''' </returns>
    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 10
    End Function

    ''' <summary>
    ''' Gets the width of the control box.
    ''' </summary>
    ''' <returns>
    ''' Width of the control box.
    ''' </returns>
    Friend Overrides Function GetBoxWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
    End Function

    ''' <summary>
    ''' Gets the height of the control box.
    ''' </summary>
    ''' <returns>
    ''' Height of the control box.
    ''' </returns>
    Friend Overrides Function GetBoxHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(70)
    End Function

    ''' <summary>
    ''' Gets the horizontal alignment of the control box.
    ''' </summary>
    ''' <returns>
    ''' Horizontal alignment of the control box.
    ''' </returns>
    Protected Overrides Function GetBoxHorizontalAlignment() As QuabeTor.Server.Ui.ControlHorizontalAlignment
      Return QuabeTor.Server.Ui.ControlHorizontalAlignment.Left
    End Function

    ''' <summary>
    ''' Gets the vertical alignment of the control box.
    ''' </summary>
    ''' <returns>
    ''' Vertical alignment of the control box.
    ''' </returns>
    Protected Overrides Function GetBoxVerticalAlignment() As QuabeTor.Server.Ui.ControlVerticalAlignment
      Return QuabeTor.Server.Ui.ControlVerticalAlignment.Top
    End Function

    ''' <summary>
    ''' Updates the user interface visibility according to the refresh token.
    ''' </summary>
    Private Sub UpdateUserInterface()

      ' Visibility depends only on whether the refresh token is empty, not on the account id. VB's
      ' = treats a Nothing PlainText as empty too.
      If RefreshToken.PlainText = String.Empty Then

        'Refresh token is not yet initialized
        AccountIdField.Visible = False

        'Show initial authentication button
        LinkDropboxAccountButton.Visible = True

        'Hide authorization components
        AuthorizationCodeField.Visible = False
        ConfirmAuthorizationCodeButton.Visible = False

      Else

        'Account has been initialized
        AccountIdField.Visible = True

        'Hide initial authentication button
        LinkDropboxAccountButton.Visible = False

        'Hide authorization components
        AuthorizationCodeField.Visible = False

        ConfirmAuthorizationCodeButton.Visible = False

      End If

    End Sub

    ''' <summary>
    ''' Generates PKCE code challenge for given verifier.
    ''' </summary>
    ''' <param name="pCodeVerifier">Code verifier.</param>
    ''' <returns>Challenge based on the given code verifier.</returns>
    Private Function GeneratePkceCodeChallenge(ByVal pCodeVerifier As String) As String

      ' The verifier is alphanumeric, so its UTF-8 bytes are the same as its ASCII bytes.
      Using lHashAlgorithm As New SHA256Managed

        ' This produces base64url without padding. A SHA-256 hash is 32 bytes, which is 44 base64
        ' characters ending in one "=". Trimming gives a 43-character challenge.
        Return Convert.ToBase64String(lHashAlgorithm.ComputeHash(Encoding.UTF8.GetBytes(pCodeVerifier))).Replace("=", "").Replace("+", "-").Replace("/", "_")

      End Using

    End Function

#End Region 'Ui

#End Region 'Methods

#Region "Properties"

#Region "Settings"

    ''' <summary>
    ''' This starts as an empty encrypted string rather than Nothing. UpdateUserInterface reads
    ''' PlainText, so RefreshToken must never be set to Nothing.
    ''' </summary>
    Private m_RefreshToken As EncryptedString = EncryptedString.FromPlainText(String.Empty)

    ''' <summary>
    ''' This stays empty until the link button is clicked. The confirm button is visible only after
    ''' that click.
    ''' </summary>
    Private m_CodeVerifier As String = String.Empty

    Private ReadOnly Property AccountIdField As QuabeTor.Server.Ui.TextField = New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.DropboxConnectionEditor.AccountIdField.Title@]")
    Private ReadOnly Property LinkDropboxAccountButton As QuabeTor.Server.Ui.Button = New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Dropbox, "[@ManagementService.Ui.DropboxConnectionEditor.LinkDropboxAccountButton.Caption@]", "[@ManagementService.Ui.DropboxConnectionEditor.LinkDropboxAccountButton.Tooltip@]")
    Private ReadOnly Property AuthorizationCodeField As QuabeTor.Server.Ui.TextField = New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.DropboxConnectionEditor.AuthorizationCodeField.Title@]")
    Private ReadOnly Property ConfirmAuthorizationCodeButton As QuabeTor.Server.Ui.Button = New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Okay, "[@ManagementService.Ui.DropboxConnectionEditor.ConfirmAuthorizationCodeButton.Caption@]", "[@ManagementService.Ui.DropboxConnectionEditor.ConfirmAuthorizationCodeButton.Tooltip@]")

    ''' <summary>
    ''' Gets the account id stored in the account id field.
    ''' </summary>
    ''' <returns>
    ''' The account id.
    ''' </returns>
    Friend Property AccountId As String
      Get
        ' This returns whatever text the field holds. The field is read-only, so only code sets
        ' it.
        Return AccountIdField.Text
      End Get
      Set(pValue As String)
        AccountIdField.Text = pValue
        UpdateUserInterface()
      End Set
    End Property

    Friend Property RefreshToken As EncryptedString
      Get
        Return m_RefreshToken
      End Get
      Set(pValue As EncryptedString)
        m_RefreshToken = pValue
        UpdateUserInterface()
      End Set
    End Property

#End Region 'Settings

#End Region 'Properties

  End Class

End Namespace
