' Shows a small dialog that asks for one e-mail address and hands it back through the window
' result. Okay closes with the field's text as the result tag and the last flag False. Cancel
' closes with no tag and the last flag True, and EMailServerSheet.SendTestEMail checks that flag
' before sending.
Namespace Services.Management.Ui
  Friend Class EMailAddressSheet
    Inherits QuabeTor.Server.Ui.WindowSheet

    ''' <summary>
    ''' No format check is applied; any text typed, including an empty string, is returned.
    ''' </summary>
    Private ReadOnly Property GeneralPage_EMailAddressField As QuabeTor.Server.Ui.TextField = New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.EMailAddressSheet.GeneralPage.EMailAddressField.Title@]")

    Friend Sub New()
      MyBase.New(QuabeTor.Server.Ui.Symbol.EMail, "[@ManagementService.Ui.EMailAddressSheet.Title@]")

      Dim lGeneralPage As QuabeTor.Server.Ui.Sheet.SheetPage = Me.Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.EMailAddressSheet.GeneralPage.Title@]"))

      lGeneralPage.Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components.Add(Me.GeneralPage_EMailAddressField)

      Me.SelectedPage = Me.Pages.First

      Me.HeaderButtons.Add(New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Okay, "[@ManagementService.Ui.EMailAddressSheet.HeaderButton.Okay.Tooltip@]")) : Me.HeaderButtons.Last.Key = "Okay"
      Me.HeaderButtons.Add(New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Cancel, "[@ManagementService.Ui.EMailAddressSheet.HeaderButton.Cancel.Tooltip@]")) : Me.HeaderButtons.Last.Key = "Cancel"

      AddHandler Me.HeaderButtonClicked, AddressOf Me.EMailAddressSheet_HeaderButtonClicked
    End Sub

    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(200)
    End Function

    Private Sub EMailAddressSheet_HeaderButtonClicked(pSender As String)
      Select Case pSender
        Case "Okay"
          ' The entered text becomes the result tag, which the caller converts with ToString.
          Me.Window.Close(New QuabeTor.Server.Ui.Window.WindowResult(Me.Window, Nothing, Me.GeneralPage_EMailAddressField.Text, False, False))
        Case "Cancel"
          ' The last flag set to True marks the result as cancelled, so the caller sends nothing.
          Me.Window.Close(New QuabeTor.Server.Ui.Window.WindowResult(Me.Window, Nothing, Nothing, False, True))
      End Select
    End Sub

  End Class
End Namespace
