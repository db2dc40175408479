' Edits an Active Directory user directory. A general page holds the name, the type and the
' connection settings, and a second page hosts a user/group-queries editor. The type dropdown and
' the credentials checkbox both re-run UpdateUserInterface, which enables or disables the
' connection fields to match. The test button copies the current field values into a fresh entity
' rather than the edited one, calls its TestConnection and reports the outcome in a notification
' dialog. Credentials are kept only while the checkbox is ticked; otherwise writing clears them.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Localization


Namespace Services.Management.Ui
  Friend Class ActiveDirectoryUserDirectorySheet
    Inherits EntitySheet(Of ActiveDirectoryUserDirectory)


#Region "Construction"

    Friend Sub New(pActiveDirectoryUserDirectory As ActiveDirectoryUserDirectory)
      MyBase.New(Symbol.UserDirectory, pActiveDirectoryUserDirectory)


      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region


#Region "UI"

#Region "Components"

#Region "Page: General"


    Private ReadOnly Property GeneralPage_GeneralDataGroup_NameField As New TextField("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.GeneralDataGroup.NameField.Title@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_TypeField As New DropDownField("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.GeneralDataGroup.TypeField.Title@]")

    Private ReadOnly Property GeneralPage_ConnectionGroup_HostField As New TextField("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.ConnectionGroup.HostField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_PortField As New NumberField("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.ConnectionGroup.PortField.Title@]", 1, 32000)
    Private ReadOnly Property GeneralPage_ConnectionGroup_ContainerField As New TextField("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.ConnectionGroup.ContainerField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_UseCredentialsField As New CheckboxField("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.ConnectionGroup.UseCredentialsField.Title@]")

    ''' <summary>
    ''' The credentials editor is given only the Custom and Windows credential types to offer.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ConnectionGroup_CredentialsEditor As New CredentialsEditor({Credentials.CredentialsType.Custom,
                                                                                                      Credentials.CredentialsType.Windows})
    Private ReadOnly Property GeneralPage_ConnectionGroup_TestConnectionButton As New Button(Symbol.Test,
                                                                                             "[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.ConnectionGroup.TestConnectionButton.Caption@]",
                                                                                             "[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.ConnectionGroup.TestConnectionButton.Tooltip@]")


#End Region

#Region "Page - User/Group-Queries"

    Private ReadOnly Property UserGroupQueriesPage_UserGroupQueriesEditor As New UserDirectoryUserGroupQueriesEditor

#End Region

#End Region


    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.Title@]")).Components
        With .AddItem(New Group("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.GeneralDataGroup.Title@]")).CastAs(Of Group)
          ' Only the general-data group gets a fixed height of 135; the connection group keeps its
          ' default height.
          .Height = ComponentLength.FromAbsolute(135)

          With .Components
            .Add(GeneralPage_GeneralDataGroup_NameField)
            .Add(GeneralPage_GeneralDataGroup_TypeField)
            ' Changing the type re-runs UpdateUserInterface, so the connection fields follow the
            ' Machine or Domain choice at once.
            AddHandler GeneralPage_GeneralDataGroup_TypeField.SelectionChanged, AddressOf GeneralPage_GeneralDataGroup_TypeField_SelectionChanged
          End With
        End With

        With .AddItem(New Group("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.GeneralPage.ConnectionGroup.Title@]")).CastAs(Of Group).Components
          .Add(GeneralPage_ConnectionGroup_HostField)
          .Add(GeneralPage_ConnectionGroup_PortField)
          .Add(GeneralPage_ConnectionGroup_ContainerField)
          .Add(GeneralPage_ConnectionGroup_UseCredentialsField)
          ' Ticking or unticking the box re-runs UpdateUserInterface, which enables the
          ' credentials editor only while the box is checked.
          AddHandler GeneralPage_ConnectionGroup_UseCredentialsField.CheckedChanged, AddressOf GeneralPage_ConnectionGroup_UseCredentialsField_CheckedChanged
          .Add(GeneralPage_ConnectionGroup_CredentialsEditor)
          .Add(GeneralPage_ConnectionGroup_TestConnectionButton)
          AddHandler GeneralPage_ConnectionGroup_TestConnectionButton.Clicked, AddressOf GeneralPage_ConnectionGroup_TestConnectionButton_Clicked
        End With
      End With


      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ActiveDirectoryUserDirectorySheet.UserGroupQueriesPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        With UserGroupQueriesPage_UserGroupQueriesEditor
          ' Sizing the editor at 100% in both directions makes it fill its group, so the queries
          ' list takes the whole page.
          .Width = ComponentLength.FromPercentage(100)
          .Height = ComponentLength.FromPercentage(100)
        End With

        .Add(UserGroupQueriesPage_UserGroupQueriesEditor)
      End With
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(615)
    End Function

#End Region

