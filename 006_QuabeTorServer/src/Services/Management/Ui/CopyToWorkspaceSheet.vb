' A dialog that lets the user choose entities in a source workspace and copy them into another
' workspace through the Publisher. The constructor builds one page with a target-workspace
' dropdown, an overwrite checkbox, a table of chosen entities and an add button, then fills the
' dropdown. Entities come in through a two-step browser chain (pick a type, then an entity of that
' type from the source workspace) and go out through each row's remove button. After every add or
' remove, the table is rebuilt from the CopiedEntities list. Pressing Okay validates the input and
' publishes with a policy chosen by the checkbox, then shows success, missing references, existing
' entities or an exception in a notification dialog. Of the Okay outcomes, only success closes the
' window.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Publishing
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  ''' <summary>
  ''' The window closes in only two places: the Okay path after a successful publish, and the Cancel
  ''' path.
  ''' </summary>
  Class CopyToWorkspaceSheet
    Inherits WindowSheet

    ''' <summary>
    ''' Assigned once in the constructor and never replaced. Its Id is excluded from the target
    ''' list, and every entity browser is limited to this workspace.
    ''' </summary>
    Private _SourceWorkspace As Workspace = Nothing
    ''' <summary>
    ''' The entities chosen for copying. It is the only state behind the table: rows are rebuilt
    ''' from it and carry its items as their Tag, and it is handed to Publisher.Publish as is.
    ''' </summary>
    Private _CopiedEntities As New EntityList(Of WorkspaceEntity)

    ''' <summary>
    ''' Any entity chosen is picked from pSourceWorkspace, so it must be non-null;
    ''' LoadSupportingData reads its Id at the end of this constructor.
    ''' </summary>
    Friend Sub New(pSourceWorkspace As Workspace)
      MyBase.New(Symbol.CopyToWorkspace, "[@ManagementService.Ui.CopyToWorkspaceSheet.Title@]")

      Me._SourceWorkspace = pSourceWorkspace

      With Me.Pages.AddItem(New SheetPage("[@ManagementService.Ui.CopyToWorkspaceSheet.GeneralPage.Title@]")).Components _
        .AddItem(New Group).CastAs(Of Group).Components

        .Add(Me.GeneralPage_TargetWorkspaceField)
        .Add(Me.GeneralPage_AllowOverwriteField)
        .Add(Me.GeneralPage_EntitiesTable)
        ' pData identifies the clicked row. That row's Tag is the WorkspaceEntity set in
        ' ReloadEntitiesTable, so the entity is removed from the list first and the table is then
        ' redrawn from the list.
        AddHandler Me.GeneralPage_EntitiesTable.CellButtonClicked, Sub(pSender As String, pData As String)
                                                                     Select Case pSender
                                                                       Case "Remove" : Me.CopiedEntities.Remove(Me.GeneralPage_EntitiesTable.GetRow(pData).Tag)
                                                                                       Me.ReloadEntitiesTable()
                                                                     End Select
                                                                   End Sub
        .Add(Me.GeneralPage_AddEntityButton)
        AddHandler Me.GeneralPage_AddEntityButton.Clicked, AddressOf Me.GeneralPage_AddEntityButton_Clicked

      End With
      Me.SelectedPage = Me.Pages.First

      ' The Key values "Okay" and "Cancel" are the strings matched in
      ' CopyToWorkspaceSheet_HeaderButtonClicked. Changing one without the other makes that button
      ' do nothing.
      Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.CopyToWorkspaceSheet.HeaderButton.Okay.Tooltip@]"))
      Me.HeaderButtons.Last.Key = "Okay"
      Me.HeaderButtons.Add(New Button(Symbol.Cancel, "[@ManagementService.Ui.CopyToWorkspaceSheet.HeaderButton.Cancel.Tooltip@]"))
      Me.HeaderButtons.Last.Key = "Cancel"
      AddHandler Me.HeaderButtonClicked, AddressOf Me.CopyToWorkspaceSheet_HeaderButtonClicked

      ' Runs last because it needs _SourceWorkspace to be set.
      Me.LoadSupportingData()
    End Sub

    Private Sub LoadSupportingData()
      With Me.GeneralPage_TargetWorkspaceField
        .Items.Clear()
        ' Lists every workspace ordered by name and skips the source. For example, with workspaces
        ' Alpha, Beta and Gamma and source Beta, the dropdown offers Alpha then Gamma. Each item's
        ' tag is the Workspace object itself, which the Okay handler reads back.
        For Each lWorkspace As Workspace In RuntimeContext.Repository.QueryEntities(Of Workspace).Select(Function(qWorkspace) qWorkspace).OrderBy(Function(qWorkspace) qWorkspace.Name)
          If lWorkspace.Id <> Me.SourceWorkspace.Id Then .Items.Add(New DropDownInput.DropDownItem(lWorkspace.Id.ToString, lWorkspace.Name, lWorkspace))
        Next
      End With
    End Sub

    ''' <summary>
    ''' Clears all rows and rebuilds them from CopiedEntities. Call it after every change to that
    ''' list, otherwise the table and the list drift apart.
    ''' </summary>
    Private Sub ReloadEntitiesTable()
      With Me.GeneralPage_EntitiesTable.Rows
        .Clear()
        For Each lWorkspaceEntity As WorkspaceEntity In Me.CopiedEntities
          ' Each row holds exactly two cells, in the order of the two columns declared on
          ' GeneralPage_EntitiesTable. The button's "Remove" key is the sender the row handler in
          ' the constructor matches.
          .AddItem(New Table.TableRow(lWorkspaceEntity)).Cells.AddItems(New Table.TableTextCell(lWorkspaceEntity.GetCaption.GetLocalizedText, False),
                                                                        New Table.TableButtonCell("Remove", Symbol.Remove, "[@ManagementService.Ui.CopyToWorkspaceSheet.GeneralPage.EntitiesTable.RemoveButton.Tooltip@]"))
        Next
      End With
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    ''' <summary>
    ''' Carries the exception message and stack trace so the failure can be inspected in the dialog.
    ''' </summary>
    Private Function CreateCopyingExceptionUiNotification(pException As Exception) As Notification
      Return New Notification(Notification.NotificationType.Exception,
                                                      "ManagementService.Ui.CopyToWorkspaceSheet.Notification.CopyException",
                                                      {},
                                                      pException.Message,
                                                      NotificationSupporter.GetStackTrace(pException))
    End Function

    Private Function CreateCopyingSuccessfulUiNotification() As Notification
      Return New Notification(Notification.NotificationType.Information,
                                "ManagementService.Ui.CopyToWorkspaceSheet.Notification.CopiedSuccessfully",
                                {},
                                String.Empty,
                                String.Empty)
    End Function

    ''' <summary>
    ''' One item per entity reported as already present in the target, listed by caption.
    ''' </summary>
    Private Function CreateExistingEntitiesUiNotification(pExistingEntities As IEnumerable(Of RootEntity)) As Notification
      Dim lNotification As Notification = Nothing

      lNotification = New Notification(Notification.NotificationType.Warning,
                                       "ManagementService.Ui.CopyToWorkspaceSheet.Notification.ExistingEntities",
                                       {},
                                       String.Empty,
                                       String.Empty)

      For Each lEntity As RootEntity In pExistingEntities
        lNotification.Items.Add(New NotificationItem(lEntity.GetCaption))
      Next

      Return lNotification
    End Function

    ''' <summary>
    ''' One item per referenced entity reported missing, listed by caption.
    ''' </summary>
    Private Function CreateMissingReferencesUiNotification(pMissingReferences As IEnumerable(Of RootEntity)) As Notification
      Dim lNotification As Notification = Nothing

      lNotification = New Notification(Notification.NotificationType.Warning,
                                       "ManagementService.Ui.CopyToWorkspaceSheet.Notification.MissingReferences",
                                       {},
                                       String.Empty,
                                       String.Empty)

      For Each lEntity As RootEntity In pMissingReferences
        lNotification.Items.Add(New NotificationItem(lEntity.GetCaption))
      Next

      Return lNotification
    End Function

#Region "Controls"
    Private ReadOnly Property GeneralPage_TargetWorkspaceField As New DropDownField("[@ManagementService.Ui.CopyToWorkspaceSheet.GeneralPage.TargetWorkspaceField.Title@]")

    Private ReadOnly Property GeneralPage_AllowOverwriteField As New CheckboxField("[@ManagementService.Ui.CopyToWorkspaceSheet.GeneralPage.AllowOverwriteField.Title@]")

    ''' <summary>
    ''' A caption column at 100% width and a 20-unit centred column for the remove button. The cell
    ''' order in ReloadEntitiesTable has to match.
    ''' </summary>
    Private ReadOnly Property GeneralPage_EntitiesTable As New Table(New Table.TableColumn("[@ManagementService.Ui.CopyToWorkspaceSheet.GeneralPage.EntitiesTable.ItemColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left),
                                                              New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
    Private ReadOnly Property GeneralPage_AddEntityButton As New Button(Symbol.Add,
                                                                 "[@ManagementService.Ui.CopyToWorkspaceSheet.GeneralPage.AddEntityButton.Caption@]",
                                                                 "[@ManagementService.Ui.CopyToWorkspaceSheet.GeneralPage.AddEntityButton.Tooltip@]")
#End Region

    Friend ReadOnly Property SourceWorkspace As Workspace
      Get
        Return Me._SourceWorkspace
      End Get
    End Property

    Private ReadOnly Property CopiedEntities As EntityList(Of WorkspaceEntity)
      Get
        Return Me._CopiedEntities
      End Get
    End Property

    ''' <summary>
    ''' Dispatches on the button Key set in the constructor.
    ''' </summary>
    Private Sub CopyToWorkspaceSheet_HeaderButtonClicked(pSender As String)
      Select Case pSender
        Case "Okay"
          ' Validation requires a selected target (a Nothing tag counts as no selection) and at
          ' least one entity. If it fails, only a warning is shown and nothing is published.
          If Me.GeneralPage_TargetWorkspaceField.GetSelectedTag(Of Workspace)(Nothing) Is Nothing OrElse Me.CopiedEntities.Count = 0 Then
            Me.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Warning,
                                                                                      New LocalizableString("[@ManagementService.Ui.CopyToWorkspaceSheet.Notification.ValidationFailed.Title@]"),
                                                                                      New LocalizableString("[@ManagementService.Ui.CopyToWorkspaceSheet.Notification.ValidationFailed.Message@]")))
                                             )
          Else

            Dim lTargetWorkspace As Workspace = Me.GeneralPage_TargetWorkspaceField.GetSelectedTag(Of Workspace)(Nothing)

            Dim lPublishingResult As PublisherResult = Nothing
            Try
              ' The target is passed by Name, not by the Workspace object. A checked box selects
              ' InternalCopyWithOverwrite, an unchecked one InternalCopyWithoutOverwrite.
              lPublishingResult = Publisher.Publish(Me.CopiedEntities, lTargetWorkspace.Name, If(Me.GeneralPage_AllowOverwriteField.Checked, PublisherPolicy.InternalCopyWithOverwrite, PublisherPolicy.InternalCopyWithoutOverwrite), Nothing)

              If lPublishingResult.Success Then
                ' The window is not closed right away. The dialog is given a callback that closes
                ' it, so the close is tied to the success dialog.
                Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateCopyingSuccessfulUiNotification, ,, Sub()
                                                                                                                        Me.Window.Close(New Window.WindowResult(Me.Window))
                                                                                                                      End Sub))
              Else
                ' When publishing fails, missing references are reported in preference to existing
                ' entities, so at most one warning dialog appears per attempt.
                If lPublishingResult.MissingReferences.Count > 0 Then
                  Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateMissingReferencesUiNotification(lPublishingResult.MissingReferences)))
                ElseIf lPublishingResult.ExistingEntities.Count > 0 Then
                  Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateExistingEntitiesUiNotification(lPublishingResult.ExistingEntities)))
                End If
              End If

            Catch lEx As Exception
              ' Any exception raised while publishing or building the result dialogs lands here.
              ' The window stays open, so the user can change the selection and retry.
              Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateCopyingExceptionUiNotification(lEx)))
            End Try

          End If

        ' Closes with a WindowResult built with extra arguments, unlike the plain result used
        ' after a successful copy.
        Case "Cancel" : Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, True))

      End Select
    End Sub

    ''' <summary>
    ''' The first browser returns the chosen entity type as a Type in its Tag. Select Case compares
    ''' that Type against the four supported ones, and any other type opens nothing. Cancelling
    ''' either browser leaves CopiedEntities unchanged. A confirmed pick is appended and the table
    ''' redrawn.
    ''' </summary>
    Private Sub GeneralPage_AddEntityButton_Clicked(pSender As String)
      Me.Page.DisplayWindow(BrowserSheet.CreateCopyToWorkspaceEntityTypeBrowserWindow(Sub(pResult As Window.WindowResult)
                                                                                        If Not pResult.HasBeenCancelled Then
                                                                                          Select Case pResult.Tag
                                                                                            Case GetType(Datasource)
                                                                                              ' Passing an array that contains only the source
                                                                                              ' workspace restricts the selectable entities to
                                                                                              ' that workspace. The same applies to the report,
                                                                                              ' task and value-table browsers below.
                                                                                              Me.Page.DisplayWindow(BrowserSheet.CreateDatasourceBrowserWindow({Me.SourceWorkspace}, Sub(pEntityResult As Window.WindowResult)
                                                                                                                                                                                       If Not pEntityResult.HasBeenCancelled Then
                                                                                                                                                                                         Me.CopiedEntities.Add(pEntityResult.Tag)
                                                                                                                                                                                         Me.ReloadEntitiesTable()
                                                                                                                                                                                       End If
                                                                                                                                                                                     End Sub))
                                                                                            Case GetType(Report)
                                                                                              Me.Page.DisplayWindow(BrowserSheet.CreateReportBrowserWindow({Me.SourceWorkspace}, Sub(pEntityResult As Window.WindowResult)
                                                                                                                                                                                   If Not pEntityResult.HasBeenCancelled Then
                                                                                                                                                                                     Me.CopiedEntities.Add(pEntityResult.Tag)
                                                                                                                                                                                     Me.ReloadEntitiesTable()
                                                                                                                                                                                   End If
                                                                                                                                                                                 End Sub))
                                                                                            Case GetType([Task])
                                                                                              Me.Page.DisplayWindow(BrowserSheet.CreateTaskBrowserWindow({Me.SourceWorkspace}, Sub(pEntityResult As Window.WindowResult)
                                                                                                                                                                                 If Not pEntityResult.HasBeenCancelled Then
                                                                                                                                                                                   Me.CopiedEntities.Add(pEntityResult.Tag)
                                                                                                                                                                                   Me.ReloadEntitiesTable()
                                                                                                                                                                                 End If
                                                                                                                                                                               End Sub))
                                                                                            Case GetType(ValueTable)
                                                                                              Me.Page.DisplayWindow(BrowserSheet.CreateValueTableBrowserWindow({Me.SourceWorkspace}, Sub(pEntityResult As Window.WindowResult)
                                                                                                                                                                                       If Not pEntityResult.HasBeenCancelled Then
                                                                                                                                                                                         Me.CopiedEntities.Add(pEntityResult.Tag)
                                                                                                                                                                                         Me.ReloadEntitiesTable()
                                                                                                                                                                                       End If
                                                                                                                                                                                     End Sub))
                                                                                          End Select
                                                                                        End If
                                                                                      End Sub))
    End Sub
  End Class

End Namespace
