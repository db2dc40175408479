' Collects a deployment profile, a name, a description and a list of workspace entities, then
' passes them to DeploymentManager.DeployEntities when the Okay header button is pressed. The
' constructor lays out the single general page, wires the table, add-button and header-button
' handlers, fills the profile drop-down and renders the still empty entity table. DeployedEntities
' is the shared state: the add and remove handlers change it and then call ReloadEntitiesTable to
' rebuild the rows, and the Okay handler sends it as the payload. Each deployment outcome and each
' caught exception becomes a notification dialog, and a failed deployment also starts an HTML
' report download.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Deployment
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Tuples
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.DropDownInput
Imports QuabeTor.Server.Ui.Table

Namespace Services.Management.Ui
Friend Class DeploymentSheet
  Inherits WindowSheet

#Region "Construction"

  Friend Sub New()

    MyBase.New(Symbol.Deployment, "[@ManagementService.Ui.DeploymentSheet.Title@]")

    ' Adds one page holding one group; the With block targets that group's component collection,
    ' so each Add below places a component into it in display order.
    With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.DeploymentSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
      .Add(Me.GeneralPage_ProfileField)
      .Add(Me.GeneralPage_NameField)
      ' The description's 30 percent height and the entity table's 70 percent height split the
      ' group's vertical space between the two.
      With Me.GeneralPage_DescriptionField
        .Multiline = True
        .Height = ComponentLength.FromPercentage(30)
      End With
      .Add(Me.GeneralPage_DescriptionField)
      With Me.GeneralPage_EntitiesTable
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(70)
      End With
      .Add(Me.GeneralPage_EntitiesTable)
      ' Remove buttons inside table rows raise CellButtonClicked, passing the button key and data
      ' that identifies the row.
      AddHandler Me.GeneralPage_EntitiesTable.CellButtonClicked, AddressOf Me.GeneralPage_EntitiesTable_CellButtonClicked
      .Add(Me.GeneralPage_AddEntityButton)
      AddHandler Me.GeneralPage_AddEntityButton.Clicked, AddressOf Me.GeneralPage_AddEntityButton_Clicked
    End With
    Me.SelectedPage = Me.Pages.First

    ' The keys "Okay" and "Cancel" are the exact strings matched in
    ' DeploymentSheet_HeaderButtonClicked, so renaming one here means renaming it there too.
    Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.DeploymentSheet.HeaderButton.Okay.Tooltip@]"))
    Me.HeaderButtons.Last.Key = "Okay"
    Me.HeaderButtons.Add(New Button(Symbol.Cancel, "[@ManagementService.Ui.DeploymentSheet.HeaderButton.Cancel.Tooltip@]"))
    Me.HeaderButtons.Last.Key = "Cancel"
    AddHandler Me.HeaderButtonClicked, AddressOf Me.DeploymentSheet_HeaderButtonClicked

    ' Profiles are loaded first, then the table is rendered from DeployedEntities, which is still
    ' empty at this point.
    Me.LoadSupportingData()
    Me.ReloadEntitiesTable()

  End Sub

  Friend Overrides Function GetWindowWidth() As ComponentLength

    Return ComponentLength.FromAbsolute(800)

  End Function

  Friend Overrides Function GetWindowHeight() As ComponentLength

    Return ComponentLength.FromAbsolute(700)

  End Function

#End Region
#Region "Data"

  ''' <summary>
  ''' Entities chosen for deployment; the table only mirrors this list and is rebuilt from it after
  ''' every change.
  ''' </summary>
  Private ReadOnly Property DeployedEntities As New EntityList(Of WorkspaceEntity)

#End Region
#Region "User Interface"

