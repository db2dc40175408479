' Edits a workspace across three pages. The general page shows the name and a read-only ID. The
' e-mail notifications page has a checkbox that gates a server drop-down and a recipients field.
' The additional settings page has a default e-mail server and a stream filter text.
' LoadSupportingData fills both server drop-downs from the repository, and
' LoadEntityIntoUserInterface selects items by their tags, so the lists must be filled before the
' entity is loaded. WriteEntityFromUserInterface keeps the notification server and recipients only
' while the checkbox is checked.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class WorkspaceSheet
    Inherits EntitySheet(Of Entities.Workspace)

#Region "Constructors"

    Friend Sub New(pWorkspace As Entities.Workspace)
      MyBase.New(Symbol.Workspace, pWorkspace)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "UI"

#Region "General"

#Region "Variables"


    Private ReadOnly Property GeneralPage_NameField() As TextField = New TextField("[@ManagementService.Ui.WorkspaceSheet.GeneralPage.NameField.Title@]")
    ''' <summary>
    ''' Unlike the other fields, this title is the literal "ID" rather than a bracketed key.
    ''' </summary>
    Private ReadOnly Property GeneralPage_IdField() As TextField = New TextField("ID")

#End Region

#End Region

#Region "EMail Notifications"

#Region "Variables"

    Private ReadOnly Property EMailNotificationsPage_SendNotificationEMailsField() As CheckboxField = New CheckboxField("[@ManagementService.Ui.WorkspaceSheet.EMailNotificationsPage.SendNotificationEMailsField.Title@]")
    Private ReadOnly Property EMailNotificationsPage_EMailServerField() As DropDownField = New DropDownField("[@ManagementService.Ui.WorkspaceSheet.EMailNotificationsPage.EMailServerField.Title@]")
    Private ReadOnly Property EMailNotificationsPage_NotificationEMailRecipientsField() As UserContainersField = New UserContainersField("[@ManagementService.Ui.WorkspaceSheet.EMailNotificationsPage.NotificationEMailRecipientsField.Title@]")

#End Region

#End Region

#Region "Additional Settings"

#Region "Variables"

    Private ReadOnly Property AdditionalSettingsPage_DefaultEMailServerField() As DropDownField = New DropDownField("[@ManagementService.Ui.WorkspaceSheet.AdditionalSettingsPage.DefaultEMailServerField.Title@]")
    Private ReadOnly Property AdditionalSettingsPage_QlikSenseStreamFilterField() As TextField = New TextField("[@ManagementService.Ui.WorkspaceSheet.AdditionalSettingsPage.QlikSenseStreamFilterField.Title@]")

#End Region

#End Region

#Region "Methods"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim qPage As Sheet.SheetPage

      '#Page-General
      qPage = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.WorkspaceSheet.GeneralPage.Title@]"))

      With qPage.Components.AddItem(New Group).CastAs(Of Group)().Components
        .Add(GeneralPage_NameField)

        ' The ID is read-only because WriteEntityFromUserInterface never writes the Id back onto
        ' the entity.
        GeneralPage_IdField.IsReadOnly = True
        .Add(GeneralPage_IdField)
      End With

      qPage = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.WorkspaceSheet.EMailNotificationsPage.Title@]"))

      With qPage.Components.AddItem(New Group).CastAs(Of Group)().Components
        .Add(EMailNotificationsPage_SendNotificationEMailsField)
        ' The handler makes the server and recipients fields follow the checkbox, enabling them
        ' when it is checked and disabling them when it is not.
        AddHandler EMailNotificationsPage_SendNotificationEMailsField.CheckedChanged,
          Sub()
            EMailNotificationsPage_EMailServerField.Enabled = EMailNotificationsPage_SendNotificationEMailsField.Checked
            EMailNotificationsPage_NotificationEMailRecipientsField.Enabled = EMailNotificationsPage_SendNotificationEMailsField.Checked
          End Sub
        ' Both dependent fields start disabled, and only the CheckedChanged handler above enables
        ' them.
        EMailNotificationsPage_EMailServerField.Enabled = False
        .Add(EMailNotificationsPage_EMailServerField)
        EMailNotificationsPage_NotificationEMailRecipientsField.Enabled = False
        .Add(EMailNotificationsPage_NotificationEMailRecipientsField)
      End With

      qPage = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.WorkspaceSheet.AdditionalSettingsPage.Title@]"))

      With qPage.Components.AddItem(New Group).CastAs(Of Group)().Components
        .Add(AdditionalSettingsPage_DefaultEMailServerField)
        .Add(AdditionalSettingsPage_QlikSenseStreamFilterField)
      End With

    End Sub

#End Region

#End Region

#Region "Window"

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(400)
    End Function

#End Region

#Region "Overrides"

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      Dim qQueryResult As EntityList(Of Entities.EMailServer)

      ' The list is cleared before it is refilled, so reloading supporting data replaces the
      ' entries instead of duplicating them. Each item carries the Id as its value, the Name as
      ' its text and the server entity as its tag, which SelectItemByTag and GetSelectedTag rely
      ' on.
      With EMailNotificationsPage_EMailServerField.Items
        .Clear()
        qQueryResult = Runtime.RuntimeContext.Repository.QueryEntities(Of Entities.EMailServer)()
        For Each qServer In qQueryResult.OrderBy(Function(qEMailServer) qEMailServer.Name)
          .Add(New DropDownInput.DropDownItem(qServer.Id.ToString(), qServer.Name, qServer))
        Next
      End With

      ' This list has no "none" entry, so after the refill it starts with an initial selection
      ' chosen from the name-sorted servers.
      EMailNotificationsPage_EMailServerField.SelectFirstOrNone()

      With AdditionalSettingsPage_DefaultEMailServerField
        .Items.Clear()
        ' The default server list starts with a "none" entry that has an empty value and a Nothing
        ' tag, so a workspace without a default server can be shown and saved.
        .Items.Add(New DropDownInput.DropDownItem(String.Empty, ServiceRequestContext.LanguageDictionary.Localize("[@Core.Phrase.Selection.None@]"), Nothing))
        ' The repository is queried a second time rather than reusing the first result, and both
        ' lists are ordered by Name.
        qQueryResult = Runtime.RuntimeContext.Repository.QueryEntities(Of Entities.EMailServer)()
        For Each qServer In qQueryResult.Select(Function(qEMailServer) qEMailServer).OrderBy(Function(qEMailServer) qEMailServer.Name)
          .Items.Add(New DropDownInput.DropDownItem(qServer.Id.ToString(), qServer.Name, qServer))
        Next
      End With

    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_NameField.Text = Entity.Name
      GeneralPage_IdField.Text = Entity.Id.ToString()

      'EMail Notifications
      EMailNotificationsPage_SendNotificationEMailsField.Checked = Entity.SendNotificationEMails
      ' A server missing from the list, or Nothing, finds no item with a matching tag.
      EMailNotificationsPage_EMailServerField.SelectItemByTag(Entity.EMailServer)
      ' The recipients collection is handed to the field as an array.
      EMailNotificationsPage_NotificationEMailRecipientsField.UserContainers = Entity.NotificationEMailRecipients.ToArray()

      'Additional Settings
      AdditionalSettingsPage_DefaultEMailServerField.SelectItemByTag(Entity.DefaultEMailServer)
      ' The stream filter is plain text, stored and read back unchanged.
      AdditionalSettingsPage_QlikSenseStreamFilterField.Text = Entity.QlikSenseStreamFilter

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.Name = GeneralPage_NameField.Text

      Entity.SendNotificationEMails = EMailNotificationsPage_SendNotificationEMailsField.Checked
      ' When notifications are off, the server and recipients are cleared. Values left in the
      ' disabled fields are therefore not saved.
      If Entity.SendNotificationEMails Then
        Entity.EMailServer = EMailNotificationsPage_EMailServerField.GetSelectedTag(Of Entities.EMailServer)
        ' ReplaceAll swaps the entity's recipients for the field's current set instead of
        ' appending to them.
        Entity.NotificationEMailRecipients.ReplaceAll(EMailNotificationsPage_NotificationEMailRecipientsField.UserContainers)
      Else
        Entity.EMailServer = Nothing
        Entity.NotificationEMailRecipients.Clear()
      End If

      ' Choosing the leading "none" entry yields a Nothing tag, which clears the default server.
      Entity.DefaultEMailServer = AdditionalSettingsPage_DefaultEMailServerField.GetSelectedTag(Of Entities.EMailServer)
      Entity.QlikSenseStreamFilter = AdditionalSettingsPage_QlikSenseStreamFilterField.Text

    End Sub

#End Region

  End Class

End Namespace
