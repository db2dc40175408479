' Lists every stored task in a sortable table for the management UI and turns the table's row
' buttons into actions on the task. The constructor fills the table at once, and
' ReloadEntitiesTable runs again after any change that alters the list. CreateTableColumns and
' ReloadEntitiesTable must stay in step: both add the administrator-only authorization entry under
' the same user-type check, so each row has as many cells as there are columns. Each button cell
' carries a key, and ListPage_EntitiesTable_CellButtonClicked dispatches on it. It handles
' copying, starting, datasource replacement and authorizations here, and passes Edit, Delete,
' ViewDependencies and any other key to the base class.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Services.Management.Ui
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Table

Imports IOFile = System.IO.File
Imports SystemTask = System.Threading.Tasks.Task

Namespace Services.Management.Ui

    ''' <summary>
    ''' Manage of task entities.
    ''' </summary>
    Friend Class TasksSheet : Inherits EntityListSheet(Of Task)

#Region "Constructors"

        Friend Sub New()
            MyBase.New(QuabeTor.Server.Ui.Symbol.Task, "[@ManagementService.Ui.TasksSheet.Title@]", ManagementService.EntityWindowManager)
            ' The table is populated during construction, so the sheet never shows an empty list
            ' before its first reload.
            ReloadEntitiesTable()
        End Sub

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Three text columns share the width as 40 + 30 + 30 = 100 percent, followed by fixed
        ''' 20-unit button columns. A non-administrator gets 3 + 6 = 9 columns and an administrator
        ''' 3 + 7 = 10, matching the cells added per row.
        ''' </summary>
        Protected Overrides Function CreateTableColumns() As IEnumerable(Of TableColumn)

            Dim vTableColumns As New List(Of TableColumn)
            With vTableColumns
                .Add(New TableColumn("[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.NameColumn.Title@]", ComponentLength.FromPercentage(40), ControlHorizontalAlignment.Left, True))
                .Add(New TableColumn("[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.LastExecutionColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Right, True))
                .Add(New TableColumn("[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.NextExecutionColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Right, True))
                .Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))   ' Edit task
                .Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))   ' Create a copy of the task
                .Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))   ' Start task
                .Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))   ' Replace datasource
                .Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))
                ' This condition must agree with the one in ReloadEntitiesTable, or rows and
                ' columns would differ in count.
                If ServiceRequestContext.User.Type = UserType.Administrator Then
                    .Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))   ' Manage authorizations
                End If
                .Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))   ' View dependencies
            End With

            Return vTableColumns.ToArray()

        End Function

        ''' <summary>
        ''' Offers a single toolbar button, which opens the base class's create-entity window.
        ''' </summary>
        Protected Overrides Function CreateButtons() As IEnumerable(Of Button)

            Dim vCreateButton As Button

            Dim vButtons = New List(Of Button)

            vCreateButton = New Button(QuabeTor.Server.Ui.Symbol.Create, "[@ManagementService.Ui.TasksSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.TasksSheet.ListPage.CreateButton.Tooltip@]")
            vButtons.Add(vCreateButton)
            AddHandler vCreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked

            Return vButtons

        End Function

        ''' <summary>
        ''' Rebuilds the whole table from the repository rather than patching rows, so new, copied
        ''' or renamed tasks land in name order.
        ''' </summary>
        Protected Overrides Sub ReloadEntitiesTable()

            With ListPage_EntitiesTable.Rows

                .Clear()

                ' Queries all tasks without filtering and sorts them by Name. Each row is built
                ' with its task entity.
                For Each vTask In RuntimeContext.Repository.QueryEntities(Of Task)().Select(Function(qTask) qTask).OrderBy(Function(qTask) qTask.Name)
                    ' Each text cell gets a display string plus a second value. For the date
                    ' columns that value is the local DateTime itself, which keeps the column's
                    ' value chronological instead of string-based.
                    With .AddItem(New TableRow(vTask)).Cells
                        .AddItems(
                        {
                        New TableTextCell(vTask.Name, vTask.Name),
                        New TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(vTask.LastExecutionDateTimeUtc), " "), ServiceRequestContext.User.ConvertUtcToLclDateTime(vTask.LastExecutionDateTimeUtc)),
                        New TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(vTask.GetNextPlannedExecutionDateTimeUtc()), " "), ServiceRequestContext.User.ConvertUtcToLclDateTime(vTask.GetNextPlannedExecutionDateTimeUtc())),
                        New TableButtonCell("Edit", QuabeTor.Server.Ui.Symbol.Edit, "[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.EditButton.Tooltip@]"),            ' Edit task
                        New TableButtonCell("CreateCopy", QuabeTor.Server.Ui.Symbol.Clone, "[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.CreateCopyButton.Tooltip@]"),     ' Create a copy of the task
                        New TableButtonCell("Start", QuabeTor.Server.Ui.Symbol.Start, "[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.StartButton.Tooltip@]"),         ' Start task
                        New TableButtonCell("ReplaceDatasource", QuabeTor.Server.Ui.Symbol.Datasource, "[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.ReplaceDatasourceButton.Tooltip@]") ' Replace datasource
                        }
                        )
                        ' Inserting the authorization cell only for administrators keeps the row's
                        ' cell count equal to the column count chosen in CreateTableColumns.
                        If ServiceRequestContext.User.Type = UserType.Administrator Then
                            .Add(New TableButtonCell("ManageAuthorizations", QuabeTor.Server.Ui.Symbol.Authorization, "[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.ManageAuthorizationsButton.Tooltip@]"))   ' Manage authorizations
                        End If
                        ' Delete and ViewDependencies have no case in this class's click handler,
                        ' so the base class handles them.
                        .AddItems(
                        {
                        New TableButtonCell("Delete", QuabeTor.Server.Ui.Symbol.Delete, "[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.DeleteButton.Tooltip@]"),      ' Delete object 
                        New TableButtonCell("ViewDependencies", QuabeTor.Server.Ui.Symbol.Dependencies, "[@ManagementService.Ui.TasksSheet.ListPage.TasksTable.ViewDependenciesButton.Tooltip@]")  ' View dependencies
                        }
                        )
                    End With
                Next
            End With

        End Sub

#End Region

#Region "Privates methods"

        ''' <summary>
        ''' Builds an information notice from a localization key with an empty argument array, since
        ''' the message needs no values.
        ''' </summary>
        Private Function CreateTaskExecutionRequestedUiNotification() As Notification
            Return New Notification(Notification.NotificationType.Information,
                                    "ManagementService.Ui.TasksSheet.Notification.TaskExecutionRequested",
                                    New LocalizableString() {})
        End Function

#End Region

#Region "List page handlers"

        ''' <summary>
        ''' pSender is the key given to the TableButtonCell, and pData is parsed as a task Guid. A
        ''' value that is not a valid Guid string makes New Guid throw before any lookup.
        ''' </summary>
        Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)

            Select Case pSender

                Case "CreateCopy"

                    ' Works on a copy, so the original task is left untouched.
                    Dim vTask As Task = RuntimeContext.Repository.QueryEntity(Of Task)(New Guid(pData)).GetCopy

                    With vTask
                        ' Appends "_Copy_" and the current local time as year, month and day, then
                        ' 24-hour hour and minute, then seconds. Copies made at different times
                        ' therefore get different names.
                        .Name += "_Copy_" & Date.Now.ToString("yyyyMMdd_HHmm_ss")
                        ' The copy's last-execution time is set to a fixed value derived from
                        ' Date.MaxValue, not the value copied from the source task.
                        .LastExecutionDateTimeUtc = DateTimeSupporter.GetNeutralDateTime(Date.MaxValue)
                    End With

                    ' Persist comes before the reload so the new copy is part of the requery.
                    vTask.Persist()
                    ReloadEntitiesTable()

                Case "Start"

                    ' Starting does not run the task here. It persists an ExecuteTaskRequest
                    ' recording the current user, the management-service origin and the task.
                    Dim vPersistencyResult = New ExecuteTaskRequest() With {
                        .User = ServiceRequestContext.User,
                        .Origin = Persistency.Entities.Request.RequestOrigin.ManagementService,
                        .Task = RuntimeContext.Repository.QueryEntity(Of Task)(New Guid(pData))
                    }.Persist()

                    ' Only a successful persist shows the "execution requested" notice. A failed
                    ' persist shows nothing from this method.
                    If vPersistencyResult.Success Then
                        Page.DisplayNotificationDialog(New NotificationDialog(CreateTaskExecutionRequestedUiNotification()))
                    End If

                Case "ReplaceDatasource"

                    ' The callback runs when the ReplaceDatasourceSheet window closes. A cancelled
                    ' window changes nothing.
                    Page.DisplayWindow(New Window(New ReplaceDatasourceSheet(),
                                                  Sub(pResult As Window.WindowResult)

                                                      Dim vNewAndReplacedDatasources As Tuple(Of Datasource, Datasource) = Nothing

                                                      If Not (pResult.HasBeenCancelled) Then

                                                          ' The task is reloaded inside the callback, at close
                                                          ' time, not captured when the window opened.
                                                          Dim vTask As Task = RuntimeContext.Repository.QueryEntity(Of Task)(New Guid(pData))

                                                          ' The window's Tag must hold a Tuple(Of Datasource,
                                                          ' Datasource). Item1 and Item2 are passed to
                                                          ' ReplaceReferences in that order.
                                                          vNewAndReplacedDatasources = pResult.Tag
                                                          vTask.ReplaceReferences(vNewAndReplacedDatasources.Item1, vNewAndReplacedDatasources.Item2)

                                                          ' The confirmation appears only when
                                                          ' UiSupporter.PersistEntity reports success. The
                                                          ' table is not reloaded, since name and dates are
                                                          ' unchanged by this step.
                                                          If UiSupporter.PersistEntity(vTask) Then
                                                              Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Information,
                                                                                                                                     "[@ManagementService.Ui.ReportsSheet.Notification.DatasourcesReplaced.Title@]",
                                                                                                                                     "[@ManagementService.Ui.ReportsSheet.Notification.DatasourcesReplaced.Message@]")))
                                                          End If
                                                      End If
                                                  End Sub))
                Case "ManageAuthorizations"

                    ' This opens without a result callback. Only administrators get this button.
                    Page.DisplayWindow(New Window(New TaskAuthorizationsSheet(RuntimeContext.Repository.QueryEntity(Of Task)(New Guid(pData)))))

                Case Else
                    MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
            End Select

        End Sub

        ''' <summary>
        ''' The sender argument is ignored. Every click opens the base class's create window.
        ''' </summary>
        Private Sub ListPage_CreateButton_Clicked(pSender As String)
            DisplayCreateEntityWindow()
        End Sub

#End Region

    End Class

End Namespace
