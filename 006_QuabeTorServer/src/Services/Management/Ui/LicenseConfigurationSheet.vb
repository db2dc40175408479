' Shows the current license and, outside the SaaS-restricted edition, lets the user activate a new
' one. The constructor builds a read-only overview page, may add the activation page, adds a
' "Close" header button and fills the overview through ReloadData. Pressing Activate parses the
' entered code, shows one of three notifications and clears the code field. On success it stores
' the code in the persisted license configuration, returns to the overview page and reloads it.
' The window is fixed at 700 by 400.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class LicenseConfigurationSheet : Inherits WindowSheet

#Region "Controls"
#Region "'Overview' Page"
    Private ReadOnly Property OverviewPage_LicenseeField As New TextField("[@ManagementService.Ui.LicenseConfigurationSheet.OverviewPage.LicenseeField.Title@]")
    Private ReadOnly Property OverviewPage_SerialField As New TextField("[@ManagementService.Ui.LicenseConfigurationSheet.OverviewPage.SerialField.Title@]")
    Private ReadOnly Property OverviewPage_ExpirationField As New TextField("[@ManagementService.Ui.LicenseConfigurationSheet.OverviewPage.ExpirationField.Title@]")
    Private ReadOnly Property OverviewPage_ParallelExecutionsField As New TextField("[@ManagementService.Ui.LicenseConfigurationSheet.OverviewPage.ParallelExecutionsField.Title@]")
    Private ReadOnly Property OverviewPage_LicensedPackagesField As New TextField("[@ManagementService.Ui.LicenseConfigurationSheet.OverviewPage.LicensedPackagesField.Title@]")
#End Region

#Region "'Activation' Page"
    Private ReadOnly Property ActivationPage_ActivationCodeField As New TextField("[@ManagementService.Ui.LicenseConfigurationSheet.ActivationPage.ActivationCodeField.Caption@]")
    Private ReadOnly Property ActivationPage_ActivateButton As New Button(Symbol.Activate, "[@ManagementService.Ui.LicenseConfigurationSheet.ActivationPage.ActivateButton.Caption@]", "[@ManagementService.Ui.LicenseConfigurationSheet.ActivationPage.ActivateButton.Tooltip@]")
#End Region
#End Region

