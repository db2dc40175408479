' A status view that lists the execution engine's running duties in a table and shows the log of
' one selected duty underneath. The constructor creates three child components in a fixed order:
' timer, executions group, then log group. The component properties find them again by position,
' so that order and the order inside each group must stay in step. ReloadData is the single
' refresh path, run at construction, on each timer tick and after a View Log click; it reconciles
' the existing rows with the engine's status rather than rebuilding the table. Abort actions ask
' for confirmation through a dialog, call the engine, then show an information dialog.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Collections

Namespace Ui
Friend Class ExecutionEngineStatusViewer
  Inherits SizableControl

#Region "Interface"

#Region "Constructor"

  ''' <summary>
  ''' pDisplayScope feeds HasPermission: under DependingOnUserType an administrator sees every
  ''' accessible duty, otherwise only duties the user owns are listed.
  ''' </summary>
  Friend Sub New(pDisplayScope As ExecutionDataDisplayScope)
    _DisplayScope = pDisplayScope
    ' RefreshTimer reads ChildComponents.First, ExecutionsGroup reads index 1 and LogGroup reads
    ' index 2, so reordering these items breaks those properties.
    Me.ChildComponents.AddItems(New Ui.Timer(TimeSpan.FromSeconds(1)),
                                New Ui.Group,
                                New Ui.Group)

    ' The table must stay the group's first component and the button its second. The seven titled
    ' column widths sum to 100 percent. Column index 6 (running time) is rewritten on each reload,
    ' and the two 20-unit columns hold the ViewLog and Abort button cells that
    ' CreateDutyStatusTableRow adds.
    Me.ExecutionsGroup.Components.AddItems(New Ui.Table(
                                                 New Ui.Table.TableColumn("[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.WorkspaceColumn.Title@]", ComponentLength.FromPercentage(15), ControlHorizontalAlignment.Left),
                                                 New Ui.Table.TableColumn("[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.CaptionColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left),
                                                 New Ui.Table.TableColumn("[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.TypeColumn.Title@]", ComponentLength.FromPercentage(10), ControlHorizontalAlignment.Left),
                                                 New Ui.Table.TableColumn("[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.JobNumberColumn.Title@]", ComponentLength.FromPercentage(10), ControlHorizontalAlignment.Left),
                                                 New Ui.Table.TableColumn("[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.UserColumn.Title@]", ComponentLength.FromPercentage(15), ControlHorizontalAlignment.Left),
                                                 New Ui.Table.TableColumn("[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.TriggerColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left),
                                                 New Ui.Table.TableColumn("[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.RunningTimeColumn.Title@]", ComponentLength.FromPercentage(10), ControlHorizontalAlignment.Left),
                                                 New Ui.Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right),
                                                 New Ui.Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right)),
                                               New Ui.Button(Ui.Symbol.Abort,
                                                                    "[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.AbortAllButton.Caption@]",
                                                                    "[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.AbortAllButton.Tooltip@]"))

    Me.LogGroup.Components.Add(New Ui.ExecutionLogViewer)

    ' The timer was created with a one-second interval, so the running times and row set refresh
    ' about once a second.
    Me.RefreshTimer.Enabled = True
    Me.ExecutionsGroup.Height = ComponentLength.FromPercentage(30)
    Me.ExecutionsGroup_CurrentExecutionsTable.Height = ComponentLength.FromPercentage(100)
    ' Starts disabled; ReloadData then enables it whenever at least one row is present.
    Me.ExecutionsGroup_AbortAllButton.Enabled = False
    Me.LogGroup.Height = ComponentLength.FromPercentage(70)
    Me.LogGroup_LogViewer.Height = ComponentLength.FromPercentage(100)
    Me.LogGroup_LogViewer.Width = ComponentLength.FromPercentage(100)

    AddHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_Elapsed
    AddHandler Me.ExecutionsGroup_CurrentExecutionsTable.CellButtonClicked, AddressOf Me.ExecutionsGroup_CurrentExecutionsTable_CellButtonClicked
    AddHandler Me.ExecutionsGroup_AbortAllButton.Clicked, AddressOf Me.ExecutionsGroup_AbortAllButton_Clicked

    ' Fills the table immediately instead of waiting for the first tick.
    Me.ReloadData()
  End Sub

