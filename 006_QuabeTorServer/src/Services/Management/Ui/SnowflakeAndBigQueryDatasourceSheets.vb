Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  ''' <summary>
  ''' Embedded editor for a Snowflake connection. Username/password sign-in uses the shared
  ''' credentials editor, while key-pair sign-in uses its own username, private key and key password
  ''' fields. Only one set is visible at a time, but both sets stay on the entity.
  ''' </summary>
  Friend Class SnowflakeDatabaseConnectionConfigurationEditor
    Inherits EntityEditor(Of SnowflakeDatabaseConnectionConfiguration)

    Private ReadOnly _AccountIdentifierField As TextField = New TextField("[@ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.AccountIdentifierField.Title@]")

    Private ReadOnly Property AccountIdentifierField As TextField
      Get
        Return _AccountIdentifierField
      End Get
    End Property

    Private ReadOnly _RoleField As TextField = New TextField("[@ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.RoleField.Title@]")

    Private ReadOnly Property RoleField As TextField
      Get
        Return _RoleField
      End Get
    End Property

    Private ReadOnly _DatabaseField As TextField = New TextField("[@ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.DatabaseField.Title@]")

    Private ReadOnly Property DatabaseField As TextField
      Get
        Return _DatabaseField
      End Get
    End Property

    Private ReadOnly _SchemaField As TextField = New TextField("[@ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.SchemaField.Title@]")

    Private ReadOnly Property SchemaField As TextField
      Get
        Return _SchemaField
      End Get
    End Property

    Private ReadOnly _WarehouseField As TextField = New TextField("[@ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.WarehouseField.Title@]")

    Private ReadOnly Property WarehouseField As TextField
      Get
        Return _WarehouseField
      End Get
    End Property

    Private ReadOnly _AuthenticationTypeField As DropDownField = New DropDownField("[@ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.AuthenticationTypeField.Title@]")

    Private ReadOnly Property AuthenticationTypeField As DropDownField
      Get
        Return _AuthenticationTypeField
      End Get
    End Property

    Private ReadOnly _UsernameField As TextField = New TextField("[@Core.Entity.SnowflakeDatabaseConnectionConfiguration.Property.Username@]")

    Private ReadOnly Property UsernameField As TextField
      Get
        Return _UsernameField
      End Get
    End Property

    Private ReadOnly _PrivateKeyField As TextField = New TextField("[@Core.Entity.SnowflakeDatabaseConnectionConfiguration.Property.PrivateKey@]")

    Private ReadOnly Property PrivateKeyField As TextField
      Get
        Return _PrivateKeyField
      End Get
    End Property

    Private ReadOnly _PrivateKeyPasswordField As TextField = New TextField("[@Core.Entity.SnowflakeDatabaseConnectionConfiguration.Property.PrivateKeyPassword@]")

    Private ReadOnly Property PrivateKeyPasswordField As TextField
      Get
        Return _PrivateKeyPasswordField
      End Get
    End Property

    ''' <summary>
    ''' In VB the (0) is the upper bound, so this is a one-element array holding the enum's default
    ''' value, not an empty array.
    ''' </summary>
    Private ReadOnly _CredentialsEditor As CredentialsEditor = New CredentialsEditor(New Credentials.CredentialsType(0) {})

    Private ReadOnly Property CredentialsEditor As CredentialsEditor
      Get
        Return _CredentialsEditor
      End Get
    End Property

    Private ReadOnly _TestConnectionButton As Button = New Button(Symbol.Test, "[@ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.TestConnectionButton.Caption@]", "[@ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.TestConnectionButton.Tooltip@]")

    Private ReadOnly Property TestConnectionButton As Button
      Get
        Return _TestConnectionButton
      End Get
    End Property

    Friend Sub New()

      ' VB runs field initializers after the implicit base constructor call and before this line,
      ' so every field Initialize uses already exists.
      Initialize()

    End Sub

    Protected Overrides Sub Initialize()

      Me.VerticalScrollingType = ControlScrollingType.Never
      Me.Width = ComponentLength.FromPercentage(100)

      With ChildComponents

        .Add(AuthenticationTypeField)

        ' With nothing selected this falls back to UsernamePassword, the same default
        ' WriteEntityFromUserInterface uses, so the visible fields match what is saved. A new
        ' AuthenticationType needs its own Case, or visibility stays as the previous selection
        ' left it.
        AddHandler AuthenticationTypeField.SelectionChanged, Sub()

                                                               Select Case AuthenticationTypeField.GetSelectedTag(Of SnowflakeDatabaseConnectionConfiguration.AuthenticationType)(SnowflakeDatabaseConnectionConfiguration.AuthenticationType.UsernamePassword)

                                                                 Case SnowflakeDatabaseConnectionConfiguration.AuthenticationType.UsernamePassword

                                                                   PrivateKeyField.Visible = False
                                                                   PrivateKeyPasswordField.Visible = False
                                                                   CredentialsEditor.Visible = True
                                                                   UsernameField.Visible = False

                                                                 Case SnowflakeDatabaseConnectionConfiguration.AuthenticationType.KeyPair

                                                                   PrivateKeyField.Visible = True
                                                                   PrivateKeyPasswordField.Visible = True
                                                                   CredentialsEditor.Visible = False
                                                                   UsernameField.Visible = True

                                                               End Select

                                                             End Sub

        .Add(CredentialsEditor)
        .Add(UsernameField)

        ' Private key field
        PrivateKeyField.Multiline = True
        ' The key text spans several lines, so the field is multiline with a fixed absolute height
        ' of 200.
        PrivateKeyField.Height = ComponentLength.FromAbsolute(200)
        .Add(PrivateKeyField)

        ' The password for the private key.
        PrivateKeyPasswordField.ObscureText = True
        .Add(PrivateKeyPasswordField)

        .Add(AccountIdentifierField)
        .Add(DatabaseField)
        .Add(SchemaField)
        .Add(WarehouseField)
        .Add(RoleField)
        .Add(TestConnectionButton)

      End With

      ' Handler to test the connection and provide feedback.
      AddHandler TestConnectionButton.Clicked, Sub(pSender As String)

                                                 ' This tests what is currently typed, not what was
                                                 ' saved. GetEntity builds the configuration from the
                                                 ' fields and wraps it in a throwaway datasource. The
                                                 ' connector is opened only to prove sign-in works
                                                 ' and is closed at once.
                                                 Try

                                                   Dim lSnowflakeDatasource As SnowflakeDatabaseDatasource = New SnowflakeDatabaseDatasource With {
                                                     .ConnectionConfiguration = GetEntity()
                                                   }

                                                   Dim lDataSourceConnector As Connectors.DatasourceConnector = lSnowflakeDatasource.CreateConnector(Nothing)

                                                   ' A failure while closing lands in the same Catch
                                                   ' and is reported as a connection failure.
                                                   lDataSourceConnector.CloseConnection()

                                                 Catch pException As Exception

                                                   Me.Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingUiNotification(pException)))

                                                   ' Return skips the success dialog below, so each
                                                   ' click shows exactly one dialog.
                                                   Return

                                                 End Try

                                                 ' Display a notification that the test connection was successful.
                                                 Me.Page.DisplayNotificationDialog(New NotificationDialog(CreateConnectionSuccessfulUiNotification()))

                                               End Sub

      MyBase.Initialize()

    End Sub

    Protected Overrides Sub LoadSupportingData()

      ' Only these two modes are offered, and each needs a branch in the SelectionChanged handler.
      AuthenticationTypeField.PopulateSelectedEnumValues({SnowflakeDatabaseConnectionConfiguration.AuthenticationType.UsernamePassword, SnowflakeDatabaseConnectionConfiguration.AuthenticationType.KeyPair})

    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()

      AuthenticationTypeField.SelectItemByTag(Me.Entity.AutheticationMethod)
      AccountIdentifierField.Text = Me.Entity.AccountIdentifier
      RoleField.Text = Me.Entity.Role
      DatabaseField.Text = Me.Entity.Database
      SchemaField.Text = Me.Entity.Schema
      WarehouseField.Text = Me.Entity.Warehouse
      CredentialsEditor.Entity = Me.Entity.Credentials
      UsernameField.Text = Me.Entity.Username
      ' Secrets are decrypted to plain text for editing; only the key password field obscures its
      ' text.
      PrivateKeyField.Text = Me.Entity.PrivateKey.PlainText
      PrivateKeyPasswordField.Text = Me.Entity.PrivateKeyPassword.PlainText

    End Sub

    ''' <summary>
    ''' Every field is written whatever the sign-in mode, so values in hidden fields are saved too.
    ''' Switching mode does not clear the other mode's secrets.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()

      Entity.AutheticationMethod = AuthenticationTypeField.GetSelectedTag(Of SnowflakeDatabaseConnectionConfiguration.AuthenticationType)(SnowflakeDatabaseConnectionConfiguration.AuthenticationType.UsernamePassword)
      Entity.AccountIdentifier = AccountIdentifierField.Text
      Entity.Role = RoleField.Text
      Entity.Database = DatabaseField.Text
      Entity.Schema = SchemaField.Text
      Entity.Warehouse = WarehouseField.Text
      Entity.Credentials = CredentialsEditor.GetEntity()
      Entity.Username = UsernameField.Text
      ' The text is re-encrypted on every save, whether or not it changed.
      Entity.PrivateKey = EncryptedString.FromPlainText(PrivateKeyField.Text)
      Entity.PrivateKeyPassword = EncryptedString.FromPlainText(PrivateKeyPasswordField.Text)

    End Sub

    ''' <summary>
    ''' The dialog carries the exception message and stack trace; the message key takes no
    ''' arguments.
    ''' </summary>
    Private Shared Function CreateExceptionWhenConnectingUiNotification(pException As Exception) As Notification

      Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.Notification.ExceptionWhenConnecting", New LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))

    End Function

    Private Function CreateConnectionSuccessfulUiNotification() As Notification

      Return New Notification(Notification.NotificationType.Information, "ManagementService.Ui.SnowflakeDatabaseConnectionConfigurationEditor.Notification.ConnectionSuccessful", New LocalizableString() {}, String.Empty, String.Empty)

    End Function

  End Class

  ''' <summary>
  ''' Datasource sheet for BigQuery that adds a multiline field for the JSON key to the General
  ''' page.
  ''' </summary>
  Friend Class BigQueryDatasourceSheet
    Inherits DatasourceSheet(Of BigQueryDatasource)

    Private ReadOnly _GeneralPage_AuthenticationJsonField As TextField = New TextField("Authentication JSON")

    Private ReadOnly Property GeneralPage_AuthenticationJsonField As TextField
      Get
        Return _GeneralPage_AuthenticationJsonField
      End Get
    End Property

    Friend Sub New(pDatasource As BigQueryDatasource)

      MyBase.New(pDatasource)

      Initialize()

    End Sub

    Friend Sub New()

      Me.New(Nothing)

    End Sub

    Protected Overrides Sub InitializeUi()

      MyBase.InitializeUi()

      ' This relies on MyBase.InitializeUi having built at least one page whose last component is
      ' a Group, so it must stay after that call.
      With Me.Pages.First.Components.Last.CastAs(Of Group).Components

        With GeneralPage_AuthenticationJsonField
          .Multiline = True
          .Height = ComponentLength.FromPercentage(100)
        End With
        .Add(GeneralPage_AuthenticationJsonField)

      End With

    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength

      Return ComponentLength.FromAbsolute(700)

    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength

      Return ComponentLength.FromAbsolute(505)

    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()

      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_AuthenticationJsonField.Text = Entity.AuthenticationJson.PlainText

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()

      MyBase.WriteEntityFromUserInterface()

      ' The text is stored encrypted and re-encrypted on every save, changed or not.
      Entity.AuthenticationJson = EncryptedString.FromPlainText(GeneralPage_AuthenticationJsonField.Text)

    End Sub

  End Class

  Friend Class SnowflakeDatabaseDatasourceSheet
    Inherits DatasourceSheet(Of SnowflakeDatabaseDatasource)

    ''' <summary>
    ''' This is set by a field initializer, which VB runs after MyBase.New returns, so the editor
    ''' exists before Initialize in the constructor reaches InitializeUi.
    ''' </summary>
    Private ReadOnly _GeneralPage_ConnectionConfigurationEditor As SnowflakeDatabaseConnectionConfigurationEditor = New SnowflakeDatabaseConnectionConfigurationEditor

    Private ReadOnly Property GeneralPage_ConnectionConfigurationEditor As SnowflakeDatabaseConnectionConfigurationEditor
      Get
        Return _GeneralPage_ConnectionConfigurationEditor
      End Get
    End Property

    Friend Sub New(pDatasource As SnowflakeDatabaseDatasource)

      MyBase.New(pDatasource)
      Initialize()

    End Sub

    Friend Sub New()

      Me.New(Nothing)

    End Sub

    Protected Overrides Sub InitializeUi()

      MyBase.InitializeUi()

      With Me.Pages.First.Components.Last.CastAs(Of Group).Components

        .Add(GeneralPage_ConnectionConfigurationEditor)

      End With

    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength

      Return ComponentLength.FromAbsolute(700)

    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength

      ' The embedded editor stacks eleven components, including the key field of height 200; the
      ' BigQuery sheet needs only 505.
      Return ComponentLength.FromAbsolute(745)

    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()

      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_ConnectionConfigurationEditor.SetEntity(Entity.ConnectionConfiguration)

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()

      MyBase.WriteEntityFromUserInterface()

      Entity.ConnectionConfiguration = GeneralPage_ConnectionConfigurationEditor.GetEntity()

    End Sub

  End Class

End Namespace