#Region "General Page"

  Private ReadOnly Property GeneralPage_ProfileField As New DropDownField("[@ManagementService.Ui.DeploymentSheet.GeneralPage.ProfileField.Title@]")
  Private ReadOnly Property GeneralPage_NameField As New TextField("[@ManagementService.Ui.DeploymentSheet.GeneralPage.NameField.Title@]")
  Private ReadOnly Property GeneralPage_DescriptionField As New TextField("[@ManagementService.Ui.DeploymentSheet.GeneralPage.DescriptionField.Title@]")
  ''' <summary>
  ''' The caption column takes the remaining width, and a fixed 20-unit right-aligned column holds
  ''' each row's remove button.
  ''' </summary>
  Private ReadOnly Property GeneralPage_EntitiesTable As New Table({
                                                                   New TableColumn("[@ManagementService.Ui.DeploymentSheet.GeneralPage.EntitiesTable.ItemColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left),
                                                                   New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right)
                                                                   })
  Private ReadOnly Property GeneralPage_AddEntityButton As New Button(Symbol.Add, "[@ManagementService.Ui.DeploymentSheet.GeneralPage.AddEntityButton.Caption@]", "[@ManagementService.Ui.DeploymentSheet.GeneralPage.AddEntityButton.Tooltip@]")

#End Region
#End Region
#Region "Business Logic"
#Region "Supporting Methods"

  ''' <summary>
  ''' Lists every configured profile, sorted by name, using the name as both key and caption and the
  ''' profile object as the tag read back by GetSelectedTag. No item is selected here, so the Okay
  ''' validation rejects the form until the user picks a profile.
  ''' </summary>
  Private Sub LoadSupportingData()

    Me.GeneralPage_ProfileField.Items.Clear()
    For Each qProfile In DeploymentConfiguration.Read.Profiles.OrderBy(Function(pProfile) pProfile.Name)
      Me.GeneralPage_ProfileField.Items.Add(New DropDownItem(qProfile.Name, qProfile.Name, qProfile))
    Next

  End Sub

  ''' <summary>
  ''' Clears all rows and rebuilds one per entity, in list order. Each row's tag is the entity
  ''' itself, and each button cell's key is "Remove"; the cell-button handler relies on both to map
  ''' a click back to a list item.
  ''' </summary>
  Private Sub ReloadEntitiesTable()

    Me.GeneralPage_EntitiesTable.Rows.Clear()
    For Each qEntity In Me.DeployedEntities

      Dim qRow = Me.GeneralPage_EntitiesTable.Rows.AddItem(New TableRow(qEntity))
      qRow.Cells.AddItems(New TableCell() {
                          New TableTextCell(qEntity.GetCaption.GetLocalizedText),
                          New TableButtonCell("Remove", Symbol.Remove, "[@ManagementService.Ui.DeploymentSheet.GeneralPage.EntitiesTable.RemoveButton.Tooltip@]")
                          })

    Next

  End Sub

