' Serves as the base sheet for e-mail server entities, generic over the server subtype, and adds a
' test-send flow. SendTestEMail asks for a recipient in an EMailAddressSheet window. It then sends
' through a clone of the entity that carries the form's current, possibly unsaved, values. The
' outcome is shown as an information notification or as an exception notification that includes
' the stack trace.
Namespace Services.Management.Ui
  Friend MustInherit Class EMailServerSheet(Of T As Persistency.Entities.EMailServer)
    Inherits QuabeTor.Server.Ui.EntitySheet(Of T)

    Friend Sub New(pEMailServer As Persistency.Entities.EMailServer)
      MyBase.New(QuabeTor.Server.Ui.Symbol.EMail, pEMailServer)
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Sub SendTestEMail()
      Me.Page.DisplayWindow(New QuabeTor.Server.Ui.Window(New EMailAddressSheet,
        Sub(pResult As QuabeTor.Server.Ui.Window.WindowResult)
          ' The clone receives the form values, so settings can be tested without changing the
          ' edited entity. The clone and write still happen when the dialog is cancelled; only the
          ' send is skipped.
          Dim lClone As Persistency.Entities.EMailServer = Me.Entity.GetClone
          Dim lSendException As Exception = Nothing

          Me.WriteEntityFromUserInterface(lClone)

          If Not pResult.HasBeenCancelled Then
            ' The tag holds the address text returned by EMailAddressSheet's Okay button.
            ' lSendException carries the failure that is reported when the send returns False.
            If lClone.SendTestEMail(pResult.Tag.ToString, lSendException) Then
              Me.Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(Me.CreateTestEMailSuccessfullySentNotification))
            Else
              Me.Page.DisplayNotificationDialog(New QuabeTor.Server.Ui.NotificationDialog(Me.CreateSendingTestEMailFailedNotification(lSendException)))
            End If
          End If
        End Sub))
    End Sub

    Private Function CreateTestEMailSuccessfullySentNotification() As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Information,
                                   "ManagementService.Ui.EMailServerSheet.Notification.TestEMailSuccessfullySent",
                                   New Localization.LocalizableString() {},
                                   String.Empty,
                                   String.Empty)
    End Function

    Private Function CreateSendingTestEMailFailedNotification(pException As Exception) As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Exception,
                                   "ManagementService.Ui.EMailServerSheet.Notification.SendingTestEMailFailed",
                                   New Localization.LocalizableString() {},
                                   String.Empty,
                                   Data.NotificationSupporter.GetStackTrace(pException))

    End Function
  End Class
End Namespace
