' An editing sheet for ODBC datasource entities. It adds a connection string field, three query
' fields and a test button to a group that the base sheet builds. LoadEntityIntoUserInterface
' copies the entity into these fields, and WriteEntityFromUserInterface copies them back, storing
' the connection string encrypted. The test button builds a temporary datasource from the current
' field text rather than from the entity, so unsaved edits can be tried out. It runs each check
' whose query is filled in and then shows a single success or failure notification.
Imports System.Data.Odbc
Imports QuabeTor.Server.Connectors.Sql.Odbc
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class OdbcDatasourceSheet
    Inherits DatasourceSheet(Of Persistency.Entities.OdbcDatasource)

    Friend Sub New(pDatasource As Persistency.Entities.OdbcDatasource)
      MyBase.New(pDatasource)
      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()
      ' This must run after MyBase.InitializeUi, which supplies the group that is the last
      ' component of the first page. The new controls are appended after whatever the base placed
      ' there, in the order listed.
      With Me.Pages.First.Components.Last.CastAs(Of Group).Components
        .Add(Me.ConnectionStringField)
        .Add(Me.FieldQueryField)
        .Add(Me.TableQueryField)
        .Add(Me.ViewQueryField)
        .Add(Me.TestConnectionButton)
      End With
      AddHandler Me.TestConnectionButton.Clicked,
        Sub(pSender As String)
          Try
            ' The datasource exists only for this test and is never assigned to Entity, so testing
            ' leaves the entity unchanged. The DirectCast assumes an OdbcDatasource always creates
            ' an OdbcConnector.
            Dim lConnector As OdbcConnector = DirectCast(New OdbcDatasource() With {
              .ConnectionString = EncryptedString.FromPlainText(Me.ConnectionStringField.Text),
              .FieldQuery = Me.FieldQueryField.Text,
              .TableQuery = Me.TableQueryField.Text,
              .ViewQuery = Me.ViewQueryField.Text
            }.CreateConnector(Nothing), OdbcConnector)

            Try
            Try
              ' A check is skipped when its query field is empty. An empty result fails the check
              ' just as a thrown error does. The first failing check ends the test, so the later
              ' checks do not run.
              If Not String.IsNullOrEmpty(Me.FieldQueryField.Text) AndAlso lConnector.GetFieldNames.Count < 1 Then Throw New Exception("No fields found")
            Catch ex As Exception
              Throw New Exception($"There was an error checking the field names: {ex.Message}")
            End Try

            Try
              ' Passing True asks for views; the table check below passes False.
              If Not String.IsNullOrEmpty(Me.ViewQueryField.Text) AndAlso lConnector.GetViewsOrTables(True).Count < 1 Then Throw New Exception("No views found")
            Catch ex As Exception
              Throw New Exception($"There was an error checking the view names: {ex.Message}")
            End Try

            Try
              If Not String.IsNullOrEmpty(Me.TableQueryField.Text) AndAlso lConnector.GetViewsOrTables(False).Count < 1 Then Throw New Exception("No tables found")
            Catch ex As Exception
              Throw New Exception($"There was an error checking table names: {ex.Message}")
            End Try

            Finally
              ' The connection is closed whether the checks pass or throw, and this happens before
              ' the outer Catch shows its dialog.
              lConnector.CloseConnection()
            End Try
          Catch ex As Exception
            Me.Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingUiNotification(ex), Nothing, Nothing, Nothing))
            ' Returning here keeps the success dialog from appearing after a failure.
            Return
          End Try

          Me.Page.DisplayNotificationDialog(New NotificationDialog(CreateConnectionSuccessfulUiNotification(), Nothing, Nothing, Nothing))
        End Sub
    End Sub

    Private Shared Function CreateExceptionWhenConnectingUiNotification(pException As Exception) As Notification
      ' The message is the wrapped text naming the failed check, and it is shown together with the
      ' exception's stack trace.
      Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.OdbcDatasourceSheet.Notification.ExceptionWhenConnecting", New Localization.LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function

    Private Shared Function CreateConnectionSuccessfulUiNotification() As Notification
      Return New Notification(Notification.NotificationType.Information, "ManagementService.Ui.OdbcDatasourceSheet.Notification.ConnectionSuccessful", New Localization.LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Friend Overrides Function GetWindowWidth() As ComponentLength
      ' The window has a fixed absolute size of 700 by 505, regardless of how much content it
      ' holds.
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(505)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()
      ' The stored connection string is encrypted, so its plain text is shown for editing and is
      ' encrypted again on write.
      Me.ConnectionStringField.Text = Me.Entity.ConnectionString.PlainText
      Me.FieldQueryField.Text = Me.Entity.FieldQuery
      Me.TableQueryField.Text = Me.Entity.TableQuery
      Me.ViewQueryField.Text = Me.Entity.ViewQuery
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()
      Me.Entity.ConnectionString = EncryptedString.FromPlainText(Me.ConnectionStringField.Text)
      Me.Entity.FieldQuery = Me.FieldQueryField.Text
      Me.Entity.TableQuery = Me.TableQueryField.Text
      Me.Entity.ViewQuery = Me.ViewQueryField.Text
    End Sub

#Region "UserInterface"
#Region "CommonSection"
    ''' <summary>
    ''' Each title is a bracketed localization key, not literal display text.
    ''' </summary>
    Private ReadOnly Property ConnectionStringField As New TextField("[@ManagementService.Ui.OdbcDatasourceSheet.ConnectionStringField.Title@]")
    Private ReadOnly Property FieldQueryField As New TextField("[@ManagementService.Ui.OdbcDatasourceSheet.FieldQueryField.Title@]")
    Private ReadOnly Property TableQueryField As New TextField("[@ManagementService.Ui.OdbcDatasourceSheet.TableQueryField.Title@]")
    Private ReadOnly Property ViewQueryField As New TextField("[@ManagementService.Ui.OdbcDatasourceSheet.ViewQueryField.Title@]")
    Private ReadOnly Property TestConnectionButton As New Button(Symbol.Test, "[@ManagementService.Ui.OdbcDatasourceSheet.TestConnectionButton.Caption@]", "[@ManagementService.Ui.OdbcDatasourceSheet.TestConnectionButton.Tooltip@]")
#End Region
#End Region

  End Class

End Namespace
