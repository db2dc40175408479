' Builds a modal sheet where the signed-in user changes their own password. The constructor
' creates one page holding three obscured text fields and adds Okay and Cancel header buttons,
' which are told apart by their Key strings. The click handler runs three checks in a fixed order
' and stops at the first that fails, showing its notification from one of the small factory
' functions. Only when all checks pass is the new password encrypted and persisted on a freshly
' loaded user entity, after which the sheet closes.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services

Namespace Ui
Friend Class ChangePasswordSheet
  Inherits WindowSheet

  ''' <summary>
  ''' The three inputs are obscured in the constructor and placed into the page's single group in
  ''' this order: current, new, repeated new.
  ''' </summary>
  Private ReadOnly _GeneralPage_CurrentPasswordField As New TextField($"[@Core.Ui.ChangePasswordSheet.GeneralPage.CurrentPasswordField.Title@]")
  Private ReadOnly _GeneralPage_NewPasswordField As New TextField($"[@Core.Ui.ChangePasswordSheet.GeneralPage.NewPasswordField.Title@]")
  Private ReadOnly _GeneralPage_RepeatedNewPasswordField As New TextField($"[@Core.Ui.ChangePasswordSheet.GeneralPage.RepeatedNewPasswordField.Title@]")

  Private ReadOnly Property GeneralPage_CurrentPasswordField As TextField
    Get
      Return _GeneralPage_CurrentPasswordField
    End Get
  End Property

  Private ReadOnly Property GeneralPage_NewPasswordField As TextField
    Get
      Return _GeneralPage_NewPasswordField
    End Get
  End Property

  Private ReadOnly Property GeneralPage_RepeatedNewPasswordField As TextField
    Get
      Return _GeneralPage_RepeatedNewPasswordField
    End Get
  End Property

  Friend Sub New()
    MyBase.New(Symbol.Key, $"[@Core.Ui.ChangePasswordSheet.Title@]")

    ' Adds the sheet's only page, gives it one Group and keeps that group's component collection,
    ' so each Add below appends a field to that group in display order.
    Dim rGroupComponents As ComponentCollection(Of Component) = Pages.AddItem(New SheetPage($"[@Core.Ui.ChangePasswordSheet.GeneralPage.Title@]")).
                                                                       Components.AddItem(New Group).
                                                                       CastAs(Of Group).
                                                                       Components
    GeneralPage_CurrentPasswordField.ObscureText = True
    rGroupComponents.Add(GeneralPage_CurrentPasswordField)

    GeneralPage_NewPasswordField.ObscureText = True
    rGroupComponents.Add(GeneralPage_NewPasswordField)

    GeneralPage_RepeatedNewPasswordField.ObscureText = True
    rGroupComponents.Add(GeneralPage_RepeatedNewPasswordField)

    ' The sheet has exactly one page, so that page is the one selected.
    SelectedPage = Pages.First

    HeaderButtons.Add(New Button(Symbol.Okay, $"[@Core.Ui.ChangePasswordSheet.HeaderButton.Close.Tooltip@]"))
    ' These Key values are the strings the HeaderButtonClicked handler receives and matches in its
    ' Select Case, so renaming a key means changing the matching Case too.
    HeaderButtons.Last.Key = "Okay"

    HeaderButtons.Add(New Button(Symbol.Cancel, $"[@Core.Ui.ChangePasswordSheet.HeaderButton.Cancel.Tooltip@]"))
    HeaderButtons.Last.Key = "Cancel"

    ' Cancel closes right away, Okay falls through to the validation and save steps below, and any
    ' other key does nothing.
    AddHandler HeaderButtonClicked, Sub(pSender)
                                      Select Case pSender
                                        Case "Cancel"
                                          'just close the window without performing changes
                                          Window.Close(New Window.WindowResult(Window, Nothing, Nothing, False, True))
                                          Return
                                        Case "Okay"
                                          'continue with the logic of this following this select-case-statement
                                        Case Else
                                          Return
                                      End Select

                                      ' Loads the user entity from the repository by the current
                                      ' request's user id, so both the password comparison and the
                                      ' later Persist work on the stored entity.
                                      Dim CurrentUser As User = RuntimeContext.Repository.QueryEntity(Of User)(ServiceRequestContext.User.Id)

                                      'the current password has to be correct
                                      If CurrentUser.CustomPassword.PlainText <> GeneralPage_CurrentPasswordField.Text Then
                                        ' Checks run in sequence, so a wrong current password is
                                        ' reported even when the new fields also disagree; the
                                        ' user fixes one problem per click.
                                        Page.DisplayNotificationDialog(New NotificationDialog(CreateCurrentPasswordNotCorrectNotification))
                                        Return
                                      End If

                                      'new password fields have to match
                                      If GeneralPage_NewPasswordField.Text <> GeneralPage_RepeatedNewPasswordField.Text Then
                                        ' Example: "abc" and "abd" stop here, while two empty
                                        ' fields pass this check and are rejected by the next one.
                                        Page.DisplayNotificationDialog(New NotificationDialog(CreateNewPasswordsDoNotMatchNotification))
                                        Return
                                      End If

                                      'new password must contain at least one character
                                      If GeneralPage_NewPasswordField.Text = String.Empty Then
                                        ' Reached only when both new fields are equal, so testing
                                        ' one field is enough to reject an empty pair.
                                        Page.DisplayNotificationDialog(New NotificationDialog(CreateNewPasswordCannotBeEmptyNotification))
                                        Return
                                      End If

                                      ' The plain text is wrapped with
                                      ' EncryptedString.FromPlainText before storing, and Persist
                                      ' writes the change; nothing is saved if any check above
                                      ' returned early.
                                      CurrentUser.CustomPassword = Data.EncryptedString.FromPlainText(GeneralPage_NewPasswordField.Text)
                                      CurrentUser.Persist()

                                      ' The success notification is shown before the window
                                      ' closes; the close result's last two flags are True, False
                                      ' here, the reverse of the Cancel branch's False, True.
                                      Page.DisplayNotificationDialog(New NotificationDialog(CreatePasswordSuccessfullyChangedNotification))

                                      Window.Close(New Window.WindowResult(Window, Nothing, Nothing, True, False))
                                    End Sub
  End Sub

  Friend Overrides Function GetWindowWidth() As ComponentLength
    ' The window has a fixed size of 600 by 255 absolute units.
    Return ComponentLength.FromAbsolute(600)
  End Function

  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(255)
  End Function

  ''' <summary>
  ''' Each factory builds a notification from a resource key with an empty argument array and two
  ''' empty strings; the three failure cases use the Exception type and only the success case uses
  ''' Information.
  ''' </summary>
  Private Shared Function CreateCurrentPasswordNotCorrectNotification() As Data.Notification
    Return New Data.Notification(Data.Notification.NotificationType.Exception,
                                 "Core.Ui.ChangePasswordSheet.Notification.CurrentPasswordNotCorrect",
                                 {},
                                 String.Empty,
                                 String.Empty)
  End Function

  Private Shared Function CreateNewPasswordsDoNotMatchNotification() As Data.Notification
    Return New Data.Notification(Data.Notification.NotificationType.Exception,
                                 "Core.Ui.ChangePasswordSheet.Notification.NewPasswordsDoNotMatch",
                                 {},
                                 String.Empty,
                                 String.Empty)
  End Function

  Private Shared Function CreateNewPasswordCannotBeEmptyNotification() As Data.Notification
    Return New Data.Notification(Data.Notification.NotificationType.Exception,
                                 "Core.Ui.ChangePasswordSheet.Notification.NewPasswordCannotBeEmpty",
                                 {},
                                 String.Empty,
                                 String.Empty)
  End Function

  Private Shared Function CreatePasswordSuccessfullyChangedNotification() As Data.Notification
    Return New Data.Notification(Data.Notification.NotificationType.Information,
                                 "Core.Ui.ChangePasswordSheet.Notification.PasswordSuccessfullyChanged",
                                 {},
                                 String.Empty,
                                 String.Empty)
  End Function
End Class
End Namespace
