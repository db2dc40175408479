' Records finished executions into a SQLite database kept under the runtime data directory.
' WriteExecutionResult reads the data exchange configuration and writes only when exchange is
' active. It then inserts one Executions row and one ExecutionLogEntries row per log entry, all in
' one transaction, while holding a shared lock. Captions such as result, execution type and
' trigger are stored as text in the configured language, with GetTriggerPhrase supplying the
' trigger phrase for requested duties. ExecuteSql runs single statements against the same
' database, and both entry points get their connection from CreateConnection.
Imports System.Data.SQLite
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Runtime

Namespace Exchange
  ''' <summary>
  ''' Holds only shared members, so it has no per-instance state.
  ''' </summary>
  Friend Class ExchangeSupporter
    ''' <summary>
    ''' Shared by every call in the process, so concurrent WriteExecutionResult calls insert one
    ''' after another; ExecuteSql does not take it.
    ''' </summary>
    Private Shared ReadOnly Property Lock As New Threading.Lockable
    Private Shared Function CreateConnection() As SQLiteConnection
      ' Returns a new, unopened connection on each call, and the caller opens and disposes it. The
      ' file path is RuntimeContext.DataDirectoryPath followed by \Exchange\Database.s3db.
      Return New SQLiteConnection("Data Source=" & RuntimeContext.DataDirectoryPath & "\Exchange\Database.s3db;Version=3")
    End Function

    ''' <summary>
    ''' Runs one statement with ExecuteNonQuery on its own connection and ignores the affected-row
    ''' count. If the statement throws, the connection is still closed through Finally and the Using
    ''' block.
    ''' </summary>
    Friend Shared Sub ExecuteSql(ByVal pSql As String)
      Using lConnection As SQLiteConnection = CreateConnection()
        lConnection.Open()

        Try
          Using lCommand As New SQLiteCommand(pSql, lConnection)
            lCommand.ExecuteNonQuery()
          End Using

        Finally
          lConnection.Close()
        End Try
      End Using
    End Sub

    Friend Shared Sub WriteExecutionResult(ByVal pResult As ExecutionResult)
      ' A new Guid identifies the execution row, and every log entry row written below points back
      ' to it.
      Dim lExecutionId As Guid = Guid.NewGuid
      Dim lOrder As Integer = 0

      'Create result entry in the executions table 
      Dim lCommand As SQLiteCommand = Nothing
      Dim lConnection As SQLiteConnection = Nothing
      Dim lTransaction As SQLiteTransaction = Nothing
      Dim lDataExchangeConfiguration As Entities.DataExchangeConfiguration = Nothing
      Dim lDictionary As Localization.LanguageDictionary = Nothing

      ' The configuration is read on every call; when exchange is inactive, no connection is
      ' opened and nothing is written.
      lDataExchangeConfiguration = Entities.DataExchangeConfiguration.Read
      If lDataExchangeConfiguration.IsActive = False Then Return
      ' The dictionary turns phrase keys and localizable captions into text of the configured
      ' language, so the database holds readable text rather than keys.
      lDictionary = New Localization.LanguageDictionary(lDataExchangeConfiguration.Language)

      ' Everything from opening the connection to commit or rollback runs while the shared Lock is
      ' held.
      Using Lock.CreateLock
        lConnection = CreateConnection()
        Using lConnection
        lConnection.Open()
        ' One transaction covers the execution row and all its log rows, so a failure anywhere
        ' leaves none of them in the database.
        lTransaction = lConnection.BeginTransaction

        Try
          ' VALUES is positional, so the placeholder order must match the column order of the
          ' Executions table. Each duty branch below adds the same twelve descriptive parameters,
          ' using Nothing for columns that do not apply, so all eighteen placeholders get a value.
          lCommand = New SQLiteCommand("INSERT INTO [Executions] VALUES(@ExecutionId,@StartDateTimeUtc,@EndDateTimeUtc,@Result,@ExecutionType,@ExecutionTrigger,@TaskName,@ReportName,@ExportDatasource,@ExportDatasourceObject,@SubscriptionType,@SubscriptionName,@SubscriptionUser,@AlertName,@AlertUser,@RequestedByUser,@NumberOfCreatedReportDocuments,@JobNumber)", lConnection, lTransaction)
          With lCommand.Parameters
            .AddWithValue("ExecutionId", lExecutionId.ToString)
            .AddWithValue("StartDateTimeUtc", pResult.StartDateTimeUtc)
            .AddWithValue("EndDateTimeUtc", pResult.EndDateTimeUtc)
            ' Stores the localized caption of the result type, not its enum name.
            .AddWithValue("Result", pResult.Type.GetEnumValueCaption.GetLocalizedText(lDictionary))

            ' Branches on the exact runtime type of the duty. The three scheduled duty branches
            ' record the execution plan as trigger, requested duties take the trigger from the
            ' request origin, and initiated duties record task initiation.
            Select Case pResult.Duty.GetType
              Case GetType(ScheduledTaskExecutionDuty)
                .AddWithValue("ExecutionType", lDictionary.Localize("[@Core.Phrase.Execution.Type.Task@]"))
                .AddWithValue("ExecutionTrigger", lDictionary.Localize("[@Core.Phrase.Execution.TriggerType.ExecutionPlan@]"))
                .AddWithValue("TaskName", pResult.Duty.Task.Name)
                .AddWithValue("ReportName", Nothing)
                .AddWithValue("ExportDatasource", Nothing)
                .AddWithValue("ExportDatasourceObject", Nothing)
                .AddWithValue("SubscriptionType", Nothing)
                .AddWithValue("SubscriptionName", Nothing)
                .AddWithValue("SubscriptionUser", Nothing)
                .AddWithValue("AlertName", Nothing)
                .AddWithValue("AlertUser", Nothing)
                .AddWithValue("RequestedByUser", Nothing)

              Case GetType(ScheduledAlertExecutionDuty)
                .AddWithValue("ExecutionType", lDictionary.Localize("[@Core.Phrase.Execution.Type.Alert@]"))
                .AddWithValue("ExecutionTrigger", lDictionary.Localize("[@Core.Phrase.Execution.TriggerType.ExecutionPlan@]"))
                .AddWithValue("TaskName", Nothing)
                .AddWithValue("ReportName", Nothing)
                .AddWithValue("ExportDatasource", Nothing)
                .AddWithValue("ExportDatasourceObject", Nothing)
                .AddWithValue("SubscriptionType", Nothing)
                .AddWithValue("SubscriptionName", Nothing)
                .AddWithValue("SubscriptionUser", Nothing)
                .AddWithValue("AlertName", pResult.Duty.CastAs(Of ScheduledAlertExecutionDuty).Alert.Name)
                .AddWithValue("AlertUser", pResult.Duty.CastAs(Of ScheduledAlertExecutionDuty).Alert.User.Name)
                .AddWithValue("RequestedByUser", Nothing)

              Case GetType(ScheduledSubscriptionExecutionDuty)
                .AddWithValue("ExecutionType", lDictionary.Localize("[@Core.Phrase.Execution.Type.Subscription@]"))
                .AddWithValue("ExecutionTrigger", lDictionary.Localize("[@Core.Phrase.Execution.TriggerType.ExecutionPlan@]"))
                .AddWithValue("TaskName", Nothing)
                .AddWithValue("ReportName", Nothing)
                .AddWithValue("ExportDatasource", Nothing)
                .AddWithValue("ExportDatasourceObject", Nothing)
                ' The subscription type is stored as the localized singular entity name of the
                ' subscription's runtime type.
                .AddWithValue("SubscriptionType", pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription.GetType.GetEntityTypeSingularName.GetLocalizedText(lDictionary))
                .AddWithValue("SubscriptionName", pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription.Name)
                .AddWithValue("SubscriptionUser", pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription.User.Name)
                .AddWithValue("AlertName", Nothing)
                .AddWithValue("AlertUser", Nothing)
                .AddWithValue("RequestedByUser", Nothing)

              Case GetType(RequestedTaskExecutionDuty)
                ' Requested duties are split by request kind. Task requests fill TaskName, report
                ' document requests fill the report or export columns, and both record the
                ' requesting user.
                Select Case pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.GetType
                  Case GetType(Entities.ExecuteTaskRequest)
                    .AddWithValue("ExecutionType", lDictionary.Localize("[@Core.Phrase.Execution.Type.Task@]"))
                    ' GetTriggerPhrase throws for an unknown origin; that happens inside the Try,
                    ' so the transaction is rolled back.
                    .AddWithValue("ExecutionTrigger", lDictionary.Localize(GetTriggerPhrase(pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.Origin)))
                    .AddWithValue("TaskName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of Entities.ExecuteTaskRequest).Task.Name)
                    .AddWithValue("ReportName", Nothing)
                    .AddWithValue("ExportDatasource", Nothing)
                    .AddWithValue("ExportDatasourceObject", Nothing)
                    .AddWithValue("SubscriptionType", Nothing)
                    .AddWithValue("SubscriptionName", Nothing)
                    .AddWithValue("SubscriptionUser", Nothing)
                    .AddWithValue("AlertName", Nothing)
                    .AddWithValue("AlertUser", Nothing)
                    .AddWithValue("RequestedByUser", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.User.Name)

                  Case GetType(Entities.CreateReportDocumentRequest)
                    .AddWithValue("ExecutionType", lDictionary.Localize("[@Core.Phrase.Execution.Type.ReportDocumentRequest@]"))
                    .AddWithValue("ExecutionTrigger", lDictionary.Localize(GetTriggerPhrase(pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.Origin)))
                    .AddWithValue("TaskName", Nothing)

                    ' A report document comes either from a report, which fills ReportName, or
                    ' from a datasource object, which fills the datasource name and object id; the
                    ' unused columns stay Nothing.
                    Select Case pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of Entities.CreateReportDocumentRequest).Specification.GetType
                      Case GetType(Entities.CreateReportDocumentFromReportSpecification)
                        .AddWithValue("ReportName", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of Entities.CreateReportDocumentRequest).Specification.CastAs(Of Entities.CreateReportDocumentFromReportSpecification).Report.Name)
                        .AddWithValue("ExportDatasource", Nothing)
                        .AddWithValue("ExportDatasourceObject", Nothing)
                      Case GetType(Entities.CreateReportDocumentFromDatasourceObjectSpecification)
                        .AddWithValue("ReportName", Nothing)
                        .AddWithValue("ExportDatasource", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of Entities.CreateReportDocumentRequest).Specification.CastAs(Of Entities.CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.Datasource.Name)
                        .AddWithValue("ExportDatasourceObject", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.CastAs(Of Entities.CreateReportDocumentRequest).Specification.CastAs(Of Entities.CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.ObjectId)
                    End Select

                    .AddWithValue("SubscriptionType", Nothing)
                    .AddWithValue("SubscriptionName", Nothing)
                    .AddWithValue("SubscriptionUser", Nothing)
                    .AddWithValue("AlertName", Nothing)
                    .AddWithValue("AlertUser", Nothing)
                    .AddWithValue("RequestedByUser", pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.User.Name)
                End Select

              Case GetType(InitiatedTaskExecutionDuty)
                .AddWithValue("ExecutionType", lDictionary.Localize("[@Core.Phrase.Execution.Type.Task@]"))
                .AddWithValue("ExecutionTrigger", lDictionary.Localize("[@Core.Phrase.Execution.TriggerType.TaskInitiation@]"))
                .AddWithValue("TaskName", pResult.Duty.CastAs(Of InitiatedTaskExecutionDuty).Task.Name)
                .AddWithValue("ReportName", Nothing)
                .AddWithValue("ExportDatasource", Nothing)
                .AddWithValue("ExportDatasourceObject", Nothing)
                .AddWithValue("SubscriptionType", Nothing)
                .AddWithValue("SubscriptionName", Nothing)
                .AddWithValue("SubscriptionUser", Nothing)
                .AddWithValue("AlertName", Nothing)
                .AddWithValue("AlertUser", Nothing)
                .AddWithValue("RequestedByUser", Nothing)
            End Select

            ' Stores how many report documents were created, not the documents themselves.
            .AddWithValue("NumberOfCreatedReportDocuments", pResult.CreatedReportDocuments.Count)
            ' Duties without a job number get 0 in JobNumber rather than null.
            .AddWithValue("JobNumber", If(pResult.Duty.HasJobNumber = True, pResult.Duty.JobNumber, 0S))
          End With

          ' The scalar result of this INSERT is not used, so the call acts as a plain execute.
          lCommand.ExecuteScalar()

          lOrder = 0

          ' Log entries are numbered from 1 in the order GetEntries yields them: three entries get
          ' Order 1, 2 and 3, each with its own new Guid and the shared ExecutionId.
          For Each lCurrentEntry As ExecutionLogEntry In pResult.Log.GetEntries
            lOrder += 1

            ' The previous command is disposed before a new one is built for each entry; the last
            ' one is disposed in Finally.
            lCommand.Dispose()
            lCommand = New SQLiteCommand("INSERT INTO [ExecutionLogEntries] VALUES(@ExecutionLogEntryId,@ExecutionId,@Order,@DateTimeOfOccurrenceUtc,@Type,@Message,@AdditionalInformation,@StackTrace)", lConnection, lTransaction)
            With lCommand.Parameters
              .AddWithValue("ExecutionLogEntryId", Guid.NewGuid.ToString)
              .AddWithValue("ExecutionId", lExecutionId.ToString)
              .AddWithValue("Order", lOrder)
              .AddWithValue("DateTimeOfOccurrenceUtc", lCurrentEntry.DateTimeOfOccurrenceUtc)
              ' Type holds the notification type's ToString text, whereas Result above holds a
              ' localized caption.
              .AddWithValue("Type", lCurrentEntry.Notification.Type.ToString)
              ' The message is localized first, and its HTML is then converted to plain text
              ' before it is stored.
              .AddWithValue("Message", Web.HtmlSupporter.ConvertHtmlToPlainText(lCurrentEntry.Notification.Message.GetLocalizedText(lDictionary)))
              ' Additional information and stack trace go in as null when the notification has
              ' none.
              .AddWithValue("AdditionalInformation", If(lCurrentEntry.Notification.HasAdditionalInformation = True, lCurrentEntry.Notification.AdditionalInformation, Nothing))
              .AddWithValue("StackTrace", If(lCurrentEntry.Notification.HasStackTrace = True, lCurrentEntry.Notification.StackTrace, Nothing))
            End With

            lCommand.ExecuteScalar()
          Next

          lTransaction.Commit()
        Catch lException As Exception
          ' Rollback removes the execution row and any log rows already inserted by this call.
          lTransaction.Rollback()
        Finally
          If lCommand IsNot Nothing Then lCommand.Dispose()
          lConnection.Close()
        End Try
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Maps a request origin to a phrase key that the caller localizes; any origin other than the
    ''' three listed throws.
    ''' </summary>
    Private Shared Function GetTriggerPhrase(ByVal pRequestOrigin As Persistency.Entities.Request.RequestOrigin) As String
      Select Case pRequestOrigin
        Case Persistency.Entities.Request.RequestOrigin.ApiService
          Return "[@Core.Phrase.Execution.TriggerType.ApiServiceRequest@]"
        Case Persistency.Entities.Request.RequestOrigin.HubService
          Return "[@Core.Phrase.Execution.TriggerType.HubServiceRequest@]"
        Case Persistency.Entities.Request.RequestOrigin.ManagementService
          Return "[@Core.Phrase.Execution.TriggerType.ManagementServiceRequest@]"
        Case Else
          Throw New Exception("The request origin '" & pRequestOrigin.ToString & "' is unknown.")
      End Select
    End Function
  End Class
End Namespace