#End Region

#End Region
#Region "Implementation"

#Region "Control"

  Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
    Return ControlStackDirection.Vertical
  End Function

  Protected Overrides Function GetBoxStackSpacing() As Double
    Return 20
  End Function

#End Region
#Region "Methods"

#Region "Content"

  ''' <summary>
  ''' Reconciles the table in three passes: drop rows whose duty is gone, update the running time of
  ''' those that remain, then append rows for duties not yet shown. Finally it refreshes the log
  ''' pane for LogViewerDutyId.
  ''' </summary>
  Private Sub ReloadData()
    Dim lDutyStatuses As IEnumerable(Of Server.Execution.ExecutionDutyStatus) = Nothing

    Dim lOriginalInfos As New Dictionary(Of String, Server.Execution.ExecutionDutyStatus)
    Dim lExistingCurrentRows As New List(Of String)
    Dim lRemainingCurrentRows As New List(Of String)

    ' The LINQ query is deferred, so each For Each over lDutyStatuses below calls GetStatus again
    ' and re-sorts by start time.
    lDutyStatuses = From qStatus As Server.Execution.ExecutionDutyStatus In Runtime.RuntimeContext.ExecutionEngine.GetStatus.DutyStatuses
                    Order By qStatus.StartDateTimeUtc

    For Each lDutyStatus In lDutyStatuses
      lExistingCurrentRows.Add(lDutyStatus.Duty.Id.ToString)
      ' Dictionary.Add throws if two statuses carry the same duty Id.
      lOriginalInfos.Add(lDutyStatus.Duty.Id.ToString, lDutyStatus)
    Next

    ' ToList takes a copy so rows can be removed from the live collection while looping.
    For Each lTableRow In Me.ExecutionsGroup_CurrentExecutionsTable.Rows.ToList
      If lExistingCurrentRows.Contains(lTableRow.Tag) = False Then
        Me.ExecutionsGroup_CurrentExecutionsTable.Rows.Remove(lTableRow)

        ' Key and Tag both hold the duty Id string (see CreateDutyStatusTableRow). Clearing the
        ' selection here makes the log pane empty out further down in this same pass.
        If lTableRow.Key = Me.LogViewerDutyId.ToString Then Me.LogViewerDutyId = Guid.Empty
      End If
    Next

    ' Only rows that survived the removal pass are visited, and their Tags all came from
    ' lExistingCurrentRows, so the lOriginalInfos lookup finds each one.
    For Each lTableRow In Me.ExecutionsGroup_CurrentExecutionsTable.Rows.ToList
      Dim lRunningTimeCell As Ui.Table.TableTextCell

      lRunningTimeCell = lTableRow.Cells(6).CastAs(Of Ui.Table.TableTextCell)
      ' The elapsed time is recomputed from the start time, not incremented. A duty started 1 h 2
      ' min 3 s ago shows "01:02:03"; "hh" is the hours component only, so whole days are not
      ' shown.
      lRunningTimeCell.Text = (DateTime.UtcNow - lOriginalInfos(lTableRow.Tag).StartDateTimeUtc).ToString("hh\:mm\:ss")

      lRemainingCurrentRows.Add(lTableRow.Tag)
    Next

    ' New rows are appended after the existing ones, so earlier rows keep their place and only
    ' each appended batch is in start order. A duty is shown only if the current user HasAccess
    ' and HasPermission allows it.
    For Each lDutyStatus In lDutyStatuses
      If lRemainingCurrentRows.Contains(lDutyStatus.Duty.Id.ToString) = False AndAlso
         lDutyStatus.Duty.HasAccess(Server.Services.ServiceRequestContext.User) AndAlso
         Me.HasPermission(lDutyStatus) Then
        Me.ExecutionsGroup_CurrentExecutionsTable.Rows.Add(Me.CreateDutyStatusTableRow(lDutyStatus))
      End If
    Next

    If Me.ExecutionsGroup_CurrentExecutionsTable.Rows.Count = 0 Then
      Me.ExecutionsGroup_AbortAllButton.Enabled = False
    Else
      Me.ExecutionsGroup_AbortAllButton.Enabled = True
    End If

    ' The title is set to a single space instead of an empty string when no log is selected.
    If Me.LogViewerDutyId = Guid.Empty Then
      Me.LogGroup.Title = " "
      Me.LogGroup_LogViewer.Log = Nothing

    Else
      ' If no current duty matches the selected Id, the title and log are left as they were.
      For Each lDutyStatus In lDutyStatuses
        If lDutyStatus.Duty.Id = Me.LogViewerDutyId Then
          ' Produces titles like "<task> (<type>, Job #7, <user>, <trigger>)". The job number and
          ' user parts are left out when absent.
          Me.LogGroup.Title = $"{lDutyStatus.Duty.Task.Name} (" &
                              LocalizationSupporter.GetExecutionType(lDutyStatus.Duty).GetLocalizedText &
                              If(lDutyStatus.Duty.HasJobNumber, $", Job #{lDutyStatus.Duty.JobNumber.ToString}", String.Empty) &
                              If(lDutyStatus.Duty.GetAssociatedUser Is Nothing, String.Empty, $", {lDutyStatus.Duty.GetAssociatedUser.Name}") &
                              $", {LocalizationSupporter.GetExecutionTrigger(lDutyStatus.Duty).GetLocalizedText})"
          Me.LogGroup_LogViewer.Log = lDutyStatus.Log

          Exit For
        End If
      Next
    End If

    ' Restarting the timer means the next automatic reload comes a full interval after this one,
    ' including reloads caused by a View Log click.
    Me.RefreshTimer.Restart()
  End Sub

  ''' <summary>
  ''' Builds the nine cells in the same order as the constructor's columns; the running-time text
  ''' cell must stay at index 6.
  ''' </summary>
  Private Function CreateDutyStatusTableRow(pDutyStatus As Server.Execution.ExecutionDutyStatus) As Ui.Table.TableRow
    Dim lRowCells As New ObservableList(Of Ui.Table.TableCell)
    Dim lUser As Server.Persistency.Entities.User
    Dim lDuty As Server.Execution.ExecutionDuty
    Dim lRow As Ui.Table.TableRow

    lUser = pDutyStatus.Duty.GetAssociatedUser
    lDuty = pDutyStatus.Duty
    lRowCells.AddItems(New Ui.Table.TableTextCell(lDuty.Task.Workspace.Name),
                       New Ui.Table.TableTextCell(lDuty.Task.Name),
                       New Ui.Table.TableTextCell(LocalizationSupporter.GetExecutionType(pDutyStatus.Duty).GetLocalizedText),
                       New Ui.Table.TableTextCell(If(pDutyStatus.Duty.HasJobNumber, pDutyStatus.Duty.JobNumber.ToString, "-")),
                       New Ui.Table.TableTextCell(If(lUser Is Nothing, "-", lUser.Name)),
                       New Ui.Table.TableTextCell(LocalizationSupporter.GetExecutionTrigger(pDutyStatus.Duty).GetLocalizedText))
    ' "ViewLog" and "Abort" are the names that CellButtonClicked passes as pSender, so they must
    ' match the Select Case in the handler.
    lRowCells.AddItems(New Ui.Table.TableTextCell((DateTime.UtcNow - pDutyStatus.StartDateTimeUtc).ToString("hh\:mm\:ss")),
                       New Ui.Table.TableButtonCell("ViewLog", Ui.Symbol.View, "[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.ViewLogButton.Tooltip@]"),
                       New Ui.Table.TableButtonCell("Abort", Ui.Symbol.Abort, "[@Core.Ui.ExecutionEngineStatusViewer.ExecutionsGroup.Table.AbortButton.Tooltip@]"))
    lDuty = Nothing

    ' ReloadData matches rows to duties through these Key and Tag strings, so both must remain the
    ' duty Id in string form.
    lRow = New Ui.Table.TableRow(pDutyStatus.Duty.Id.ToString, pDutyStatus.Duty.Id.ToString)
    lRow.Cells.AddItems(lRowCells.ToArray)

    Return lRow
  End Function

  ''' <summary>
  ''' Administrators get everything only under DependingOnUserType. In every other case a duty
  ''' qualifies only when it has an owner whose Id equals the current user's Id; a duty with no
  ''' owner is never shown.
  ''' </summary>
  Private Function HasPermission(pDutyStatus As Server.Execution.ExecutionDutyStatus) As Boolean
    If Me.DisplayScope = ExecutionDataDisplayScope.DependingOnUserType AndAlso
       Server.Services.ServiceRequestContext.User.Type = Server.Security.UserType.Administrator Then

      Return True
    Else
      Return (pDutyStatus.Duty.GetOwner IsNot Nothing AndAlso
              pDutyStatus.Duty.GetOwner.Id = Server.Services.ServiceRequestContext.User.Id)
    End If
  End Function
