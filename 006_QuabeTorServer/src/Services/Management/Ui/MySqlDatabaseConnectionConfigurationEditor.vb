' Edits a MySQL connection configuration with the same layout as the SQL Server editor: host,
' optional port, optional credentials, database and a test-connection button. Initialize, called
' from the constructor, adds the controls in display order and ties the enabled state of the port
' field and credentials editor to their checkboxes before calling the base initialization. Values
' move from entity to controls in LoadEntityIntoUserInterface and back in
' WriteEntityFromUserInterface. Clicking the test button builds a MySQL datasource from the
' editor's entity and opens a notification dialog showing either success or the caught exception.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
    Friend Class MySqlDatabaseConnectionConfigurationEditor : Inherits EntityEditor(Of MySqlDatabaseConnectionConfiguration)

        Private ReadOnly Property HostField As New TextField("[@ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.HostField.Title@]")
        Private ReadOnly Property UseCustomPortField As New CheckboxField("[@ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.UseCustomPortField.Title@]")
        ''' <summary>
        ''' Port input is limited to 1 through 32767, the same range as the SQL Server editor.
        ''' </summary>
        Private ReadOnly Property PortField As New NumberField("[@ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.PortField.Title@]", 1, 32767)
        Private ReadOnly Property UseCredentialsField As New CheckboxField("[@ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.UseCredentialsField.Title@]")
        ''' <summary>
        ''' The array has one element set to the default of Credentials.CredentialsType, because new
        ''' value-type arrays start with default values.
        ''' </summary>
        Private ReadOnly Property CredentialsEditor As New CredentialsEditor(New Credentials.CredentialsType(0) {})
        Private ReadOnly Property DatabaseField As New TextField("[@ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.DatabaseField.Title@]")
        Private ReadOnly Property TestConnectionButton As New Button(Symbol.Test, "[@ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.TestConnectionButton.Caption@]", "[@ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.TestConnectionButton.Tooltip@]")

        Friend Sub New()
            Me.Initialize()
        End Sub

        Protected Overrides Sub Initialize()
            Me.VerticalScrollingType = ControlScrollingType.Never
            Me.Width = ComponentLength.FromPercentage(100)

            With Me.ChildComponents()
                .Add(Me.HostField)

                .Add(Me.UseCustomPortField)
                ' Every CheckedChanged copies the checkbox state to the port field's enabled
                ' state; the field starts disabled to match the unchecked box.
                AddHandler Me.UseCustomPortField.CheckedChanged, Sub() Me.PortField.Enabled = Me.UseCustomPortField.Checked
                Me.PortField.Enabled = False
                .Add(Me.PortField)

                .Add(Me.UseCredentialsField)
                ' The credentials editor tracks its checkbox the same way and starts disabled.
                AddHandler Me.UseCredentialsField.CheckedChanged, Sub() Me.CredentialsEditor.Enabled = Me.UseCredentialsField.Checked
                Me.CredentialsEditor.Enabled = False
                .Add(Me.CredentialsEditor)

                .Add(Me.DatabaseField)
                .Add(Me.TestConnectionButton)
            End With

            ' A throw from creating the datasource, the connector or the close call is caught,
            ' reported as an exception notification, and the handler exits. The success dialog is
            ' reached only if nothing throws.
            AddHandler Me.TestConnectionButton.Clicked, Sub(pSender As String)
                                                            Try
                                                                ' GetEntity is called at click time, so the test
                                                                ' uses the configuration it returns at that moment.
                                                                Dim lDatabaseDatasource = New MySqlDatabaseDatasource() With {.ConnectionConfiguration = Me.GetEntity()}
                                                                Dim lDatabaseConnector = lDatabaseDatasource.CreateConnector(Nothing)
                                                                ' The connector is closed immediately and not used
                                                                ' further.
                                                                lDatabaseConnector.CloseConnection()
                                                            Catch ex As Exception
                                                                Page.DisplayNotificationDialog(New NotificationDialog(MySqlDatabaseConnectionConfigurationEditor.CreateExceptionWhenConnectingUiNotification(ex)))
                                                                Exit Sub
                                                            End Try
                                                            Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateConnectionSuccessfulUiNotification()))
                                                        End Sub

            ' The base initialization runs after all children and handlers have been added.
            MyBase.Initialize()
        End Sub

        ''' <summary>
        ''' Credentials are handed to the credentials editor as stored, whether or not
        ''' UseCredentials is set.
        ''' </summary>
        Protected Overrides Sub LoadEntityIntoUserInterface()
            Me.HostField.Text = Me.Entity.Host
            Me.UseCustomPortField.Checked = Me.Entity.UseCustomPort
            Me.PortField.Value = Me.Entity.Port
            Me.UseCredentialsField.Checked = Me.Entity.UseCredentials
            Me.CredentialsEditor.Entity = Me.Entity.Credentials
            Me.DatabaseField.Text = Me.Entity.Database
        End Sub

        Protected Overrides Sub WriteEntityFromUserInterface()
            Me.Entity.Host = Me.HostField.Text
            Me.Entity.UseCustomPort = Me.UseCustomPortField.Checked
            ' The port value is written even when no custom port is chosen. For example,
            ' unchecking the box after typing 5000 stores Port 5000 with UseCustomPort False.
            Me.Entity.Port = Me.PortField.Value
            Me.Entity.UseCredentials = Me.UseCredentialsField.Checked
            ' Only a checked box takes credentials from the editor; an unchecked one stores
            ' Nothing and discards whatever the editor holds.
            If Me.Entity.UseCredentials = True Then
                Me.Entity.Credentials = Me.CredentialsEditor.GetEntity()
            Else
                Me.Entity.Credentials = Nothing
            End If
            Me.Entity.Database = Me.DatabaseField.Text
        End Sub

        ''' <summary>
        ''' Uses no instance state, so it is Shared; it shows the exception's message together with
        ''' the stack trace returned by NotificationSupporter.
        ''' </summary>
        Private Shared Function CreateExceptionWhenConnectingUiNotification(ByVal pException As Exception) As Notification
            Return New Notification(Notification.NotificationType.Exception,
                             "ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.Notification.ExceptionWhenConnecting",
                             {},
                             pException.Message,
                             NotificationSupporter.GetStackTrace(pException))
        End Function

        ''' <summary>
        ''' Both text arguments are empty strings, so the notification carries only its type and
        ''' key.
        ''' </summary>
        Private Function CreateConnectionSuccessfulUiNotification() As Notification
            Return New Notification(Notification.NotificationType.Information,
                             "ManagementService.Ui.MySqlDatabaseConnectionConfigurationEditor.Notification.ConnectionSuccessful",
                             {},
                             String.Empty,
                             String.Empty)
        End Function

    End Class
End Namespace
