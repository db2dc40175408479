' Provides the editing sheet for Oracle database datasources, extending the generic datasource
' sheet with host, port, credentials and service name fields plus a connection test button, all
' appended to the group that ends the first page. LoadEntityIntoUserInterface copies the entity's
' values into these fields and WriteEntityFromUserInterface copies them back, each after the base
' class handles its own part. The test button fills a separate, newly built datasource from the
' current field contents, opens and closes a connection with it, and shows the outcome in a
' notification dialog.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class OracleDatabaseDatasourceSheet
    Inherits DatasourceSheet(Of OracleDatabaseDatasource)

    Private _GeneralPage_HostField As New TextField("[@ManagementService.Ui.OracleDatabaseDatasourceSheet.GeneralPage.HostField.Title@]")
    ''' <summary>
    ''' The range 1 to 32767 lies within Short's range, so the CShort conversion in
    ''' WriteEntityFromUserInterface cannot overflow.
    ''' </summary>
    Private _GeneralPage_PortField As New NumberField("[@ManagementService.Ui.OracleDatabaseDatasourceSheet.GeneralPage.PortField.Title@]", 1, 32767)
    ''' <summary>
    ''' Only the Custom credentials type is offered to the user.
    ''' </summary>
    Private _GeneralPage_CredentialsEditor As New CredentialsEditor({Credentials.CredentialsType.Custom})
    Private _GeneralPage_ServiceNameField As New TextField("[@ManagementService.Ui.OracleDatabaseDatasourceSheet.GeneralPage.ServiceNameField.Title@]")
    Private _GeneralPage_TestConnectionButton As New Button(Symbol.Test, "[@ManagementService.Ui.OracleDatabaseDatasourceSheet.GeneralPage.TestConnectionButton.Caption@]", "[@ManagementService.Ui.OracleDatabaseDatasourceSheet.GeneralPage.TestConnectionButton.Tooltip@]")

    Private ReadOnly Property GeneralPage_HostField As TextField
      Get
        Return _GeneralPage_HostField
      End Get
    End Property
    Private ReadOnly Property GeneralPage_PortField As NumberField
      Get
        Return _GeneralPage_PortField
      End Get
    End Property
    Private ReadOnly Property GeneralPage_CredentialsEditor As CredentialsEditor
      Get
        Return _GeneralPage_CredentialsEditor
      End Get
    End Property
    Private ReadOnly Property GeneralPage_ServiceNameField As TextField
      Get
        Return _GeneralPage_ServiceNameField
      End Get
    End Property
    Private ReadOnly Property GeneralPage_TestConnectionButton As Button
      Get
        Return _GeneralPage_TestConnectionButton
      End Get
    End Property

    Friend Sub New()
      ' Delegates to the other constructor with Nothing, so both paths run the same base
      ' construction and Initialize.
      MyClass.New(Nothing)
    End Sub

    Friend Sub New(pDatasource As OracleDatabaseDatasource)
      MyBase.New(pDatasource)

      Initialize()
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' Depends on the base InitializeUi having already built the first page with a Group as its
      ' last component, so the base call must come first; otherwise First, Last or the cast would
      ' fail.
      With Pages.First.Components.Last.CastAs(Of Group).Components
        .Add(GeneralPage_HostField)
        .Add(GeneralPage_PortField)
        .Add(GeneralPage_CredentialsEditor)
        .Add(GeneralPage_ServiceNameField)
        .Add(GeneralPage_TestConnectionButton)
      End With
      AddHandler GeneralPage_TestConnectionButton.Clicked, Sub(pSender As String)
                                                             Try
                                                               ' A new entity is used so that testing does not
                                                               ' touch Entity, the datasource being edited.
                                                               Dim qTestDatasource As New Persistency.Entities.OracleDatabaseDatasource
                                                               WriteEntityFromUserInterface(qTestDatasource)

                                                               ' The connection is only opened to prove it works
                                                               ' and is closed straight away; any failure while
                                                               ' creating, opening or closing it lands in the Catch
                                                               ' below.
                                                               qTestDatasource.CreateConnector(Nothing).CloseConnection()
                                                             Catch ex As Exception
                                                               Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingUiNotification(ex)))

                                                               ' Leaving here keeps the success notification from
                                                               ' also showing after a failure.
                                                               Exit Sub
                                                             End Try

                                                             Page.DisplayNotificationDialog(New NotificationDialog(CreateConnectionSuccessfulUiNotification()))
                                                           End Sub
    End Sub

    ''' <summary>
    ''' The sheet's window has a fixed size of 700 by 435.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700.0)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(435.0)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Runs after the base load, so Entity is the datasource this sheet edits; fields are filled
      ' in the same order they were added to the page.
      GeneralPage_HostField.Text = Entity.Host
      GeneralPage_PortField.Value = Entity.Port
      GeneralPage_CredentialsEditor.Entity = Entity.Credentials
      GeneralPage_ServiceNameField.Text = Entity.ServiceName
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' Reverses LoadEntityIntoUserInterface field by field, so a value loaded and saved unchanged
      ' round-trips.
      Entity.Host = GeneralPage_HostField.Text
      Entity.Port = CShort(GeneralPage_PortField.Value)
      Entity.Credentials = GeneralPage_CredentialsEditor.GetEntity
      Entity.ServiceName = GeneralPage_ServiceNameField.Text
    End Sub

    ''' <summary>
    ''' Shared because it needs only the exception, whose message and stack trace are passed into
    ''' the notification for display.
    ''' </summary>
    Private Shared Function CreateExceptionWhenConnectingUiNotification(pException As Exception) As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Exception, "ManagementService.Ui.OracleDatabaseDatasourceSheet.Notification.ExceptionWhenConnecting", {}, pException.Message, Data.NotificationSupporter.GetStackTrace(pException))
    End Function
    Private Function CreateConnectionSuccessfulUiNotification() As Data.Notification
      ' The empty array means the notification text takes no formatting arguments.
      Return New Data.Notification(Data.Notification.NotificationType.Information, "ManagementService.Ui.OracleDatabaseDatasourceSheet.Notification.ConnectionSuccessful", {})
    End Function
  End Class
End Namespace