#End Region

#Region "Notifications"

  ''' <summary>
  ''' The four notification factories differ only in type and resource key; each passes no
  ''' localization arguments and two empty strings.
  ''' </summary>
  Private Function CreateReallyAbortExecutionUiNotification() As Data.Notification
    Dim lNotification As Data.Notification

    lNotification = New Data.Notification(Data.Notification.NotificationType.Question,
                                          "Core.Ui.ExecutionEngineStatusViewer.Notification.ReallyAbortExecution",
                                          New LocalizableString() {},
                                          String.Empty,
                                          String.Empty)

    Return lNotification
  End Function

  Private Function CreateExecutionAbortedUiNotification() As Data.Notification
    Dim lNotification As Data.Notification

    lNotification = New Data.Notification(Data.Notification.NotificationType.Information,
                                          "Core.Ui.ExecutionEngineStatusViewer.Notification.ExecutionAborted",
                                          New LocalizableString() {},
                                          String.Empty,
                                          String.Empty)

    Return lNotification
  End Function

  Private Function CreateReallyAbortAllExecutionsUiNotification() As Data.Notification
    Dim lNotification As Data.Notification

    lNotification = New Data.Notification(Data.Notification.NotificationType.Question,
                                          "Core.Ui.ExecutionEngineStatusViewer.Notification.ReallyAbortAllExecutions",
                                          New LocalizableString() {},
                                          String.Empty,
                                          String.Empty)

    Return lNotification
  End Function

  Private Function CreateAllExecutionsAbortedUiNotification() As Data.Notification
    Dim lNotification As Data.Notification

    lNotification = New Data.Notification(Data.Notification.NotificationType.Information,
                                          "Core.Ui.ExecutionEngineStatusViewer.Notification.AllExecutionsAborted",
                                          New LocalizableString() {},
                                          String.Empty,
                                          String.Empty)

    Return lNotification
  End Function

