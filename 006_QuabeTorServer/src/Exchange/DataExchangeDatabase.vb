' Writes execution outcomes and e-mailed report records into an external exchange database through
' connection and transaction primitives that derived classes supply. WriteResult flattens one
' ExecutionResult into a single Executions row, choosing columns by the runtime type of its duty
' and request. It then adds one ExecutionLogEntries row per log entry, linked by a fresh execution
' id. WriteTrackedEMailedReports resolves report, task and workspace ids to names and inserts one
' EMailedReports row per record. Both writers follow the same order: Open, BeginTransaction,
' commands, then Commit or Rollback, and Close last in every case.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Foundation
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Namespace Exchange

    ''' <summary>
    ''' Derived classes supply the connection and the transaction. This base class builds only the
    ''' SQL text and the parameter values, so the six abstract members must work as one
    ''' connection-scoped unit of work.
    ''' </summary>
    Friend MustInherit Class DataExchangeDatabase

      ''' <summary>
      ''' Each writer calls Open first and Close in a Finally block, so an implementation may hold
      ''' one connection for the span of a single writer call.
      ''' </summary>
      Protected MustOverride Sub Open()

      Protected MustOverride Sub Close()

      ''' <summary>
      ''' Every ExecuteCommand issued by a writer runs between this call and either
      ''' CommitTransaction or RollbackTransaction, so all of a writer's inserts are kept together
      ''' or discarded together.
      ''' </summary>
      Protected MustOverride Sub BeginTransaction()

      Protected MustOverride Sub CommitTransaction()

      Protected MustOverride Sub RollbackTransaction()

      ''' <summary>
      ''' The SQL text uses @-prefixed placeholders, while the dictionary keys carry the same names
      ''' without the @, so the implementation must map one form onto the other.
      ''' </summary>
      Protected MustOverride Sub ExecuteCommand(ByVal pSql As String, ByVal pParameters As Dictionary(Of String, Object))

      #Region "Writing"

      ''' <summary>
      ''' Builds all Executions values first, then writes the execution row and its log rows in one
      ''' transaction. If a log insert fails, the execution row is rolled back too, so no execution
      ''' is left without its log.
      ''' </summary>
      Friend Sub WriteResult(ByVal pResult As ExecutionResult, ByVal pDictionary As LanguageDictionary)

        ' A new id is made on every call, so writing the same result twice yields two separate
        ' executions. Each log row stores this same id as a string to link back to its execution.
        Dim vExecutionId As Guid = Guid.NewGuid
        Dim vSql As String = String.Empty
        Dim vParameters As New Dictionary(Of String, Object)
        ' Reset to 0 before the loop and incremented before each insert, so stored Order values
        ' run 1, 2, 3 in the order GetEntries returns them.
        Dim vEntryOrder As Integer = Integer.MinValue

        'Prepare SQL command for writing execution information
        vSql = "INSERT INTO Executions VALUES(@ExecutionId,
                                                  @StartDateTimeUtc,
                                                  @EndDateTimeUtc,
                                                  @Result,
                                                  @ExecutionType,
                                                  @ExecutionTrigger,
                                                  @WorkspaceName,
                                                  @TaskName,
                                                  @ReportName,
                                                  @ExportDatasource,
                                                  @ExportDatasourceObject,
                                                  @SubscriptionType,
                                                  @SubscriptionName,
                                                  @SubscriptionUser,
                                                  @AlertName,
                                                  @AlertUser,
                                                  @RequestedByUser,
                                                  @NumberOfCreatedReportDocuments,
                                                  @JobNumber)"

        ' The INSERT has no column list, so every one of the 19 placeholders needs a value in each
        ' branch, and the table's column order must match the VALUES order.
        With vParameters
          .Add("ExecutionId", vExecutionId.ToString)
          .Add("StartDateTimeUtc", pResult.StartDateTimeUtc)
          .Add("EndDateTimeUtc", pResult.EndDateTimeUtc)
          ' The result type is stored as localized caption text rather than as the enum name, so
          ' the stored text depends on the language of pDictionary.
          .Add("Result", LocalizationSupporter.GetEnumValueCaption(pResult.Type).GetLocalizedText(pDictionary))

          ' Matching compares exact runtime types, so a subclass of one of these duty types
          ' matches none of the cases.
          Select Case pResult.Duty.GetType
            Case Is = GetType(ScheduledTaskExecutionDuty)
              .Add("ExecutionType", pDictionary.Localize("[@Core.Phrase.Execution.Type.Task@]"))
              .Add("ExecutionTrigger", pDictionary.Localize("[@Core.Phrase.Execution.TriggerType.ExecutionPlan@]"))
              .Add("WorkspaceName", pResult.Duty.Task.Workspace.Name)
              .Add("TaskName", pResult.Duty.Task.Name)
              ' Columns that do not apply to this duty kind get Nothing, which keeps the parameter
              ' set complete for the positional INSERT.
              .Add("ReportName", Nothing)
              .Add("ExportDatasource", Nothing)
              .Add("ExportDatasourceObject", Nothing)
              .Add("SubscriptionType", Nothing)
              .Add("SubscriptionName", Nothing)
              .Add("SubscriptionUser", Nothing)
              .Add("AlertName", Nothing)
              .Add("AlertUser", Nothing)
              .Add("RequestedByUser", Nothing)

            Case Is = GetType(ScheduledAlertExecutionDuty)
              .Add("ExecutionType", pDictionary.Localize("[@Core.Phrase.Execution.Type.Alert@]"))
              .Add("ExecutionTrigger", pDictionary.Localize("[@Core.Phrase.Execution.TriggerType.ExecutionPlan@]"))
              ' For alerts, the workspace, name and owner all come from the duty's Alert, and the
              ' task, report and subscription columns stay empty.
              .Add("WorkspaceName", pResult.Duty.CastAs(Of ScheduledAlertExecutionDuty).Alert.Workspace.Name)
              .Add("TaskName", Nothing)
              .Add("ReportName", Nothing)
              .Add("ExportDatasource", Nothing)
              .Add("ExportDatasourceObject", Nothing)
              .Add("SubscriptionType", Nothing)
              .Add("SubscriptionName", Nothing)
              .Add("SubscriptionUser", Nothing)
              .Add("AlertName", pResult.Duty.CastAs(Of ScheduledAlertExecutionDuty).Alert.Name)
              .Add("AlertUser", pResult.Duty.CastAs(Of ScheduledAlertExecutionDuty).Alert.User.Name)
              .Add("RequestedByUser", Nothing)

            Case Is = GetType(ScheduledSubscriptionExecutionDuty)
              .Add("ExecutionType", pDictionary.Localize("[@Core.Phrase.Execution.Type.Subscription@]"))
              .Add("ExecutionTrigger", pDictionary.Localize("[@Core.Phrase.Execution.TriggerType.ExecutionPlan@]"))
              .Add("WorkspaceName", pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription.Workspace.Name)
              .Add("TaskName", Nothing)
              .Add("ReportName", Nothing)
              .Add("ExportDatasource", Nothing)
              .Add("ExportDatasourceObject", Nothing)
              ' The subscription's entity type becomes a localized singular type name, so
              ' different subscription classes are told apart by text in the SubscriptionType
              ' column.
              .Add("SubscriptionType", LocalizationSupporter.GetEntityTypeSingularName(pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription.GetType).GetLocalizedText(pDictionary))
              .Add("SubscriptionName", pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription.Name)
              .Add("SubscriptionUser", pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription.User.Name)
              .Add("AlertName", Nothing)
              .Add("AlertUser", Nothing)
              .Add("RequestedByUser", Nothing)

            Case Is = GetType(RequestedTaskExecutionDuty)
              ' Requested duties branch again on the request type. All three request kinds record
              ' the requesting user, and their trigger depends on the request origin.
              Select Case pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.GetType
                Case Is = GetType(ExecuteTaskRequest)
                  .Add("ExecutionType", pDictionary.Localize("[@Core.Phrase.Execution.Type.Task@]"))
                  ' GetTriggerPhrase throws for an unknown origin. The parameters are built before
                  ' Open, so that exception leaves the method without touching the database.
                  .Add("ExecutionTrigger", pDictionary.Localize(GetTriggerPhrase(pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.Origin)))
                  .Add("WorkspaceName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of ExecuteTaskRequest).Task.Workspace.Name)
                  .Add("TaskName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of ExecuteTaskRequest).Task.Name)
                  .Add("ReportName", Nothing)
                  .Add("ExportDatasource", Nothing)
                  .Add("ExportDatasourceObject", Nothing)
                  .Add("SubscriptionType", Nothing)
                  .Add("SubscriptionName", Nothing)
                  .Add("SubscriptionUser", Nothing)
                  .Add("AlertName", Nothing)
                  .Add("AlertUser", Nothing)
                  .Add("RequestedByUser", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.User.Name)

                Case Is = GetType(CreateReportDocumentRequest)
                  .Add("ExecutionType", pDictionary.Localize("[@Core.Phrase.Execution.Type.ReportDocumentRequest@]"))
                  .Add("ExecutionTrigger", pDictionary.Localize(GetTriggerPhrase(pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.Origin)))
                  ' The workspace comes from a different path for each specification kind. A
                  ' report spec uses Report.Workspace, while a datasource-object spec uses
                  ' DatasourceObject.Datasource.Workspace.
                  Select Case pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentRequest).Specification.GetType
                    Case Is = GetType(CreateReportDocumentFromReportSpecification)
                      .Add("WorkspaceName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentRequest).Specification.CastAs(Of CreateReportDocumentFromReportSpecification).Report.Workspace.Name)
                    Case Is = GetType(CreateReportDocumentFromDatasourceObjectSpecification)
                      .Add("WorkspaceName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentRequest).Specification.CastAs(Of CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.Datasource.Workspace.Name)
                  End Select
                  .Add("TaskName", Nothing)
                  ' Both kinds of spec fill the same three columns. A report spec fills ReportName
                  ' and leaves the export pair Nothing, while a datasource-object spec does the
                  ' reverse, storing the datasource name and the object id.
                  Select Case pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentRequest).Specification.GetType
                    Case Is = GetType(CreateReportDocumentFromReportSpecification)
                      .Add("ReportName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentRequest).Specification.CastAs(Of CreateReportDocumentFromReportSpecification).Report.Name)
                      .Add("ExportDatasource", Nothing)
                      .Add("ExportDatasourceObject", Nothing)
                    Case Is = GetType(CreateReportDocumentFromDatasourceObjectSpecification)
                      .Add("ReportName", Nothing)
                      .Add("ExportDatasource", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentRequest).Specification.CastAs(Of CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.Datasource.Name)
                      .Add("ExportDatasourceObject", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentRequest).Specification.CastAs(Of CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.ObjectId)
                  End Select
                  .Add("SubscriptionType", Nothing)
                  .Add("SubscriptionName", Nothing)
                  .Add("SubscriptionUser", Nothing)
                  .Add("AlertName", Nothing)
                  .Add("AlertUser", Nothing)
                  .Add("RequestedByUser", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.User.Name)

                Case Is = GetType(CreateReportDocumentsRequest)
                  .Add("ExecutionType", pDictionary.Localize("[@Core.Phrase.Execution.Type.ReportDocumentRequest@]"))
                  .Add("ExecutionTrigger", pDictionary.Localize(GetTriggerPhrase(pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.Origin)))
                  ' The batch request's Specification is read directly as having a Report, so this
                  ' branch always records a report name and never export columns.
                  .Add("WorkspaceName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentsRequest).Specification.Report.Workspace.Name)
                  .Add("TaskName", Nothing)
                  .Add("ReportName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of CreateReportDocumentsRequest).Specification.Report.Name)
                  .Add("ExportDatasource", Nothing)
                  .Add("ExportDatasourceObject", Nothing)
                  .Add("SubscriptionType", Nothing)
                  .Add("SubscriptionName", Nothing)
                  .Add("SubscriptionUser", Nothing)
                  .Add("AlertName", Nothing)
                  .Add("AlertUser", Nothing)
                  .Add("RequestedByUser", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.User.Name)
              End Select

            Case Is = GetType(InitiatedTaskExecutionDuty)
              .Add("ExecutionType", pDictionary.Localize("[@Core.Phrase.Execution.Type.Task@]"))
              .Add("ExecutionTrigger", pDictionary.Localize("[@Core.Phrase.Execution.TriggerType.TaskInitiation@]"))
              .Add("WorkspaceName", pResult.Duty.CastAs(Of InitiatedTaskExecutionDuty).Task.Workspace.Name)
              .Add("TaskName", pResult.Duty.CastAs(Of InitiatedTaskExecutionDuty).Task.Name)
              .Add("ReportName", Nothing)
              .Add("ExportDatasource", Nothing)
              .Add("ExportDatasourceObject", Nothing)
              .Add("SubscriptionType", Nothing)
              .Add("SubscriptionName", Nothing)
              .Add("SubscriptionUser", Nothing)
              .Add("AlertName", Nothing)
              .Add("AlertUser", Nothing)
              .Add("RequestedByUser", Nothing)
          End Select

          ' This is a count only; the documents themselves are not written by this method.
          .Add("NumberOfCreatedReportDocuments", pResult.CreatedReportDocuments.Count)
          ' A duty without a job number is stored as 0 rather than as a null value.
          .Add("JobNumber", If(pResult.Duty.HasJobNumber, pResult.Duty.JobNumber, 0))
        End With

        '===

        Me.Open()
        ' Open and BeginTransaction run before Try, so Close in Finally and Rollback in Catch
        ' apply only once the transaction has started.
        Me.BeginTransaction()

        Try

          'Execute command for writing execution information
          Me.ExecuteCommand(vSql, vParameters)

          'Prepare SQL command for writing execution log entries
          'with the exception of log entries of type AddedReportDocument
          vEntryOrder = 0
          ' Each log entry becomes its own INSERT in the same transaction, and the SQL text is the
          ' same for every entry.
          For Each vLogEntry As ExecutionLogEntry In pResult.Log.GetEntries
            vEntryOrder += 1

            vSql = "INSERT INTO ExecutionLogEntries VALUES(@ExecutionLogEntryId,
                                                                   @ExecutionId,
                                                                   @Order,
                                                                   @DateTimeOfOccurrenceUtc,
                                                                   @Type,
                                                                   @Message,
                                                                   @AdditionalInformation,
                                                                   @StackTrace)"

            With vParameters
              ' The same dictionary is reused, and Dictionary.Add throws on a duplicate key, so
              ' clearing it is required before each entry's parameters are added.
              .Clear()
              .Add("ExecutionLogEntryId", Guid.NewGuid.ToString)
              .Add("ExecutionId", vExecutionId.ToString)
              .Add("Order", vEntryOrder)
              .Add("DateTimeOfOccurrenceUtc", vLogEntry.DateTimeOfOccurrenceUtc)
              ' The notification type is stored by its enum member name, not as a localized
              ' caption as the execution Result is.
              .Add("Type", vLogEntry.Notification.Type.ToString)
              ' The message is localized first and then stripped of HTML, so the column holds
              ' plain text in the dictionary's language.
              .Add("Message", HtmlSupporter.ConvertHtmlToPlainText(vLogEntry.Notification.Message.GetLocalizedText(pDictionary)))
              .Add("AdditionalInformation", If(vLogEntry.Notification.HasAdditionalInformation, vLogEntry.Notification.AdditionalInformation, Nothing))
              .Add("StackTrace", If(vLogEntry.Notification.HasStackTrace, vLogEntry.Notification.StackTrace, Nothing))
            End With

            'Execute command for writing execution log entries
            Me.ExecuteCommand(vSql, vParameters)

          Next

          ' This commit runs only after the execution row and every log row have been inserted.
          Me.CommitTransaction()

        Catch vException As Exception

          ' The rethrow keeps the original exception and stack trace for the caller after the
          ' partial inserts are discarded.
          Me.RollbackTransaction()
          Throw

        Finally

          Me.Close()

        End Try

      End Sub

      ''' <summary>
      ''' Stores the id lookups as names rather than ids. A report, task or workspace that the
      ''' repository no longer returns is written as an empty string, so the insert still succeeds.
      ''' </summary>
      Friend Sub WriteTrackedEMailedReports(ByVal pTrackedEMailedReports As TrackedEMailedReport())

        Dim vTask As QuabeTor.Server.Persistency.Entities.Task = Nothing
        Dim vTaskNameById As New Dictionary(Of Guid, String)
        Dim vReportNameById As New Dictionary(Of Guid, String)
        Dim vWorkspaceNameById As New Dictionary(Of Guid, String)
        Dim vSql As String = String.Empty

        Dim vForeignKeyReportName As String = String.Empty
        Dim vForeignKeyTaskName As String = String.Empty
        Dim vForeignKeyWorkspaceName As String = String.Empty

        Dim vParameters As New Dictionary(Of String, Object)

        'Woah. Nothing?
        If pTrackedEMailedReports.Length = 0 Then Exit Sub

        ' The empty-array check above returns before this point, so an empty batch never opens a
        ' connection or a transaction.
        Me.Open()
        Me.BeginTransaction()

        Try

          ' All records go into one transaction. A failing insert or lookup for any record rolls
          ' back every record in the batch.
          For Each vTrackedEMailedReport As TrackedEMailedReport In pTrackedEMailedReports

            'Get foreign key value for Report
            '---
            If Not vReportNameById.ContainsKey(vTrackedEMailedReport.ReportId) Then
              ' Each distinct id is queried once per call and cached, empty results included. For
              ' example, five records sharing one ReportId cause a single repository query.
              vReportNameById(vTrackedEMailedReport.ReportId) =
                If(RuntimeContext.Repository.QueryEntity(Of Report)(vTrackedEMailedReport.ReportId)?.Name, String.Empty)
            End If

            'Get foreign key value for Report
            vForeignKeyReportName = vReportNameById(vTrackedEMailedReport.ReportId)
            '---

            'Get foreign key value for Task
            '---
            If Not vTaskNameById.ContainsKey(vTrackedEMailedReport.TaskId) Then
              ' This does the same cache-or-empty lookup as for reports and workspaces, written
              ' out with an explicit Nothing check.
              vTask = RuntimeContext.Repository.QueryEntity(Of QuabeTor.Server.Persistency.Entities.Task)(vTrackedEMailedReport.TaskId)
              If vTask Is Nothing Then
                vTaskNameById(vTrackedEMailedReport.TaskId) = String.Empty
              Else
                vTaskNameById(vTrackedEMailedReport.TaskId) = vTask.Name
              End If
            End If

            'Get foreign key value for Task
            vForeignKeyTaskName = vTaskNameById(vTrackedEMailedReport.TaskId)
            '---

            'Get foreign key value for Workspace
            '---
            If Not vWorkspaceNameById.ContainsKey(vTrackedEMailedReport.WorkspaceId) Then
              ' A missing workspace is cached as String.Empty, so later records with the same id
              ' reuse the empty name without querying again.
              vWorkspaceNameById(vTrackedEMailedReport.WorkspaceId) =
                If(RuntimeContext.Repository.QueryEntity(Of Workspace)(vTrackedEMailedReport.WorkspaceId)?.Name, String.Empty)
            End If

            'Get foreign key value for Workspace
            vForeignKeyWorkspaceName = vWorkspaceNameById(vTrackedEMailedReport.WorkspaceId)
            '---

            'Prepare SQL command for writing tracked e-mailed reports
            vSql = "INSERT INTO EMailedReports VALUES(@DateTimeUtc,
                                                              @EMailAddress,
                                                              @Report,
                                                              @Task,
                                                              @Workspace,
                                                              @Subject)"

            'Prepare parameters
            With vParameters
              ' Clearing is required before the six Adds, because Dictionary.Add would throw on
              ' keys left over from the previous record.
              .Clear()
              .Add("DateTimeUtc", vTrackedEMailedReport.DateTimeUtc)
              .Add("EMailAddress", vTrackedEMailedReport.EMailAddress)
              .Add("Report", vForeignKeyReportName)
              .Add("Task", vForeignKeyTaskName)
              .Add("Workspace", vForeignKeyWorkspaceName)
              .Add("Subject", vTrackedEMailedReport.Subject)
            End With

            'Execute command for writing tracked e-mailed reports
            Me.ExecuteCommand(vSql, vParameters)

          Next

          ' This commit is reached only when every record's lookups and inserts have succeeded.
          Me.CommitTransaction()

        Catch vException As Exception

          Me.RollbackTransaction()
          Throw

        Finally

          Me.Close()

        End Try

      End Sub

      #End Region

      #Region "Helpers"

      '*Not localized
      Private Function GetTriggerPhrase(ByVal pRequestOrigin As Persistency.Entities.Request.RequestOrigin) As String
        ' Returns a phrase key, not text. The caller passes the key to Localize, so only the three
        ' listed origins can produce a trigger value.
        Select Case pRequestOrigin
          Case Is = Request.RequestOrigin.ApiService
            Return "[@Core.Phrase.Execution.TriggerType.ApiServiceRequest@]"
          Case Is = Request.RequestOrigin.HubService
            Return "[@Core.Phrase.Execution.TriggerType.HubServiceRequest@]"
          Case Is = Request.RequestOrigin.ManagementService
            Return "[@Core.Phrase.Execution.TriggerType.ManagementServiceRequest@]"
          ' Any other origin aborts WriteResult while its parameters are still being built, before
          ' any database call is made.
          Case Else
            Throw New Exception("The request origin '" & pRequestOrigin.ToString & "' is unknown.")
        End Select
      End Function

      #End Region

    End Class

End Namespace
