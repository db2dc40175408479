' Edits a Microsoft SQL Server connection configuration through a form with a host, an optional
' port, optional credentials and a database field, plus a button that tries a live connection. The
' constructor runs Initialize, which builds the child controls in display order and wires each
' checkbox so that its port field or credentials editor is enabled only while the box is checked,
' then hands over to the base initialization. LoadEntityIntoUserInterface copies entity values
' into the controls, and WriteEntityFromUserInterface copies them back. The test button hands the
' editor's entity to a SQL Server datasource and shows either a success notification or the caught
' exception.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
    Friend Class MicrosoftSqlServerDatabaseConnectionConfigurationEditor : Inherits EntityEditor(Of MicrosoftSqlServerDatabaseConnectionConfiguration)

        Private ReadOnly Property HostField As New TextField("[@ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.HostField.Title@]")
        Private ReadOnly Property UseCustomPortField As New CheckboxField("[@ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.UseCustomPortField.Title@]")
        ''' <summary>
        ''' Port input is limited to 1 through 32767, the largest port the stored Int16 holds.
        ''' </summary>
        Private ReadOnly Property PortField As New NumberField("[@ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.PortField.Title@]", 1, 32767)
        Private ReadOnly Property UseCredentialsField As New CheckboxField("[@ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.UseCredentialsField.Title@]")
        ''' <summary>
        ''' Receives a one-element array whose only entry is the default value of
        ''' Credentials.CredentialsType, since a newly created value-type array holds defaults.
        ''' </summary>
        Private ReadOnly Property CredentialsEditor As New CredentialsEditor(New Credentials.CredentialsType(0) {})
        Private ReadOnly Property DatabaseField As New TextField("[@ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.DatabaseField.Title@]")
        Private ReadOnly Property TestConnectionButton As New Button(Symbol.Test, "[@ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.TestConnectionButton.Caption@]", "[@ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.TestConnectionButton.Tooltip@]")

        Friend Sub New()
            Me.Initialize()
        End Sub

        Protected Overrides Sub Initialize()
            Me.VerticalScrollingType = ControlScrollingType.Never
            Me.Width = ComponentLength.FromPercentage(100)

            With Me.ChildComponents()
                .Add(Me.HostField)

                .Add(Me.UseCustomPortField)
                ' On each change, the port field's enabled state follows the checkbox; the next
                ' line starts the field disabled to match an unchecked box.
                AddHandler Me.UseCustomPortField.CheckedChanged, Sub() Me.PortField.Enabled = Me.UseCustomPortField.Checked
                Me.PortField.Enabled = False
                .Add(Me.PortField)

                .Add(Me.UseCredentialsField)
                ' The credentials editor follows its checkbox in the same way and also starts
                ' disabled.
                AddHandler Me.UseCredentialsField.CheckedChanged, Sub() Me.CredentialsEditor.Enabled = Me.UseCredentialsField.Checked
                Me.CredentialsEditor.Enabled = False
                .Add(Me.CredentialsEditor)

                .Add(Me.DatabaseField)
                .Add(Me.TestConnectionButton)
            End With

            ' Any exception from building the datasource, creating the connector or closing it
            ' goes to the Catch, which shows the exception notification and exits. The success
            ' dialog therefore appears only when all three steps finish.
            AddHandler Me.TestConnectionButton.Clicked, Sub(pSender As String)
                                                            Try
                                                                ' The configuration tested is whatever GetEntity
                                                                ' returns at the moment of the click.
                                                                Dim lDatabaseDatasource = New MicrosoftSqlServerDatabaseDatasource() With {.ConnectionConfiguration = Me.GetEntity()}
                                                                Dim lDatabaseConnector = lDatabaseDatasource.CreateConnector(Nothing)
                                                                ' The connector is closed at once; nothing else is
                                                                ' done with it.
                                                                lDatabaseConnector.CloseConnection()
                                                            Catch ex As Exception
                                                                Page.DisplayNotificationDialog(New NotificationDialog(MicrosoftSqlServerDatabaseConnectionConfigurationEditor.CreateExceptionWhenConnectingUiNotification(ex)))
                                                                Exit Sub
                                                            End Try
                                                            Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateConnectionSuccessfulUiNotification()))
                                                        End Sub

            ' Base initialization runs last, after every child control and handler is in place.
            MyBase.Initialize()
        End Sub

        ''' <summary>
        ''' Each entity value goes into its control, and Credentials is handed to the credentials
        ''' editor even when UseCredentials is false.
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
            ' The port is stored whether or not the custom-port box is checked. For example, a
            ' value of 5000 entered before unchecking the box is kept alongside UseCustomPort
            ' False.
            Me.Entity.Port = Me.PortField.Value
            Me.Entity.UseCredentials = Me.UseCredentialsField.Checked
            ' Credentials come from the editor only when the box is checked; otherwise they are
            ' set to Nothing, so anything left in the disabled editor is dropped.
            If Me.Entity.UseCredentials = True Then
                Me.Entity.Credentials = Me.CredentialsEditor.GetEntity()
            Else
                Me.Entity.Credentials = Nothing
            End If
            Me.Entity.Database = Me.DatabaseField.Text
        End Sub

        ''' <summary>
        ''' Shared because it reads only the given exception; the notification carries the
        ''' exception's message and the stack trace from NotificationSupporter.
        ''' </summary>
        Private Shared Function CreateExceptionWhenConnectingUiNotification(ByVal pException As Exception) As Notification
            Return New Notification(Notification.NotificationType.Exception,
                             "ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.Notification.ExceptionWhenConnecting",
                             {},
                             pException.Message,
                             NotificationSupporter.GetStackTrace(pException))
        End Function

        ''' <summary>
        ''' The success notification uses empty strings for both the message and the detail text.
        ''' </summary>
        Private Function CreateConnectionSuccessfulUiNotification() As Notification
            Return New Notification(Notification.NotificationType.Information,
                             "ManagementService.Ui.MicrosoftSqlServerDatabaseConnectionConfigurationEditor.Notification.ConnectionSuccessful",
                             {},
                             String.Empty,
                             String.Empty)
        End Function

    End Class
End Namespace
