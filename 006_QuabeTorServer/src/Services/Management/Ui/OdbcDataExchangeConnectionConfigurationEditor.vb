' Edits the ODBC connection string of a data exchange connection configuration and lets the user
' test it before saving. The text field is filled from the entity's decrypted plain text and
' written back as a newly encrypted value. The test button opens a database on the field's
' current, unsaved text and probes three tables in turn. It shows a dialog with the first
' failure's message and stack trace, or a success dialog if all three probes pass.
Imports System.Data.Odbc
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Exchange
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class OdbcDataExchangeConnectionConfigurationEditor
    Inherits EntityEditor(Of OdbcDataExchangeConnectionConfiguration)

    Friend Sub New()
      Me.Initialize()
    End Sub

    ''' <summary>
    ''' The child controls and the click handler are set up first, and the base Initialize runs only
    ''' after that.
    ''' </summary>
    Protected Overrides Sub Initialize()
      Me.VerticalScrollingType = ControlScrollingType.Never
      Me.Width = ComponentLength.FromPercentage(100)
      With Me.ChildComponents
        .Add(Me.ConnectionString)
        .Add(Me.TestConnectionButton)
      End With
      AddHandler Me.TestConnectionButton.Clicked,
        Sub(pSender As String)
          Try
            ' The test uses the text as typed, not the stored entity, so unsaved edits can be
            ' checked without writing them back.
            Dim lDatabase As New OdbcDataExchangeDatabase(Me.ConnectionString.Text)
            ' The probes run in this order, and each reads at most one row; the first one that
            ' throws skips the rest and goes to the Catch.
            lDatabase.ExecuteTestCommand("SELECT * FROM EMailedReports LIMIT 1")
            lDatabase.ExecuteTestCommand("SELECT * FROM Executions LIMIT 1")
            lDatabase.ExecuteTestCommand("SELECT * FROM ExecutionLogEntries LIMIT 1")
          Catch ex As Exception
            Me.Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingUiNotification(ex), Nothing, Nothing, Nothing))
            ' Returning here keeps the success dialog below from also appearing after a failure.
            Return
          End Try

          Me.Page.DisplayNotificationDialog(New NotificationDialog(CreateConnectionSuccessfulUiNotification(), Nothing, Nothing, Nothing))
        End Sub
      MyBase.Initialize()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.ConnectionString.Text = Me.Entity.ConnectionString.PlainText
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' Every save wraps the field text in a new EncryptedString, replacing the previous value.
      Me.Entity.ConnectionString = EncryptedString.FromPlainText(Me.ConnectionString.Text)
    End Sub

    Private Function CreateExceptionWhenConnectingUiNotification(pException As Exception) As Notification
      Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.OdbcDataExchangeConnectionConfigurationEditor.Notification.ExceptionWhenConnecting", New Localization.LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function

    Private Function CreateConnectionSuccessfulUiNotification() As Notification
      Return New Notification(Notification.NotificationType.Information, "ManagementService.Ui.OdbcDataExchangeConnectionConfigurationEditor.Notification.ConnectionSuccessful", New Localization.LocalizableString() {}, String.Empty, String.Empty)
    End Function

#Region "UserInterface"
    Private ReadOnly Property ConnectionString As New TextField("[@ManagementService.Ui.OdbcDataExchangeConnectionConfigurationEditor.ConnectionStringField.Title@]")
    Private ReadOnly Property TestConnectionButton As New Button(Symbol.Test, "[@ManagementService.Ui.OdbcDataExchangeConnectionConfigurationEditor.TestConnectionButton.Caption@]", "[@ManagementService.Ui.OdbcDataExchangeConnectionConfigurationEditor.TestConnectionButton.Tooltip@]")
#End Region

  End Class

End Namespace
