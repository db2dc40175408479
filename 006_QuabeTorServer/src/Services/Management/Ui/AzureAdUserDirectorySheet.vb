' Edits an Azure AD user directory. A General page holds the name, tenant, client id, an obscured
' client secret, the callback folder and an optional custom callback URL, and a second page holds
' an editor for user group queries. LoadEntityIntoUserInterface and WriteEntityFromUserInterface
' copy values between these fields and the entity without calling their base versions. The test
' button passes a new directory object through the WriteEntityFromUserInterface overload, calls
' TestConnection on it and shows a success or failure notification dialog.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class AzureAdUserDirectorySheet : Inherits EntitySheet(Of QuabeTor.Server.Persistency.Entities.AzureAdUserDirectory)

#Region "Components"
    Private ReadOnly _GeneralPage_NameField As New TextField("[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.NameField.Title@]")
    Private ReadOnly Property GeneralPage_NameField As TextField
      Get
        Return Me._GeneralPage_NameField
      End Get
    End Property

    Private ReadOnly _GeneralPage_TenantIdField As New TextField("[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.TenantIdField.Title@]")
    Private ReadOnly Property GeneralPage_TenantIdField As TextField
      Get
        Return Me._GeneralPage_TenantIdField
      End Get
    End Property

    Private ReadOnly _GeneralPage_ClientIdField As New TextField("[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.ClientIdField.Title@]")
    Private ReadOnly Property GeneralPage_ClientIdField As TextField
      Get
        Return Me._GeneralPage_ClientIdField
      End Get
    End Property

    ''' <summary>
    ''' Obscured in InitializeUi; it shows the secret's PlainText on load, and that text is turned
    ''' back into an EncryptedString on write.
    ''' </summary>
    Private ReadOnly _GeneralPage_ClientSecretField As New TextField("[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.ClientSecretField.Title@]")
    Private ReadOnly Property GeneralPage_ClientSecretField As TextField
      Get
        Return Me._GeneralPage_ClientSecretField
      End Get
    End Property

    Private ReadOnly _GeneralPage_CallbackFolderField As New TextField("[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.CallbackUrlFolderField.Title@]")
    Private ReadOnly Property GeneralPage_CallbackFolderField As TextField
      Get
        Return Me._GeneralPage_CallbackFolderField
      End Get
    End Property

    ''' <summary>
    ''' Its CheckedChanged handler decides whether the custom callback URL field can be edited.
    ''' </summary>
    Private ReadOnly _GeneralPage_HasCustomCallbackUrlField As New CheckboxField("[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.HasCustomCallbackUrlField.Title@]")
    Private ReadOnly Property GeneralPage_HasCustomCallbackUrlField As CheckboxField
      Get
        Return Me._GeneralPage_HasCustomCallbackUrlField
      End Get
    End Property

    Private ReadOnly _GeneralPage_CustomCallbackUrlField As New TextField("[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.CustomCallbackUrlField.Title@]")
    Private ReadOnly Property GeneralPage_CustomCallbackUrlField As TextField
      Get
        Return Me._GeneralPage_CustomCallbackUrlField
      End Get
    End Property

    Private ReadOnly _GeneralPage_TestConnectionButton As New Button(Symbol.Test, "[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.TestConnectionButton.Caption@]", "[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.TestConnectionButton.Tooltip@]")
    Private ReadOnly Property GeneralPage_TestConnectionButton As Button
      Get
        Return Me._GeneralPage_TestConnectionButton
      End Get
    End Property

    ''' <summary>
    ''' On load it receives the entity's UserGroupQueries collection, and it fills the whole second
    ''' page on its own.
    ''' </summary>
    Private ReadOnly _UserGroupQueriesPage_UserGroupQueriesEditor As New UserDirectoryUserGroupQueriesEditor()
    Private ReadOnly Property UserGroupQueriesPage_UserGroupQueriesEditor As UserDirectoryUserGroupQueriesEditor
      Get
        Return Me._UserGroupQueriesPage_UserGroupQueriesEditor
      End Get
    End Property
#End Region

#Region "Construction"
    Friend Sub New(pAzureAdUserDirectory As QuabeTor.Server.Persistency.Entities.AzureAdUserDirectory)
      MyBase.New(Symbol.UserDirectory, pAzureAdUserDirectory)

      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "Ui"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.AzureAdUserDirectorySheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group).Components
        .Add(Me.GeneralPage_NameField)
        .Add(Me.GeneralPage_TenantIdField)
        .Add(Me.GeneralPage_ClientIdField)
        Me.GeneralPage_ClientSecretField.ObscureText = True
        .Add(Me.GeneralPage_ClientSecretField)
        .Add(Me.GeneralPage_CallbackFolderField)
        .Add(Me.GeneralPage_HasCustomCallbackUrlField)
        ' Mirrors the checkbox state into the Enabled flag of the custom URL field each time the
        ' state changes.
        AddHandler Me.GeneralPage_HasCustomCallbackUrlField.CheckedChanged, Sub()
                                                                              Me.GeneralPage_CustomCallbackUrlField.Enabled = Me.GeneralPage_HasCustomCallbackUrlField.Checked
                                                                            End Sub
        ' Starts disabled, and only the CheckedChanged handler changes Enabled afterwards. Whether
        ' a loaded entity with HasCustomCallbackUrl set shows the field enabled therefore depends
        ' on that event firing when Checked is assigned in LoadEntityIntoUserInterface.
        Me.GeneralPage_CustomCallbackUrlField.Enabled = False
        .Add(Me.GeneralPage_CustomCallbackUrlField)
        ' An empty block of 100% width and height sits between the fields and the test button.
        .Add(New Block(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100)))
        .Add(Me.GeneralPage_TestConnectionButton)
        ' Wired to a private handler rather than a lambda, because the handler also builds
        ' notifications through the helper functions below.
        AddHandler Me.GeneralPage_TestConnectionButton.Clicked, AddressOf Me.GeneralPage_TestConnectionButton_Clicked
      End With

      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.AzureAdUserDirectorySheet.UserGroupQueriesPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group).Components
        ' The editor is stretched to the full size of the group, so the queries page holds nothing
        ' else.
        With Me.UserGroupQueriesPage_UserGroupQueriesEditor
          .Width = ComponentLength.FromPercentage(100)
          .Height = ComponentLength.FromPercentage(100)
        End With
        .Add(Me.UserGroupQueriesPage_UserGroupQueriesEditor)
      End With
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(550)
    End Function


    ''' <summary>
    ''' Copies each entity value into its field, and the client secret arrives decrypted as
    ''' PlainText so the obscured field can edit it.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.GeneralPage_NameField.Text = Me.Entity.Name
      Me.GeneralPage_TenantIdField.Text = Me.Entity.TenantId
      Me.GeneralPage_ClientIdField.Text = Me.Entity.ClientId
      Me.GeneralPage_ClientSecretField.Text = Me.Entity.ClientSecret.PlainText
      Me.GeneralPage_CallbackFolderField.Text = Me.Entity.CallbackUrlFolder
      Me.GeneralPage_HasCustomCallbackUrlField.Checked = Me.Entity.HasCustomCallbackUrl
      Me.GeneralPage_CustomCallbackUrlField.Text = Me.Entity.CustomCallbackUrl
      Me.UserGroupQueriesPage_UserGroupQueriesEditor.Queries = Me.Entity.UserGroupQueries
    End Sub

    ''' <summary>
    ''' Writes the General page fields back, building a fresh EncryptedString from whatever the
    ''' secret field holds; the query editor's collection is not touched here.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()
      Me.Entity.Name = Me.GeneralPage_NameField.Text
      Me.Entity.TenantId = Me.GeneralPage_TenantIdField.Text
      Me.Entity.ClientId = Me.GeneralPage_ClientIdField.Text
      Me.Entity.ClientSecret = Server.Data.EncryptedString.FromPlainText(Me.GeneralPage_ClientSecretField.Text)
      Me.Entity.CallbackUrlFolder = Me.GeneralPage_CallbackFolderField.Text
      Me.Entity.HasCustomCallbackUrl = Me.GeneralPage_HasCustomCallbackUrlField.Checked
      Me.Entity.CustomCallbackUrl = Me.GeneralPage_CustomCallbackUrlField.Text
    End Sub
#End Region

    ''' <summary>
    ''' Builds an Exception-type notification whose details are the exception's message and the
    ''' stack trace from NotificationSupporter. The localization key takes no parameters, hence the
    ''' empty LocalizableString array.
    ''' </summary>
    Private Function CreateAzureAdConnectionFailedUiNotification(pException As Exception) As Server.Data.Notification
      Return New Server.Data.Notification(Server.Data.Notification.NotificationType.Exception,
                                          "ManagementService.Ui.AzureAdUserDirectorySheet.Notification.AzureAdConnectionFailed",
                                          New Server.Localization.LocalizableString() {},
                                          pException.Message,
                                          Server.Data.NotificationSupporter.GetStackTrace(pException))
    End Function

    ''' <summary>
    ''' The success counterpart uses the Information type, and both its message and stack-trace
    ''' texts are empty.
    ''' </summary>
    Private Function CreateAzureAdConnectionSuccessfulUiNotificatoin() As Server.Data.Notification
      Return New Server.Data.Notification(Server.Data.Notification.NotificationType.Information,
                                          "ManagementService.Ui.AzureAdUserDirectorySheet.Notification.AzureAdConnectionSuccessful",
                                          New Server.Localization.LocalizableString() {},
                                          String.Empty,
                                          String.Empty)
    End Function


    ''' <summary>
    ''' Tests the values currently in the fields, so unsaved edits can be checked. A new directory
    ''' object goes through the WriteEntityFromUserInterface overload and is then tested, which
    ''' means Me.Entity is never the object tested. TestConnection receives lException, and that
    ''' exception is what the failure notification reports.
    ''' </summary>
    Private Sub GeneralPage_TestConnectionButton_Clicked(pSender As String)
      Dim lException As Exception = Nothing
      Dim lAzureAdDirectory As New Persistency.Entities.AzureAdUserDirectory()

      Me.WriteEntityFromUserInterface(lAzureAdDirectory)
      If lAzureAdDirectory.TestConnection(lException) Then
        Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateAzureAdConnectionSuccessfulUiNotificatoin()))
      Else
        Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateAzureAdConnectionFailedUiNotification(lException)))
      End If
    End Sub

  End Class

End Namespace
