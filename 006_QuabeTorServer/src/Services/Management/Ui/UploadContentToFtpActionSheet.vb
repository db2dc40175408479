' Builds the edit dialog for an UploadContentToFtpAction: a general page, a private-key page and
' the shared appearance page. InitializeUi creates the page layout and attaches handlers that
' enable or disable the credential and private-key inputs. LoadSupportingData fills the protocol,
' authentication-type and code-page lists. LoadEntityIntoUserInterface copies the entity into the
' fields, and WriteEntityFromUserInterface copies them back. The field properties are the state
' these steps share. Selecting list items by tag can only find a match after the lists have been
' filled.
Imports System.Text
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Web

Namespace Services.Management.Ui
  Friend Class UploadContentToFtpActionSheet
    Inherits ActionSheet(Of UploadContentToFtpAction)

    ''' <summary>
    ''' Property initializers run right after the base constructor returns, so this editor and the
    ''' fields below exist before Initialize runs. The editor is bound to whatever action hierarchy
    ''' and parent action the context reports at that moment.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)
    Private ReadOnly Property GeneralPage_HostField As New TextField("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.HostField.Title@]")
    ''' <summary>
    ''' The upper bound of 32000 keeps the value inside the Short range, so the CShort conversion on
    ''' write cannot overflow.
    ''' </summary>
    Private ReadOnly Property GeneralPage_PortField As New NumberField("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.PortField.Title@]", 0, 32000)
    Private ReadOnly Property GeneralPage_ProtocolField As New DropDownField("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.ProtocolField.Title@]")
    Private ReadOnly Property GeneralPage_AuthenticationTypeField As New DropDownField("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.AuthenticationTypeField.Title@]")
    Private ReadOnly Property GeneralPage_UsernameField As New TextField("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.UsernameField.Title@]")
    Private ReadOnly Property GeneralPage_PasswordField As New TextField("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.PasswordField.Title@]")
    Private ReadOnly Property GeneralPage_CodePageField As New DropDownField("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.CodePageField.Title@]")
    Private ReadOnly Property GeneralPage_RemotePathField As New ExpressionField("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.RemotePathField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property PrivateKeyPage_UsePrivateKeyField As New CheckboxField("[@ManagementService.Ui.UploadContentToFtpActionSheet.PrivateKeyPage.UsePrivateKeyField.Title@]")
    Private ReadOnly Property PrivateKeyPage_PrivateKeyField As New TextField("[@ManagementService.Ui.UploadContentToFtpActionSheet.PrivateKeyPage.PrivateKeyField.Title@]")
    Private ReadOnly Property PrivateKeyPage_PrivateKeyPasswordField As New TextField("[@ManagementService.Ui.UploadContentToFtpActionSheet.PrivateKeyPage.PrivateKeyPasswordField.Title@]")

    ''' <summary>
    ''' The base sheet receives the upload symbol and the entity being edited. Initialize runs only
    ''' after both base and property setup are complete.
    ''' </summary>
    Friend Sub New(pUploadContentToFtpAction As UploadContentToFtpAction)
      MyBase.New(Symbol.Upload, pUploadContentToFtpAction)

      Initialize()
    End Sub
    ''' <summary>
    ''' Chains to the main constructor with no entity.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' Adds the general page, puts a single Group on it, and makes that group's component list
      ' the target of the With block.
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        GeneralPage_ContentReferenceEditor.Width = ComponentLength.FromPercentage(100)
        .Add(GeneralPage_ContentReferenceEditor)

        .Add(GeneralPage_HostField)

        .Add(GeneralPage_PortField)

        .Add(GeneralPage_ProtocolField)
        ' For FTP the private-key checkbox is unticked and locked, and for SFTP it is unlocked.
        ' With no selection the tag falls back to Http, which matches neither case, so the
        ' checkbox is left unchanged.
        AddHandler GeneralPage_ProtocolField.SelectionChanged,
          Sub()
            Select Case GeneralPage_ProtocolField.GetSelectedTag(Of WebProtocol)(WebProtocol.Http)
              Case WebProtocol.Ftp
                PrivateKeyPage_UsePrivateKeyField.Checked = False
                PrivateKeyPage_UsePrivateKeyField.Enabled = False
              Case WebProtocol.SFtp
                PrivateKeyPage_UsePrivateKeyField.Enabled = True
            End Select
          End Sub

        .Add(GeneralPage_AuthenticationTypeField)
        ' Username and password are usable only for the UsernamePassword type. If nothing is
        ' selected, the default is Anonymous, which disables both.
        AddHandler GeneralPage_AuthenticationTypeField.SelectionChanged,
          Sub()
            Select Case GeneralPage_AuthenticationTypeField.GetSelectedTag(Of UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType)(UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.Anonymous)
              Case UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.Anonymous
                GeneralPage_UsernameField.Enabled = False
                GeneralPage_PasswordField.Enabled = False
              Case UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.UsernamePassword
                GeneralPage_UsernameField.Enabled = True
                GeneralPage_PasswordField.Enabled = True
            End Select
          End Sub

        .Add(GeneralPage_UsernameField)

        ' Masks the password as it is typed.
        GeneralPage_PasswordField.ObscureText = True
        .Add(GeneralPage_PasswordField)

        .Add(GeneralPage_CodePageField)

        .Add(GeneralPage_RemotePathField)
      End With

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.UploadContentToFtpActionSheet.PrivateKeyPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        ' The checkbox starts locked and is unlocked only when the protocol handler sees SFTP.
        PrivateKeyPage_UsePrivateKeyField.Enabled = False
        .Add(PrivateKeyPage_UsePrivateKeyField)
        ' Both key inputs follow the checkbox, so they are editable only while it is ticked.
        AddHandler PrivateKeyPage_UsePrivateKeyField.CheckedChanged,
          Sub()
            PrivateKeyPage_PrivateKeyField.Enabled = PrivateKeyPage_UsePrivateKeyField.Checked
            PrivateKeyPage_PrivateKeyPasswordField.Enabled = PrivateKeyPage_UsePrivateKeyField.Checked
          End Sub

        ' Both key inputs start disabled to match the checkbox, which starts unticked.
        PrivateKeyPage_PrivateKeyField.Enabled = False
        PrivateKeyPage_PrivateKeyField.Multiline = True
        ' The multiline key box fills the page height, so a whole key block fits.
        PrivateKeyPage_PrivateKeyField.Height = ComponentLength.FromPercentage(100)
        .Add(PrivateKeyPage_PrivateKeyField)
        PrivateKeyPage_PrivateKeyPasswordField.Enabled = False
        PrivateKeyPage_PrivateKeyPasswordField.ObscureText = True
        .Add(PrivateKeyPage_PrivateKeyPasswordField)

      End With

      ' Added last, so the appearance page follows the two pages above.
      InitializeAppearancePage()
    End Sub

    ''' <summary>
    ''' The window size is fixed at 600 by 570, with no percentage of the parent.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(570)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' Only FTP and SFTP are offered. This means the Http fallback used by GetSelectedTag is
      ' reached only when nothing is selected.
      GeneralPage_ProtocolField.PopulateSelectedEnumValues(Of WebProtocol)({WebProtocol.Ftp, WebProtocol.SFtp})

      GeneralPage_AuthenticationTypeField.PopulateEnumValues(Of UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType)()

      ' The list is cleared first so that repeated loading does not duplicate entries.
      GeneralPage_CodePageField.Items.Clear()
      ' The Select is an identity projection. Encodings are shown by display name in alphabetical
      ' order, and each item's tag is the numeric code page that gets stored on write.
      For Each lEncoding As EncodingInfo In Encoding.GetEncodings.Select(Function(qEncoding As EncodingInfo) qEncoding).OrderBy(Function(qEncoding As EncodingInfo) qEncoding.DisplayName)
        GeneralPage_CodePageField.Items.Add(New DropDownInput.DropDownItem(lEncoding.DisplayName, lEncoding.DisplayName, lEncoding.CodePage))
      Next
    End Sub

    ''' <summary>
    ''' Fills each field from the entity. Protocol, authentication type and code page are chosen by
    ''' tag, so LoadSupportingData must already have filled those lists.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_ContentReferenceEditor.Entity = Entity.ContentReference
      GeneralPage_HostField.Text = Entity.Host
      GeneralPage_PortField.Value = Entity.Port
      GeneralPage_ProtocolField.SelectItemByTag(Entity.Protocol)
      GeneralPage_AuthenticationTypeField.SelectItemByTag(Entity.AuthenticationType)
      GeneralPage_UsernameField.Text = Entity.Username
      ' The encrypted password is shown in plain text inside the masked field.
      GeneralPage_PasswordField.Text = Entity.Password.PlainText
      GeneralPage_CodePageField.SelectItemByTag(Entity.CodePage)
      GeneralPage_RemotePathField.Expression = Entity.RemotePath

      PrivateKeyPage_UsePrivateKeyField.Checked = Entity.UsePrivateKey
      PrivateKeyPage_PrivateKeyField.Text = Entity.PrivateKey
      PrivateKeyPage_PrivateKeyPasswordField.Text = Entity.PrivateKeyPassword.PlainText

    End Sub

    ''' <summary>
    ''' Copies the field values back into the entity. Credentials and key data are stored only when
    ''' the chosen options make use of them.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Entity.ContentReference = GeneralPage_ContentReferenceEditor.GetEntity
      Entity.Host = GeneralPage_HostField.Text
      Entity.Port = CShort(GeneralPage_PortField.Value)
      Entity.Protocol = GeneralPage_ProtocolField.GetSelectedTag(Of WebProtocol)(WebProtocol.Http)
      Entity.AuthenticationType = GeneralPage_AuthenticationTypeField.GetSelectedTag(Of UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType)(UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.Anonymous)
      ' Anonymous authentication clears any stored username and password, so earlier credentials
      ' do not survive a switch to Anonymous.
      Select Case Entity.AuthenticationType
        Case UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.Anonymous
          Entity.Username = String.Empty
          Entity.Password = Data.EncryptedString.FromPlainText(String.Empty)
        Case UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.UsernamePassword
          Entity.Username = GeneralPage_UsernameField.Text
          Entity.Password = Data.EncryptedString.FromPlainText(GeneralPage_PasswordField.Text)
      End Select
      ' The selected encoding's code page is stored, or 0 when no encoding is selected.
      Entity.CodePage = GeneralPage_CodePageField.GetSelectedTag(Of Integer)(0)
      Entity.RemotePath = GeneralPage_RemotePathField.Expression

      Entity.UsePrivateKey = PrivateKeyPage_UsePrivateKeyField.Checked
      ' When the key is not used, both the key and its password are cleared rather than kept from
      ' an earlier edit.
      If Entity.UsePrivateKey = True Then
        Entity.PrivateKey = PrivateKeyPage_PrivateKeyField.Text
        Entity.PrivateKeyPassword = Data.EncryptedString.FromPlainText(PrivateKeyPage_PrivateKeyPasswordField.Text)
      Else
        Entity.PrivateKey = String.Empty
        Entity.PrivateKeyPassword = Data.EncryptedString.FromPlainText(String.Empty)
      End If

    End Sub

  End Class
End Namespace