#Region "Control"

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()


      ' The type dropdown is filled with the ActiveDirectoryType enum values.
      ' SelectItemByTag(Entity.Type) can only match once these items exist.
      GeneralPage_GeneralDataGroup_TypeField.PopulateEnumValues(Of ActiveDirectoryUserDirectory.ActiveDirectoryType)()
    End Sub

    ''' <summary>
    ''' Unlike the action sheets, this override does not call the base method first. The credentials
    ''' editor receives Entity.Credentials even when UseCredentials is false, so any stored
    ''' credentials stay visible.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_GeneralDataGroup_NameField.Text = Entity.Name
      GeneralPage_GeneralDataGroup_TypeField.SelectItemByTag(Entity.Type)
      GeneralPage_ConnectionGroup_HostField.Text = Entity.Host
      GeneralPage_ConnectionGroup_PortField.Value = Entity.Port
      GeneralPage_ConnectionGroup_ContainerField.Text = Entity.Container
      GeneralPage_ConnectionGroup_UseCredentialsField.Checked = Entity.UseCredentials
      GeneralPage_ConnectionGroup_CredentialsEditor.Entity = Entity.Credentials

      UserGroupQueriesPage_UserGroupQueriesEditor.Queries = Entity.UserGroupQueries
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.Name = GeneralPage_GeneralDataGroup_NameField.Text
      ' With no type selected, Machine is the fallback, the same default UpdateUserInterface uses.
      Entity.Type = GeneralPage_GeneralDataGroup_TypeField.GetSelectedTag(Of ActiveDirectoryUserDirectory.ActiveDirectoryType)(ActiveDirectoryUserDirectory.ActiveDirectoryType.Machine)
      Entity.Host = GeneralPage_ConnectionGroup_HostField.Text
      Entity.Port = GeneralPage_ConnectionGroup_PortField.Value
      Entity.Container = GeneralPage_ConnectionGroup_ContainerField.Text
      Entity.UseCredentials = GeneralPage_ConnectionGroup_UseCredentialsField.Checked
      ' Unticking the box discards stored credentials on write. Example: a Domain directory with
      ' credentials is switched to Machine; UpdateUserInterface clears the checkbox, so this line
      ' sets Credentials to Nothing.
      If Entity.UseCredentials Then Entity.Credentials = GeneralPage_ConnectionGroup_CredentialsEditor.GetEntity Else Entity.Credentials = Nothing
    End Sub

    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()

      ' For Machine, host, port and container are disabled and UseCredentials is forced off. For
      ' Domain, they are re-enabled, but the checkbox keeps whatever state the user left. Any
      ' other enum value leaves the enabled states as they were.
      Select Case GeneralPage_GeneralDataGroup_TypeField.GetSelectedTag(Of ActiveDirectoryUserDirectory.ActiveDirectoryType)(ActiveDirectoryUserDirectory.ActiveDirectoryType.Machine)
        Case ActiveDirectoryUserDirectory.ActiveDirectoryType.Machine
          GeneralPage_ConnectionGroup_HostField.Enabled = False
          GeneralPage_ConnectionGroup_PortField.Enabled = False
          GeneralPage_ConnectionGroup_ContainerField.Enabled = False
          GeneralPage_ConnectionGroup_UseCredentialsField.Checked = False
          GeneralPage_ConnectionGroup_UseCredentialsField.Enabled = False
        Case ActiveDirectoryUserDirectory.ActiveDirectoryType.Domain
          GeneralPage_ConnectionGroup_HostField.Enabled = True
          GeneralPage_ConnectionGroup_PortField.Enabled = True
          GeneralPage_ConnectionGroup_ContainerField.Enabled = True
          GeneralPage_ConnectionGroup_UseCredentialsField.Enabled = True
      End Select

      ' This runs after the Select, so the forced uncheck in the Machine branch also disables the
      ' credentials editor in the same pass.
      GeneralPage_ConnectionGroup_CredentialsEditor.Enabled = GeneralPage_ConnectionGroup_UseCredentialsField.Checked
    End Sub

#Region "Notification"

    ''' <summary>
    ''' Builds an exception notification from a localization key with no parameters, carrying the
    ''' exception's message and the stack trace from NotificationSupporter.
    ''' </summary>
    Private Function CreateActiveDirectoryConnectionFailedUiNotification(pException As Exception) As Notification
      Return New Notification(Notification.NotificationType.Exception,
                              "ManagementService.Ui.ActiveDirectoryUserDirectorySheet.Notification.ActiveDirectoryConnectionFailed",
                              New LocalizableString() {},
                              pException.Message,
                              NotificationSupporter.GetStackTrace(pException))
    End Function

    ''' <summary>
    ''' The success notification carries only its key, with empty message and detail strings.
    ''' </summary>
    Private Function CreateActiveDirectoryConnectionSuccessfulUiNotification() As Notification
      Return New Notification(Notification.NotificationType.Information,
                              "ManagementService.Ui.ActiveDirectoryUserDirectorySheet.Notification.ActiveDirectoryConnectionSuccessful",
                              New LocalizableString() {},
                              String.Empty,
                              String.Empty)
    End Function

#End Region

#Region "Handler"

    Private Sub GeneralPage_GeneralDataGroup_TypeField_SelectionChanged()
      UpdateUserInterface()
    End Sub

    Private Sub GeneralPage_ConnectionGroup_UseCredentialsField_CheckedChanged()
      UpdateUserInterface()
    End Sub

    Private Sub GeneralPage_ConnectionGroup_TestConnectionButton_Clicked(pSender As String)
      Dim lException As Exception = Nothing
      ' Writing into this separate instance means the test runs against what is currently typed
      ' without changing the sheet's own Entity.
      Dim lActiveDirectoryUserDirectory As New ActiveDirectoryUserDirectory


      WriteEntityFromUserInterface(lActiveDirectoryUserDirectory)


      ' TestConnection reports failure through its return value and fills lException. That
      ' exception is then handed to the failure notification, which reads its Message.
      If lActiveDirectoryUserDirectory.TestConnection(lException) Then
        Page.DisplayNotificationDialog(New NotificationDialog(CreateActiveDirectoryConnectionSuccessfulUiNotification))
      Else
        Page.DisplayNotificationDialog(New NotificationDialog(CreateActiveDirectoryConnectionFailedUiNotification(lException)))
      End If
    End Sub

#End Region

#End Region

  End Class
End Namespace