#Region "Construction"
    Friend Sub New()
      MyBase.New(Symbol.License, "[@ManagementService.Ui.LicenseConfigurationSheet.Title@]")

      With Pages.AddItem(New SheetPage("[@ManagementService.Ui.LicenseConfigurationSheet.OverviewPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        ' Every overview field is read-only because the overview only reports license data; a
        ' license changes only through activation.
        OverviewPage_LicenseeField.IsReadOnly = True
        .Add(OverviewPage_LicenseeField)
        OverviewPage_SerialField.IsReadOnly = True
        .Add(OverviewPage_SerialField)
        OverviewPage_ExpirationField.IsReadOnly = True
        .Add(OverviewPage_ExpirationField)
        OverviewPage_ParallelExecutionsField.IsReadOnly = True
        .Add(OverviewPage_ParallelExecutionsField)
        OverviewPage_LicensedPackagesField.IsReadOnly = True
        .Add(OverviewPage_LicensedPackagesField)
      End With

      ' In the SaaS-restricted edition no activation page is built and the Activate handler is
      ' never attached, so the sheet shows only the overview.
      If Not Data.EditionSupporter.IsSaasEditionRestricted() Then

        With Pages.AddItem(New SheetPage("[@ManagementService.Ui.LicenseConfigurationSheet.ActivationPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
          With ActivationPage_ActivationCodeField
            .Multiline = True
            ' Multiline at full height gives a long activation code the whole page to itself, with
            ' the button below it.
            .Height = ComponentLength.FromPercentage(100)
          End With
          .Add(ActivationPage_ActivationCodeField)
          .Add(ActivationPage_ActivateButton)
          AddHandler ActivationPage_ActivateButton.Clicked, AddressOf ActivationPage_ActivateButton_Clicked
        End With

      End If

      ' Opens on the overview page whether or not the activation page exists.
      SelectedPage = Pages.First
      HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.LicenseConfigurationSheet.HeaderButton.Close.Tooltip@]"))
      ' The key "Close" is the value that LicenseConfigurationSheet_HeaderButtonClicked receives
      ' and matches.
      HeaderButtons.Last.Key = "Close"
      AddHandler HeaderButtonClicked, AddressOf LicenseConfigurationSheet_HeaderButtonClicked

      ' Runs last, after every overview field has been added, so each field is filled.
      ReloadData()
    End Sub
#End Region

#Region "Methods"
    Friend Overrides Function GetWindowWidth() As Server.Ui.ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As Server.Ui.ComponentLength
      Return ComponentLength.FromAbsolute(400)
    End Function

    Private Sub ReloadData()
      ' With no license, every overview field shows "-" instead of being left empty.
      Dim license = Server.Runtime.RuntimeContext.GetLicense()
      If license Is Nothing Then
        OverviewPage_LicenseeField.Text = "-"
        OverviewPage_SerialField.Text = "-"
        OverviewPage_ExpirationField.Text = "-"
        OverviewPage_ParallelExecutionsField.Text = "-"
        OverviewPage_LicensedPackagesField.Text = "-"
      Else
        OverviewPage_LicenseeField.Text = license.Licensee
        OverviewPage_SerialField.Text = license.Serial
        ' The license expiry uses the current user's short date format; without an expiry the
        ' field shows "-".
        If license.HasExpiration Then OverviewPage_ExpirationField.Text = ServiceRequestContext.User.FormatShortDate(license.ExpirationDateTimeUtc) Else OverviewPage_ExpirationField.Text = "-"
        OverviewPage_ParallelExecutionsField.Text = license.ParallelExecutions.ToString
        ' A package with an expiry becomes "Name (dd-MM-yy)" and one without becomes just "Name".
        ' The closing parenthesis is inside the format string, where it is copied literally. The
        ' entries are then joined with "; ".
        Dim licensePackages = license.Packages.Select(Function(pPackage) If(pPackage.HasExpiration, $"{pPackage.Name} ({pPackage.ExpirationDateTimeUtc.ToString("dd-MM-yy)")}", pPackage.Name))
        OverviewPage_LicensedPackagesField.Text = String.Join("; ", licensePackages)
      End If
    End Sub

    Private Function CreateActivationCodeInvalidUiNotification() As Data.Notification
      ' All three factories build a notification from a localization key with no arguments and two
      ' empty strings; only the type and the key differ.
      Return New Data.Notification(Data.Notification.NotificationType.Exception, "ManagementService.Ui.LicenseConfigurationSheet.Notification.ActivationCodeInvalid", New Localization.LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Private Function CreateLicenseInvalidOrExpiredUiNotification() As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Exception, "ManagementService.Ui.LicenseConfigurationSheet.Notification.LicenseInvalidOrExpired", New Localization.LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Private Function CreateActivationSuccessfulUiNotification() As Data.Notification
      Return New Data.Notification(Data.Notification.NotificationType.Information, "ManagementService.Ui.LicenseConfigurationSheet.Notification.ActivationSuccessful", New Localization.LocalizableString() {}, String.Empty, String.Empty)
    End Function
#End Region

#Region "Event Trigger"
    Private Sub LicenseConfigurationSheet_HeaderButtonClicked(ByVal pSender As String)
      ' Other header button keys fall through and do nothing.
      Select Case pSender
        Case "Close"
          ' Closes the window with a result that carries no data and False for both flags.
          Window.Close(New Window.WindowResult(Window, Nothing, Nothing, False, False))
      End Select
    End Sub

    Private Sub ActivationPage_ActivateButton_Clicked(ByVal pSender As String)
      Dim license As Licensing.License = Nothing
      ' FromActivationCode returns Nothing for a code it cannot read, which is handled apart from
      ' a code that reads as a license but fails IsValid.
      license = Licensing.License.FromActivationCode(ActivationPage_ActivationCodeField.Text)
      If license Is Nothing Then
        Page.DisplayNotificationDialog(New NotificationDialog(CreateActivationCodeInvalidUiNotification, Nothing, Nothing))
        ' The code field is cleared in all three outcomes, so a rejected code must be typed again.
        ActivationPage_ActivationCodeField.Text = String.Empty
      ElseIf Not license.IsValid Then
        Page.DisplayNotificationDialog(New NotificationDialog(CreateLicenseInvalidOrExpiredUiNotification, Nothing, Nothing))
        ActivationPage_ActivationCodeField.Text = String.Empty
      Else
        With Persistency.Entities.LicenseConfiguration.Read()
          ' The code is stored before the field is cleared further down; reversing these steps
          ' would persist the empty text.
          .ActivationCode = ActivationPage_ActivationCodeField.Text
          .Persist()
          Page.DisplayNotificationDialog(New NotificationDialog(CreateActivationSuccessfulUiNotification, Nothing, Nothing))
          ActivationPage_ActivationCodeField.Text = String.Empty
          SelectedPage = Pages.First
          ' Switches back to the overview page and re-reads the runtime license into the overview
          ' fields.
          ReloadData()
        End With
      End If
    End Sub
#End Region
  End Class
End Namespace