#End Region

#Region "Page"

#Region "ExecutionsGroup"

#Region "CurrentExecutionsTable"

  ''' <summary>
  ''' pSender is the button cell's name and pData is parsed as a duty Guid; a non-Guid string would
  ''' make New Guid throw.
  ''' </summary>
  Private Sub ExecutionsGroup_CurrentExecutionsTable_CellButtonClicked(pSender As String, pData As String)
    Select Case pSender
      Case "ViewLog"
        ' Reloads at once so the log pane switches without waiting for the next tick.
        Me.LogViewerDutyId = New Guid(pData)
        Me.ReloadData()

      Case "Abort"
        Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateReallyAbortExecutionUiNotification,
                                                                 Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                   If pResult.HasBeenCancelled = False Then
                                                                     ' The abort is started but not awaited, so the
                                                                     ' confirmation appears right away and the row
                                                                     ' disappears on a later reload, once the engine no
                                                                     ' longer reports the duty.
                                                                     Runtime.RuntimeContext.ExecutionEngine.AbortDutyAsync(New Guid(pData))

                                                                     Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateExecutionAbortedUiNotification))
                                                                   End If
                                                                 End Sub))
    End Select
  End Sub

#End Region

#Region "RefreshTimer"

  ''' <summary>
  ''' Each tick runs the full reconciliation; ReloadData restarts the timer at its end.
  ''' </summary>
  Private Sub RefreshTimer_Elapsed()
    Me.ReloadData()
  End Sub

#End Region

#Region "AbortAllButton"
  ''' <summary>
  ''' Asks for confirmation first; nothing is aborted if the dialog is cancelled.
  ''' </summary>
  Private Sub ExecutionsGroup_AbortAllButton_Clicked(pSender As String)
    Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateReallyAbortAllExecutionsUiNotification,
                                                             Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                               If pResult.HasBeenCancelled = False Then
                                                                 Dim lExecutionEngineStatus As Server.Execution.ExecutionEngineStatus

                                                                 ' A new status is read at confirmation time. The
                                                                 ' duties aborted are all those the user HasAccess to
                                                                 ' and HasPermission allows at that moment, which can
                                                                 ' differ from the rows on screen.
                                                                 lExecutionEngineStatus = Runtime.RuntimeContext.ExecutionEngine.GetStatus

                                                                 For Each lDutyStatus In lExecutionEngineStatus.DutyStatuses
                                                                   If lDutyStatus.Duty.HasAccess(Server.Services.ServiceRequestContext.User) AndAlso
                                                                      Me.HasPermission(lDutyStatus) Then
                                                                     ' Each abort is started without waiting, so the
                                                                     ' aborts run alongside one another and the final
                                                                     ' notification does not mean they have completed.
                                                                     Runtime.RuntimeContext.ExecutionEngine.AbortDutyAsync(lDutyStatus.Duty.Id)
                                                                   End If
                                                                 Next
                                                                 lExecutionEngineStatus = Nothing

                                                                 Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateAllExecutionsAbortedUiNotification))
                                                               End If
                                                             End Sub))
  End Sub