#End Region

  ''' <summary>
  ''' pSender carries the key of the clicked header button.
  ''' </summary>
  Private Sub DeploymentSheet_HeaderButtonClicked(pSender As String)

    Dim qDeploymentResult As DeploymentResult = Nothing

    Select Case pSender
      Case "Okay"

        ' Validation needs a selected profile, a non-empty name and at least one entity, while the
        ' description may be empty. For example, an empty name shows the warning and returns
        ' without deploying, leaving the sheet open.
        If Me.GeneralPage_ProfileField.GetSelectedTag(Of DeploymentProfile) Is Nothing OrElse
           Me.GeneralPage_NameField.Text = String.Empty OrElse Me.DeployedEntities.Count = 0 Then
          Me.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Warning,
                                                                                    New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.ValidationFailed.Title@]"),
                                                                                    New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.ValidationFailed.Message@]"))))
          Exit Sub
        End If

        Try

          ' The profile is passed by its name rather than as the object.
          qDeploymentResult = DeploymentManager.DeployEntities(Me.GeneralPage_NameField.Text, Me.GeneralPage_DescriptionField.Text, Me.GeneralPage_ProfileField.GetSelectedTag(Of DeploymentProfile).Name, Me.DeployedEntities, False)
          Select Case qDeploymentResult.Type
            ' A result with warnings counts as completed: it shows the same information dialog and
            ' closes the window with a default result.
            Case DeploymentResultType.Success, DeploymentResultType.ContainsWarnings
              Me.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Information,
                                                                                        New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.DeploymentCompleted.Title@]"),
                                                                                        New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.DeploymentCompleted.Message@]"))))
              Me.Window.Close(New Window.WindowResult(Me.Window))
            Case DeploymentResultType.Failed
              ' The result's notifications are exported as an HTML document in the user's language
              ' and offered as a download named after the deployment, for example "Nightly" plus
              ' the HTML extension. The window stays open so the user can change the input and try
              ' again.
              UiServiceRequestContext.InstructFileDownload(Http.HttpFileDownload.CreateFromFile(FileType.HtmlDocument, qDeploymentResult.Notifications.Export(FileType.HtmlDocument, Me.GeneralPage_NameField.Text, ServiceRequestContext.User.Language), Me.GeneralPage_NameField.Text & IoSupporter.GetExtension(FileType.HtmlDocument)))
              Me.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Warning,
                                                                                        New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.DeploymentFailed.Title@]"),
                                                                                        New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.DeploymentFailed.Message@]"))))
          End Select

        Catch qException As DeploymentException

          ' A DeploymentException may carry its own notification; if it has none, a general
          ' exception notification is built from it.
          If qException.Notification Is Nothing Then
            Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateGeneralExceptionNotification(qException)))
          Else
            Me.Page.DisplayNotificationDialog(New NotificationDialog(qException.Notification))
          End If

        Catch qException As CannotDeployToSameInstanceException

          Me.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Warning,
                                                                                    New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.CannotDeployToSameInstance.Title@]"),
                                                                                    New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.CannotDeployToSameInstance.Message@]"))))

        Catch qException As CannotDeployToDifferentVersionException

          ' The message is formatted with this runtime's version caption.
          Me.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Warning,
                                                                                    New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.CannotDeployToDifferentVersion.Title@]"),
                                                                                    New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.CannotDeployToDifferentVersion.Message@]", RuntimeContext.VersionCaption))))

        Catch qException As CannotFindDeploymentProfileException

          ' The message is formatted with the profile name carried by the exception.
          Me.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Warning,
                                                                                    New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.CannotFindDeploymentProfile.Title@]"),
                                                                                    New LocalizableString("[@ManagementService.Ui.DeploymentSheet.Notification.CannotFindDeploymentProfile.Message@]", qException.ProfileName))))

        Catch qException As Exception

          ' VB tests Catch clauses in order, so this catch-all must stay after the specific
          ' deployment exceptions or it would swallow them.
          Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateGeneralExceptionNotification(qException)))

        End Try


      Case "Cancel"
        ' Closes the window without deploying, using a result built with different arguments from
        ' the Okay path's.
        Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, True))
    End Select

  End Sub

  Private Sub GeneralPage_AddEntityButton_Clicked(pSender As String)

    ' Selection takes two steps. The type browser's result tag is a Type, and Report or Task opens
    ' the matching browser limited to the current workspace, whose chosen entity is appended
    ' before the table is rebuilt. Cancelling either step leaves the list unchanged, and any other
    ' type is ignored.
    Me.Page.DisplayWindow(BrowserSheet.CreateDeploymentEntityTypeBrowserWindow(New Window.ClosedEventHandler(
      Sub(pResult)
        If Not pResult.HasBeenCancelled Then
          Select Case pResult.Tag
            Case GetType(Report)
              Me.Page.DisplayWindow(BrowserSheet.CreateReportBrowserWindow({UiServiceRequestContext.Session.CurrentWorkspace}, New Window.ClosedEventHandler(
                Sub(pEntityResult)
                  If Not pEntityResult.HasBeenCancelled Then
                    Me.DeployedEntities.Add(pEntityResult.Tag)
                    Me.ReloadEntitiesTable()
                  End If
                End Sub)))
            Case GetType(Persistency.Entities.Task)
              Me.Page.DisplayWindow(BrowserSheet.CreateTaskBrowserWindow({UiServiceRequestContext.Session.CurrentWorkspace}, New Window.ClosedEventHandler(
                Sub(pEntityResult)
                  If Not pEntityResult.HasBeenCancelled Then
                    Me.DeployedEntities.Add(pEntityResult.Tag)
                    Me.ReloadEntitiesTable()
                  End If
                End Sub)))
          End Select
        End If
      End Sub)))

  End Sub

  Private Sub GeneralPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)

    Select Case pSender
      Case "Remove"
        ' pData identifies the clicked row, and its tag is the entity stored by
        ' ReloadEntitiesTable. That entity is removed from the list and the table is rebuilt.
        Me.DeployedEntities.Remove(Me.GeneralPage_EntitiesTable.GetRow(pData).Tag)
        Me.ReloadEntitiesTable()
    End Select

  End Sub

#End Region

End Class
End Namespace
