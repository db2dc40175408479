' Edits an SMTP e-mail server entity on one general page with three groups: name and addresses,
' connection, and retry behaviour. Each field is paired with one entity property.
' LoadEntityIntoUserInterface copies the entity into the fields, and WriteEntityFromUserInterface
' copies the fields back, converting numeric values to Short. The security protocol list is filled
' from the NetworkSecurityProtocol enum in LoadSupportingData. The use-credentials checkbox
' enables the credentials editor through UpdateUserInterface and decides whether credentials are
' stored or cleared on write.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Partial Friend Class SmtpEMailServerSheet
    Inherits EMailServerSheet(Of Persistency.Entities.SmtpEMailServer)
#Region "Fields - Page - General"
#Region "Fields - General Data"
    Private WithEvents GeneralPage_GeneralDataGroup_NameField As New TextField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.GeneralDataGroup.NameField.Title@]")
    Private WithEvents GeneralPage_GeneralDataGroup_SenderEMailAddressField As New TextField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.GeneralDataGroup.SenderEMailAddressField.Title@]")
    Private WithEvents GeneralPage_GeneralDataGroup_ReplyToEMailAddressField As New TextField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.GeneralDataGroup.ReplyToEMailAddressField.Title@]")
#End Region
#Region "Fields - Connection"
    Private WithEvents GeneralPage_ConnectionGroup_HostField As New TextField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ConnectionGroup.HostField.Title@]")
    ''' <summary>
    ''' The range 1 to 32000 stays below the Short maximum of 32767, so the CShort conversion on
    ''' write cannot overflow for values inside it. For example, port 587 is stored as 587S.
    ''' </summary>
    Private WithEvents GeneralPage_ConnectionGroup_PortField As New NumberField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ConnectionGroup.PortField.Title@]", 1, 32000)
    Private WithEvents GeneralPage_ConnectionGroup_SecurityProtocolField As New DropDownField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ConnectionGroup.SecurityProtocolField.Title@]")
    Private WithEvents GeneralPage_ConnectionGroup_UseCredentialsField As New CheckboxField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ConnectionGroup.UseCredentialsField.Title@]")
    ''' <summary>
    ''' Constructed with the Custom and Windows credential types. It is enabled only while the
    ''' use-credentials checkbox is ticked, as set in UpdateUserInterface.
    ''' </summary>
    Private WithEvents GeneralPage_ConnectionGroup_CredentialsEditor As New CredentialsEditor(Persistency.Entities.Credentials.CredentialsType.Custom, Persistency.Entities.Credentials.CredentialsType.Windows)
    Private WithEvents GeneralPage_ConnectionGroup_SendTestEMailButton As New Button(Symbol.Test, "[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ConnectionGroup.SendTestEMailButton.Caption@]", "[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ConnectionGroup.SendTestEMailButton.Tooltip@]")
#End Region
#Region "Fields - Error Hanlding"
    ''' <summary>
    ''' Values from 0 to 100 also fit a Short, which is what CShort produces when the entity is
    ''' written.
    ''' </summary>
    Private WithEvents GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField As New NumberField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ErrorHandlingGroup.MaximumNumberOfRetriesField.Title@]", 0, 100)
    Private WithEvents GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField As New TimeSpanField("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ErrorHandlingGroup.DelayBetweenRetriesField.Title@]")
