' Edits a Microsoft365OutlookEMailServer entity: tenant, client and sender settings, plus how many
' times to retry and how long to wait between tries. Each input is created once as a field and
' exposed through a read-only property. InitializeUi puts the inputs into two titled groups on one
' page and connects the test-mail button. LoadEntityIntoUserInterface fills the inputs from the
' entity and WriteEntityFromUserInterface reverses that copy. The client secret is shown as plain
' text in a masked field and becomes an EncryptedString again when it is written back.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui

  Friend Class Microsoft365OutlookEMailServerSheet
    Inherits EMailServerSheet(Of Microsoft365OutlookEMailServer)

    Private _GeneralPage_GeneralDataGroup_NameField As TextField = New TextField("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.NameField.Title@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_NameField As TextField
      Get
        Return _GeneralPage_GeneralDataGroup_NameField
      End Get
    End Property

    Private _GeneralPage_GeneralDataGroup_TenantIdField As TextField = New TextField("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.TenantIdField.Title@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_TenantIdField As TextField
      Get
        Return _GeneralPage_GeneralDataGroup_TenantIdField
      End Get
    End Property

    Private _GeneralPage_GeneralDataGroup_ClientIdField As TextField = New TextField("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.ClientIdField.Title@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_ClientIdField As TextField
      Get
        Return _GeneralPage_GeneralDataGroup_ClientIdField
      End Get
    End Property

    ''' <summary>
    ''' The mask for this input is switched on in InitializeUi, not here in the constructor call.
    ''' </summary>
    Private _GeneralPage_GeneralDataGroup_ClientSecretField As TextField = New TextField("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.ClientSecretField.Title@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_ClientSecretField As TextField
      Get
        Return _GeneralPage_GeneralDataGroup_ClientSecretField
      End Get
    End Property

    Private _GeneralPage_GeneralDataGroup_SenderEMailAddressField As TextField = New TextField("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.SenderEMailAddressField.Title@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_SenderEMailAddressField As TextField
      Get
        Return _GeneralPage_GeneralDataGroup_SenderEMailAddressField
      End Get
    End Property

    Private _GeneralPage_GeneralDataGroup_ReplyToEMailAddressField As TextField = New TextField("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.ReplyToEMailAddressField.Title@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_ReplyToEMailAddressField As TextField
      Get
        Return _GeneralPage_GeneralDataGroup_ReplyToEMailAddressField
      End Get
    End Property

    ''' <summary>
    ''' The Clicked event is connected to SendTestEMail in InitializeUi after the button has been
    ''' placed in its group.
    ''' </summary>
    Private _GeneralPage_GeneralDataGroup_SendTestEMailButton As Button = New Button(Symbol.Test, "[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.SendTestEMailButton.Caption@]", "[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.SendTestEMailButton.Tooltip@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_SendTestEMailButton As Button
      Get
        Return _GeneralPage_GeneralDataGroup_SendTestEMailButton
      End Get
    End Property

    ''' <summary>
    ''' The constructor bounds of 0 and 100 lie well inside Short's range, which matters because
    ''' WriteEntityFromUserInterface narrows the value with CShort.
    ''' </summary>
    Private _GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField As NumberField = New NumberField("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.ErrorHandlingGroup.MaximumNumberOfRetriesField.Title@]", 0, 100)
    Private ReadOnly Property GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField As NumberField
      Get
        Return _GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField
      End Get
    End Property

    Private _GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField As TimeSpanField = New TimeSpanField("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.ErrorHandlingGroup.DelayBetweenRetriesField.Title@]")
    Private ReadOnly Property GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField As TimeSpanField
      Get
        Return _GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField
      End Get
    End Property



    ''' <summary>
    ''' Unlike the other sheets, no symbol is passed here; EMailServerSheet takes only the entity.
    ''' </summary>
    Friend Sub New(pMicrosoft365OutlookEMailServer As Microsoft365OutlookEMailServer)
      MyBase.New(pMicrosoft365OutlookEMailServer)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage As SheetPage = Pages.AddItem(New SheetPage("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.Title@]"))
      Dim lGeneralPage_Components As ComponentCollection(Of Component) = lGeneralPage.Components

      Dim lGeneralPage_GeneralDataGroup As Group = lGeneralPage_Components.AddItem(New Group("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.GeneralDataGroup.Title@]")).CastAs(Of Group)()
      ' The fixed height of 315 fits six text fields and the button. With the error-handling
      ' group's 135, the groups use 450 of the 580-unit window height.
      lGeneralPage_GeneralDataGroup.Height = ComponentLength.FromAbsolute(315)
      Dim lGeneralPage_GeneralDataGroup_Components As ComponentCollection(Of Component) = lGeneralPage_GeneralDataGroup.Components

      lGeneralPage_GeneralDataGroup_Components.Add(GeneralPage_GeneralDataGroup_NameField)
      lGeneralPage_GeneralDataGroup_Components.Add(GeneralPage_GeneralDataGroup_TenantIdField)
      lGeneralPage_GeneralDataGroup_Components.Add(GeneralPage_GeneralDataGroup_ClientIdField)
      ' ObscureText is set before the field is added, so the secret is masked from the moment it
      ' joins the group.
      GeneralPage_GeneralDataGroup_ClientSecretField.ObscureText = True
      lGeneralPage_GeneralDataGroup_Components.Add(GeneralPage_GeneralDataGroup_ClientSecretField)
      lGeneralPage_GeneralDataGroup_Components.Add(GeneralPage_GeneralDataGroup_SenderEMailAddressField)
      lGeneralPage_GeneralDataGroup_Components.Add(GeneralPage_GeneralDataGroup_ReplyToEMailAddressField)

      lGeneralPage_GeneralDataGroup_Components.Add(GeneralPage_GeneralDataGroup_SendTestEMailButton)
      AddHandler GeneralPage_GeneralDataGroup_SendTestEMailButton.Clicked, AddressOf SendTestEMail

      Dim lGeneralPage_ErrorHandlingGroup As Group = lGeneralPage_Components.AddItem(New Group("[@ManagementService.Ui.Microsoft365OutlookEMailServerSheet.GeneralPage.ErrorHandlingGroup.Title@]")).CastAs(Of Group)()
      ' The group is only 135 high because it holds just the retry count and the delay.
      lGeneralPage_ErrorHandlingGroup.Height = ComponentLength.FromAbsolute(135)
      Dim lGeneralPage_ErrorHandlingGroup_Components As ComponentCollection(Of Component) = lGeneralPage_ErrorHandlingGroup.Components

      lGeneralPage_ErrorHandlingGroup_Components.Add(GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField)
      lGeneralPage_ErrorHandlingGroup_Components.Add(GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField)
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(750)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(580)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_GeneralDataGroup_NameField.Text = Entity.Name
      GeneralPage_GeneralDataGroup_TenantIdField.Text = Entity.TenantId
      GeneralPage_GeneralDataGroup_ClientIdField.Text = Entity.ClientId
      ' The stored secret is decrypted through PlainText to fill the field, and ObscureText keeps
      ' it hidden on screen.
      GeneralPage_GeneralDataGroup_ClientSecretField.Text = Entity.ClientSecret.PlainText
      GeneralPage_GeneralDataGroup_SenderEMailAddressField.Text = Entity.SenderEMailAddress
      GeneralPage_GeneralDataGroup_ReplyToEMailAddressField.Text = Entity.ReplyToEMailAddress

      GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField.Value = Entity.MaximumNumberOfRetries
      GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField.Value = Entity.DelayBetweenRetries
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.Name = GeneralPage_GeneralDataGroup_NameField.Text
      Entity.TenantId = GeneralPage_GeneralDataGroup_TenantIdField.Text
      Entity.ClientId = GeneralPage_GeneralDataGroup_ClientIdField.Text
      ' Each save builds a new EncryptedString from the field text, even when the secret was not
      ' changed.
      Entity.ClientSecret = EncryptedString.FromPlainText(GeneralPage_GeneralDataGroup_ClientSecretField.Text)
      Entity.SenderEMailAddress = GeneralPage_GeneralDataGroup_SenderEMailAddressField.Text
      Entity.ReplyToEMailAddress = GeneralPage_GeneralDataGroup_ReplyToEMailAddressField.Text

      ' CShort converts the field value to Short. A value of 5 is stored as 5, and the upper bound
      ' of 100 stays far below Short.MaxValue.
      Entity.MaximumNumberOfRetries = CShort(GeneralPage_ErrorHandlingGroup_MaximumNumberOfRetriesField.Value)
      ' The TimeSpan from the delay field is stored directly, with no conversion.
      Entity.DelayBetweenRetries = GeneralPage_ErrorHandlingGroup_DelayBetweenRetriesField.Value
    End Sub
  End Class

End Namespace