#End Region

#End Region

#End Region

#End Region

#End Region

#Region "Components"

#Region "ExecutionsGroup"

  ''' <summary>
  ''' Positional lookups that depend on the constructor's order: the table first, the abort-all
  ''' button second.
  ''' </summary>
  Private ReadOnly Property ExecutionsGroup_CurrentExecutionsTable As Ui.Table
    Get
      Return Me.ExecutionsGroup.Components.First.CastAs(Of Ui.Table)
    End Get
  End Property

  Private ReadOnly Property ExecutionsGroup_AbortAllButton As Ui.Button
    Get
      Return Me.ExecutionsGroup.Components(1).CastAs(Of Ui.Button)
    End Get
  End Property

#End Region

#End Region
#Region "Properties"

#Region "Components"

  ''' <summary>
  ''' The timer is ChildComponents item 0, the executions group item 1 and the log group item 2,
  ''' matching the constructor.
  ''' </summary>
  Private ReadOnly Property RefreshTimer As Ui.Timer
    Get
      Return Me.ChildComponents.First.CastAs(Of Ui.Timer)
    End Get
  End Property

  Private ReadOnly Property ExecutionsGroup As Ui.Group
    Get
      Return Me.ChildComponents(1).CastAs(Of Ui.Group)
    End Get
  End Property

  Private ReadOnly Property LogGroup As Ui.Group
    Get
      Return Me.ChildComponents(2).CastAs(Of Ui.Group)
    End Get
  End Property

  Private ReadOnly Property LogGroup_LogViewer As Ui.ExecutionLogViewer
    Get
      Return Me.LogGroup.Components.First.CastAs(Of Ui.ExecutionLogViewer)
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Guid.Empty means no duty log is selected; it is set by a View Log click and cleared when that
  ''' duty's row is removed.
  ''' </summary>
  Private Property LogViewerDutyId As Guid = Guid.Empty
  ''' <summary>
  ''' The initializer value is replaced by the constructor argument, since a ReadOnly
  ''' auto-property's backing field can be assigned in Sub New.
  ''' </summary>
  Private ReadOnly Property DisplayScope As ExecutionDataDisplayScope = ExecutionDataDisplayScope.DependingOnUserType

#End Region

End Class
End Namespace