#End Region
#End Region
#Region "Constructors"
    ''' <summary>
    ''' The base constructor receives the entity before Initialize runs, so Entity is already set on
    ''' the base sheet when initialization starts.
    ''' </summary>
    Friend Sub New(pSmtpEMailServer As Persistency.Entities.SmtpEMailServer)
      MyBase.New(pSmtpEMailServer)

      Initialize()
    End Sub
    ''' <summary>
    ''' Passes Nothing as the entity. How the sheet handles that is left to the base constructor.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "Methods - InitializeUiForPageGeneral"
    Protected Overrides Sub InitializeUi()
      ' The base implementation runs first, so this general page is added after any pages the base
      ' class adds.
      MyBase.InitializeUi()

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.Title@]")).Components
        With .AddItem(New Group("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.GeneralDataGroup.Title@]")).CastAs(Of Group)
          ' The first and third groups get fixed absolute heights, 165 and 135. The connection
          ' group keeps its default height.
          .Height = ComponentLength.FromAbsolute(165)

          With .Components
            .Add(GeneralPage_GeneralDataGroup_NameField)
            .Add(GeneralPage_GeneralDataGroup_SenderEMailAddressField)
            .Add(GeneralPage_GeneralDataGroup_ReplyToEMailAddressField)
          End With
        End With

        With .AddItem(New Group("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ConnectionGroup.Title@]")).CastAs(Of Group).Components
          .Add(GeneralPage_ConnectionGroup_HostField)
          .Add(GeneralPage_ConnectionGroup_PortField)
          .Add(GeneralPage_ConnectionGroup_SecurityProtocolField)
          .Add(GeneralPage_ConnectionGroup_UseCredentialsField)
          ' Toggling the checkbox reruns UpdateUserInterface at once, so the credentials editor's
          ' enabled state follows the checkbox before anything is saved.
          AddHandler GeneralPage_ConnectionGroup_UseCredentialsField.CheckedChanged, AddressOf UpdateUserInterface
          .Add(GeneralPage_ConnectionGroup_CredentialsEditor)
          .Add(GeneralPage_ConnectionGroup_SendTestEMailButton)
          ' The test button's Clicked event is routed to SendTestEMail.
          AddHandler GeneralPage_ConnectionGroup_SendTestEMailButton.Clicked, AddressOf SendTestEMail
        End With

        With .AddItem(New Group("[@ManagementService.Ui.SmtpEMailServerSheet.GeneralPage.ErrorHandlingGroup.Title@]")).CastAs(Of Group)
          .Height = ComponentLength.FromAbsolute(135)

          With .Components
            .Add(GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField)
            .Add(GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField)
          End With
        End With
      End With
    End Sub
    ''' <summary>
    ''' The window is sized at a fixed 800 by 780, independent of the content.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(800)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(780)
    End Function
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' The list has to be filled before the entity's protocol is selected by tag, because
      ' SelectItemByTag can only pick an item that already exists.
      GeneralPage_ConnectionGroup_SecurityProtocolField.PopulateEnumValues(Of Network.NetworkSecurityProtocol)()
    End Sub
    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_GeneralDataGroup_NameField.Text = Entity.Name
      GeneralPage_GeneralDataGroup_SenderEMailAddressField.Text = Entity.SenderEMailAddress
      GeneralPage_GeneralDataGroup_ReplyToEMailAddressField.Text = Entity.ReplyToEMailAddress

      GeneralPage_ConnectionGroup_HostField.Text = Entity.Host
      GeneralPage_ConnectionGroup_PortField.Value = Entity.Port
      GeneralPage_ConnectionGroup_SecurityProtocolField.SelectItemByTag(Entity.SecurityProtocol)
      GeneralPage_ConnectionGroup_UseCredentialsField.Checked = Entity.UseCredentials
      ' Credentials can be Nothing, since the write path stores Nothing whenever use-credentials
      ' is off. The editor receives the value as it is.
      GeneralPage_ConnectionGroup_CredentialsEditor.Entity = Entity.Credentials

      GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField.Value = Entity.MaximumNumberOfRetries
      GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField.Value = Entity.DelayBetweenRetries
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.Name = GeneralPage_GeneralDataGroup_NameField.Text
      Entity.SenderEMailAddress = GeneralPage_GeneralDataGroup_SenderEMailAddressField.Text
      Entity.ReplyToEMailAddress = GeneralPage_GeneralDataGroup_ReplyToEMailAddressField.Text

      Entity.Host = GeneralPage_ConnectionGroup_HostField.Text
      Entity.Port = CShort(GeneralPage_ConnectionGroup_PortField.Value)
      ' When no item is selected, GetSelectedTag returns the fallback
      ' NetworkSecurityProtocol.None.
      Entity.SecurityProtocol = GeneralPage_ConnectionGroup_SecurityProtocolField.GetSelectedTag(Of Network.NetworkSecurityProtocol)(Network.NetworkSecurityProtocol.None)
      Entity.UseCredentials = GeneralPage_ConnectionGroup_UseCredentialsField.Checked
      ' When unchecked, whatever is in the credentials editor is discarded and the entity's
      ' Credentials is cleared. When checked, the editor's GetEntity result is stored.
      If Entity.UseCredentials = True Then
        Entity.Credentials = GeneralPage_ConnectionGroup_CredentialsEditor.GetEntity
      Else
        Entity.Credentials = Nothing
      End If

      Entity.MaximumNumberOfRetries = CShort(GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField.Value)
      Entity.DelayBetweenRetries = GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField.Value
    End Sub
    ''' <summary>
    ''' Base updates run first. After that, the credentials editor is enabled exactly when
    ''' use-credentials is ticked, including each time CheckedChanged fires.
    ''' </summary>
    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()

      GeneralPage_ConnectionGroup_CredentialsEditor.Enabled = GeneralPage_ConnectionGroup_UseCredentialsField.Checked
    End Sub
#End Region
  End Class
End Namespace
