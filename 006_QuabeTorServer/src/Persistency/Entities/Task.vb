' Defines the persisted task entity: its name, timeout, parameters, actions and execution plans,
' plus the settings for optional parallelization. Validation checks these settings. Execute runs
' one execution: it starts from the evaluated parameter defaults, applies supplied overrides,
' pushes the values into the current TaskExecutionContext, then runs each action in order, logging
' and counting the outcome. The duty-group methods turn due execution plans or a manual start into
' ExecutionDutyGroup objects. When parallelization is on, TaskParallelizationDetails splits the
' values of the chosen parameter into contiguous chunks, one per job.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Execution.ExecutionLogEntry
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.FeatureFlags
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Platform.Windows

Namespace Persistency.Entities
''' <summary>
''' A task owns three child entity lists: Parameters, Actions and ExecutionPlans. The three
''' thread-static fields below hold the timing and id of the execution currently running on each
''' thread.
''' </summary>
Friend Class Task
  Inherits WorkspaceEntity
  Implements IHaveAName

#Region "Fields"
  ''' <summary>
  ''' Thread-static, so each worker thread keeps its own start time. Execute sets it and its Finally
  ''' block reads it to compute the elapsed wall-clock milliseconds.
  ''' </summary>
  <ThreadStatic()>
  Private Shared m_StartTime As Date = Date.MinValue

  ''' <summary>
  ''' Per-thread execution id. Execute assigns a fresh GUID string to it directly on every run,
  ''' which bypasses the set-once guard in the TaskGuid setter.
  ''' </summary>
  <ThreadStatic()>
  Private Shared m_TaskGuid As String = Nothing

  ''' <summary>
  ''' Thread CPU time captured at the start of Execute. It stays TimeSpan.Zero when monitoring is
  ''' disabled, and in that case it is never read.
  ''' </summary>
  <ThreadStatic()>
  Private Shared m_StartCpuTime As TimeSpan

#End Region

#Region "Constructors"
  Public Sub New()
    Me.Name = String.Empty
    Me.Description = String.Empty
    ' TimeSpan.MinValue marks "no timeout"; validation skips the one-minute check for this
    ' sentinel.
    Me.Timeout = TimeSpan.MinValue
    Me.EnableParallelization = False
    Me.NumberOfParallelizedJobs = Nothing
    Me.ParallelizationParameterName = String.Empty
    ' DateTime.MaxValue serves as the initial "never executed" value.
    Me.LastExecutionDateTimeUtc = DateTime.MaxValue
  End Sub
#End Region

#Region "Properties"
  ''' <summary>
  ''' Any code on the same thread can read this. It can be assigned only while the current value is
  ''' null or empty; a second assignment throws.
  ''' </summary>
  Friend Shared Property TaskGuid As String
    Get
      Return m_TaskGuid
    End Get
    Set
      If String.IsNullOrEmpty(m_TaskGuid) Then
        m_TaskGuid = Value
      Else
        Throw New Exception($"Cannot set {NameOf(TaskGuid)} as it has already been set.")
      End If
    End Set
  End Property

#Region "IHaveAName Implementation"
  ''' <summary>
  ''' Explicit interface implementation that exposes the entity's Name through IHaveAName.
  ''' </summary>
  Private ReadOnly Property IHaveAName_Name As String Implements IHaveAName.Name
    Get
      Return Me.Name
    End Get
  End Property
#End Region

  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Property Name As String

  <EntityProperty()>
  Friend Property Description As String

  <EntityProperty()>
  Friend Property Timeout As TimeSpan

  <EntityProperty()>
  Friend Property EnableParallelization As Boolean

  <EntityProperty()>
  Friend Property NumberOfParallelizedJobs As Expression

  <EntityProperty()>
  Friend Property ParallelizationParameterName As String

  <EntityProperty(EntityPropertyFeature.InsertedOnly)>
  Friend Property LastExecutionDateTimeUtc As QuabeTor.Server.Data.NeutralDateTime

  ''' <summary>
  ''' Child lists are created with the entity and are read-only references, so callers change their
  ''' contents rather than replace them.
  ''' </summary>
  <ChildEntityList()>
  Friend ReadOnly Property Parameters As EntityList(Of Parameter) = New EntityList(Of Parameter)

  <ChildEntityList()>
  Friend ReadOnly Property Actions As EntityList(Of Action) = New EntityList(Of Action)

  <ChildEntityList()>
  Friend ReadOnly Property ExecutionPlans As EntityList(Of ExecutionPlan) = New EntityList(Of ExecutionPlan)
#End Region

#Region "Methods - Validation"
  ''' <summary>
  ''' Adds this task's validation messages after the base class messages. For example, a Timeout of
  ''' 30 seconds gives TotalMinutes 0.5 and so a message; an unset (MinValue) timeout gives none.
  ''' The parallelization checks run only when parallelization is enabled.
  ''' </summary>
  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    Dim lParametersNames As New List(Of String)

    MyBase.CollectValidationMessages(pResult)

    'Make sure the name isn't empty
    If Me.Name = String.Empty Then
      pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))
    End If

    'Make sure the timeout is at least 1 minute
    If Me.Timeout <> TimeSpan.MinValue Then
      If Me.Timeout.TotalMinutes < 1 Then
        pResult.AddValidationMessage(Me.CreateTimeoutMustBeAtLeastOneMinuteValidationMessage)
      End If
    End If

    If Me.EnableParallelization Then
      'Make sure the number of jobs is assigned to
      If Me.NumberOfParallelizedJobs Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(NumberOfParallelizedJobs)))
      End If

      'Make sure the parallelization parameter exists
      For Each lParameter In Me.Parameters
        ' Collects every parameter name so the parallelization parameter can be checked by exact
        ' name; an empty ParallelizationParameterName fails unless some parameter has an empty
        ' name.
        lParametersNames.Add(lParameter.Name)
      Next
      If Not lParametersNames.Contains(Me.ParallelizationParameterName) Then
        pResult.AddValidationMessage(Me.CreateParallelizationParameterDoesNotExistValidationMessage)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Builds the message reported when a set timeout is under one minute, using a localization key.
  ''' </summary>
  Protected Function CreateTimeoutMustBeAtLeastOneMinuteValidationMessage() As EntityValidationMessage
    Return New EntityValidationMessage(Me, New LocalizableString("[@Core.Entity.Task.ValidationMessage.TimeoutMustBeAtLeastOneMinute@]"))
  End Function

  ''' <summary>
  ''' Builds the message reported when ParallelizationParameterName matches none of the task's
  ''' parameters.
  ''' </summary>
  Protected Function CreateParallelizationParameterDoesNotExistValidationMessage() As EntityValidationMessage
    Return New EntityValidationMessage(Me, New LocalizableString("[@Core.Entity.Task.ValidationMessage.ParallelizationParameterDoesNotExist@]"))
  End Function

#End Region

#Region "Methods - Localization"

  ''' <summary>
  ''' Caption is the localized entity-type phrase combined with the task name.
  ''' </summary>
  Friend Overrides Function GetCaption() As LocalizableString
    Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType), CType(Me.Name, LocalizableString))
  End Function

#End Region

#Region "Methods - Lifecycle"

  ''' <summary>
  ''' Factory that binds a new, default-initialized task to its workspace.
  ''' </summary>
  Friend Shared Function Create(pWorkspace As Workspace) As Task
    Return New Task() With {.Workspace = pWorkspace}
  End Function

#End Region

#Region "Methods - Execute"
  ''' <summary>
  ''' Runs the task on the current thread inside the already current TaskExecutionContext. Every
  ''' failure path logs an entry, counts the task outcome by exception type name, and rethrows. The
  ''' Finally block always records elapsed wall time, and CPU time when monitoring is on.
  ''' </summary>
  Friend Sub Execute(pParameterValues As IEnumerable(Of EvaluatedParameterValue))
    Dim lTaskExecutionContext As TaskExecutionContext
    Dim lTaskParameterValue As ObjectList = Nothing
    Dim lTaskParameterValueToSet As EvaluatedParameterValue = Nothing
    Dim lTaskParameterValuesToSet As New List(Of EvaluatedParameterValue)
    Dim lTask As Task = Nothing
    Dim lTaskContext As String = "unknown"

    ' Feature flags are reloaded before each run, so the enhanced-logging choice below reflects
    ' the flag file at start time.
    FeatureFlagService.Instance.RefreshFromFile()

    m_StartTime = DateTime.Now
    ' CPU time is captured only when monitoring is enabled, because looking it up walks every
    ' thread of the process.
    m_StartCpuTime = If(Monitoring.Instance.IsEnabled, GetCurrentThreadProcessorTime(), TimeSpan.Zero)
    m_TaskGuid = Guid.NewGuid.ToString
    ' The context must already be set by the caller; log entries, parameter values and the Finally
    ' categorization all go through it.
    lTaskExecutionContext = TaskExecutionContext.Current
    Try
      ' Opens a log group; the finished entry written after the last action closes it.
      lTaskExecutionContext.Log.AppendEntry(CreateExecutingTaskExecutionLogEntry, False)

      'Evaluate the default values of all task parameter
      For Each lTaskParameter In Me.Parameters
        ' Each parameter's default expressions are evaluated in order and their results
        ' concatenated into a single list. For example, defaults yielding {1,2} and {3} give
        ' {1,2,3}.
        lTaskParameterValue = New ObjectList
        For Each lExpression In lTaskParameter.DefaultValues
          lTaskParameterValue.AddRange(CType(lExpression.Evaluate(), IEnumerable(Of Object)))
        Next
        lTaskParameterValuesToSet.Add(New EvaluatedParameterValue(lTaskParameter.Name, lTaskParameterValue))
      Next

      'Override the default parameter values with the supplied task parameter values
      For Each lSuppliedTaskParameterValue In pParameterValues
        ' Matches each supplied value to a default by parameter name and replaces the whole value
        ' list. An unknown name throws, and the general catch below logs it as a failed execution.
        lTaskParameterValueToSet = Nothing
        For Each lTaskParametersValue In lTaskParameterValuesToSet
          If lTaskParametersValue.ParameterName = lSuppliedTaskParameterValue.ParameterName Then
            lTaskParameterValueToSet = lTaskParametersValue
            Exit For
          End If
        Next
        If lTaskParameterValueToSet Is Nothing Then
          Throw New Exception($"A task parameter with the name'{lSuppliedTaskParameterValue.ParameterName}' does not exist for this task and therefore a supplied task parameter value cannot be set.")
        Else
          lTaskParameterValueToSet.Value = lSuppliedTaskParameterValue.Value
        End If
      Next

      'Set the evaluated default parameter values into the context of the task execution context
      For Each lTaskParameterValueToSetFromDefaults In lTaskParameterValuesToSet
        ' Values reach the context only after all overrides are applied, so actions never see a
        ' half-merged set.
        lTaskExecutionContext.SetTaskParameterValue(lTaskParameterValueToSetFromDefaults)
      Next

      'Run the actions
      For Each lAction In Me.Actions
        ' Each action is counted with "None" on success or with its exception type name on
        ' failure. The exception is rethrown, so one failing action stops the remaining actions
        ' and fails the task.
        Try
          If FeatureFlagService.Instance.EnhancedTaskExecutionLogging Then
            EnhancedTaskExecutionLogger.Instance.RunActionWithEnhancedLogging(lAction, "Task")
          Else
            lAction.Execute()
          End If

          Monitoring.Instance.IncrementActionTotal(lAction.TypeName, "None")
        Catch ex As Exception
          Monitoring.Instance.IncrementActionTotal(lAction.TypeName, ex.GetType.Name)
          Throw
        End Try
      Next

      lTaskExecutionContext.Log.AppendEntry(CreateFinishedExecutingTaskLogEntry, False)
      ' Reached only if every action completed; counts the task as successful.
      Monitoring.Instance.IncrementTaskTotal("None")
    Catch ex As System.Threading.ThreadAbortException
      ' An abort whose ExceptionState is the string "timeout" is logged as a timeout; any other
      ' abort is logged as aborted. Both are counted under ThreadAbortException and rethrown.
      If ex.ExceptionState IsNot Nothing AndAlso TypeOf ex.ExceptionState Is String AndAlso ex.ExceptionState.ToString = "timeout" Then
        lTaskExecutionContext.Log.AppendEntry(CreateTaskExecutionTimedOutExecutionLogEntry, False)
      Else
        lTaskExecutionContext.Log.AppendEntry(CreateTaskExecutionAbortedExecutionLogEntry, False)
      End If
      Monitoring.Instance.IncrementTaskTotal(NameOf(System.Threading.ThreadAbortException))
      Throw
    Catch ex As StopTaskExecutionException
      ' A StopTaskExecutionException is logged as an informational stop, not as a failure.
      lTaskExecutionContext.Log.AppendEntry(CreateTaskExecutionStoppedExecutionLogEntry, False)
      Monitoring.Instance.IncrementTaskTotal(NameOf(StopTaskExecutionException))
      Throw
    Catch ex As Exception
      ' Any other exception is logged with its message, the version and its stack trace.
      lTaskExecutionContext.Log.AppendEntry(CreateTaskExecutionFailedExecutionLogEntry(ex), False)
      Monitoring.Instance.IncrementTaskTotal(ex.GetType.Name)
      Throw
    Finally
      ' Categorizes the run from the context's task rather than from Me. With no task the context
      ' stays "unknown"; an empty name gives "preview"; a name starting with either
      ' report-document request prefix gives "extension"; anything else gives "task".
      lTask = TaskExecutionContext.Current.Task
      If lTask IsNot Nothing Then
        lTaskContext = "task"
        If String.IsNullOrEmpty(lTask.Name) Then
          lTaskContext = "preview"
        ElseIf lTask.Name.StartsWith(CreateReportDocumentRequest.ReportDocumentRequestPrefix) Or lTask.Name.StartsWith(CreateReportDocumentsRequest.ReportDocumentRequestPrefix) Then
          lTaskContext = "extension"
        End If
      End If
      ' Wall-clock duration since m_StartTime, in whole milliseconds. For example, a 2.5-second
      ' run adds 2500 under its context label.
      Monitoring.Instance.IncrementTaskTotalMilliSeconds(lTaskContext, CInt((Date.Now - m_StartTime).TotalMilliseconds))

      ' Track CPU time for the current thread
      If Monitoring.Instance.IsEnabled Then
        ' The CPU time this thread used since the task started.
        Monitoring.Instance.IncrementTaskTotalCpuMilliSeconds(lTaskContext, CInt((GetCurrentThreadProcessorTime() - m_StartCpuTime).TotalMilliseconds))
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Finds the OS thread id of the caller among the process's threads and returns that thread's
  ''' total CPU time. It returns TimeSpan.Zero if no thread matches.
  ''' </summary>
  Private Shared Function GetCurrentThreadProcessorTime() As TimeSpan
    Dim lCurrentThreadId As Integer = Win32Supporter.GetCurrentThreadId()
    ' The Process object is disposed after the lookup; it is fetched fresh on each call so the
    ' thread list is current.
    Using lProcess As Process = Process.GetCurrentProcess()
      For Each lThread As ProcessThread In lProcess.Threads
        If lThread.Id = lCurrentThreadId Then
          Return lThread.TotalProcessorTime
        End If
      Next
    End Using
    Return TimeSpan.Zero
  End Function

  ''' <summary>
  ''' Builds the groups of scheduled duties for this task's active execution plans. Each plan yields
  ''' one Skipped group per skipped time, plus one group when its next planned time is due. A due
  ''' plan with more than one parallel job yields a group of Execute duties, one per job. Otherwise
  ''' it yields a single Execute duty. A failure while preparing the duties becomes an Exception
  ''' duty instead of propagating.
  ''' </summary>
  Friend Function GetExecutionDutyGroups() As IEnumerable(Of ExecutionDutyGroup)
    Dim lExecutionDutyGroupId As String = String.Empty
    Dim lTaskExecutionDuties As New List(Of ScheduledTaskExecutionDuty)
    Dim lTaskExecutionDutyGroups As New List(Of ExecutionDutyGroup)
    Dim lNextPlannedExecutionDateTimeUtc As DateTime = DateTime.MaxValue

    For Each lExecutionPlan In Me.ExecutionPlans
      If lExecutionPlan.IsActive Then
        ' The group id joins the task id and plan id with a "☼" separator, so all groups from one
        ' plan share an id.
        lExecutionDutyGroupId = Me.Id.ToString & "☼" & lExecutionPlan.Id.ToString

        Dim lNextPlannedExecutionDateTimeUtcResult As ExecutionPlan.PlannedExecutionCalculationResult = lExecutionPlan.GetNextPlannedExecutionDateTimeUtc
        lNextPlannedExecutionDateTimeUtc = lNextPlannedExecutionDateTimeUtcResult.PlannedExecutionDateTime

        ' Each skipped time becomes its own group with a single Skipped duty.
        For Each lSkippedExecutionDateTime In lNextPlannedExecutionDateTimeUtcResult.SkippedExecutionDateTimes
          lTaskExecutionDutyGroups.Add(New ExecutionDutyGroup(lExecutionDutyGroupId, New ScheduledTaskExecutionDuty(Me, lExecutionPlan, lSkippedExecutionDateTime, ExecutionDuty.ExecutionDutyContinuationType.Skipped, Nothing)))
        Next

        'If the task is ready to execute, create an execution duty
        If lNextPlannedExecutionDateTimeUtc <> DateTime.MaxValue AndAlso lNextPlannedExecutionDateTimeUtc <= DateTime.UtcNow Then
          ' A planned time of DateTime.MaxValue means "no next execution". A duty is created only
          ' when the planned time is set and is not later than now in UTC.
          Try
            With TaskParallelizationDetails.FromTask(Me, Nothing)
              If Me.EnableParallelization AndAlso .JobDetails.Count > 1 Then
                ' The list is reused across plans, so it is cleared before a plan's job duties are
                ' added. ToArray then hands each group its own array.
                lTaskExecutionDuties.Clear()
                ' FromTask receives Nothing, so jobs are built from the parameter defaults. It is
                ' evaluated again here rather than taken from the With block's result.
                For Each lTaskParallelizationJobDetail In TaskParallelizationDetails.FromTask(Me, Nothing).JobDetails
                  lTaskExecutionDuties.Add(New ScheduledTaskExecutionDuty(Me, lExecutionPlan, lTaskParallelizationJobDetail.ParameterValues, CShort(lTaskParallelizationJobDetail.JobNumber), lNextPlannedExecutionDateTimeUtc, ExecutionDuty.ExecutionDutyContinuationType.Execute, Nothing))
                Next
                lTaskExecutionDutyGroups.Add(New ExecutionDutyGroup(lExecutionDutyGroupId, lTaskExecutionDuties.ToArray))
              Else
                lTaskExecutionDutyGroups.Add(New ExecutionDutyGroup(lExecutionDutyGroupId, New ScheduledTaskExecutionDuty(Me, lExecutionPlan, lNextPlannedExecutionDateTimeUtc, ExecutionDuty.ExecutionDutyContinuationType.Execute, Nothing)))
              End If
            End With
          Catch ex As Exception
            ' Any failure while preparing duties, such as a jobs expression that evaluates to zero
            ' or less, becomes a single Exception duty. That duty has no parameter values, job
            ' number Short.MinValue, and the caught exception attached.
            lTaskExecutionDutyGroups.Add(New ExecutionDutyGroup(lExecutionDutyGroupId, New ScheduledTaskExecutionDuty(Me, lExecutionPlan, New EvaluatedParameterValue() {}, Short.MinValue, lNextPlannedExecutionDateTimeUtc, ExecutionDuty.ExecutionDutyContinuationType.Exception, ex)))
          End Try
        End If
      End If
    Next

    Return lTaskExecutionDutyGroups
  End Function

  ''' <summary>
  ''' Builds the duty group for a manually started execution using the supplied parameter values. A
  ''' new GUID is the group id, so every start forms a separate group. The parallel, single and
  ''' exception outcomes follow the same rules as the scheduled path.
  ''' </summary>
  Friend Function GetInitiatedExecutionDutyGroup(pParameterValues As EntityList(Of ParameterValue)) As ExecutionDutyGroup
    Dim lExecutionGuid As Guid = Guid.NewGuid
    Dim lExecutionDutyGroupId As String = lExecutionGuid.ToString
    Dim lTaskExecutionDuties As New List(Of InitiatedTaskExecutionDuty)
    Dim lParallelizedJobDetails As TaskParallelizationDetails = Nothing

    Try
      ' The supplied values go to FromTask, so jobs split those values. FromTask falls back to the
      ' default only when the parallelization parameter itself is missing from them.
      lParallelizedJobDetails = TaskParallelizationDetails.FromTask(Me, pParameterValues.ToEvaluatedParameterValues)

      'If the task is parallelized, create an execution duty for each job
      If Me.EnableParallelization AndAlso lParallelizedJobDetails.JobDetails.Count > 1 Then
        For Each lTaskParallelizationJobDetail In lParallelizedJobDetails.JobDetails
          lTaskExecutionDuties.Add(New InitiatedTaskExecutionDuty(Me, lTaskParallelizationJobDetail.ParameterValues, CShort(lTaskParallelizationJobDetail.JobNumber), ExecutionDuty.ExecutionDutyContinuationType.Execute, Nothing))
        Next
        Return New ExecutionDutyGroup(lExecutionDutyGroupId, lTaskExecutionDuties.ToArray)
      Else
        Return New ExecutionDutyGroup(lExecutionDutyGroupId, New InitiatedTaskExecutionDuty(Me, pParameterValues.ToEvaluatedParameterValues, ExecutionDuty.ExecutionDutyContinuationType.Execute, Nothing))
      End If
    Catch ex As Exception
      ' Preparation failures are returned as an Exception duty that carries the supplied values,
      ' not thrown to the caller.
      Return New ExecutionDutyGroup(lExecutionDutyGroupId, New InitiatedTaskExecutionDuty(Me, pParameterValues.ToEvaluatedParameterValues, ExecutionDuty.ExecutionDutyContinuationType.Exception, ex))
    End Try
  End Function

  ''' <summary>
  ''' Returns the earliest next planned UTC time across every execution plan, active or not. With no
  ''' plans, the result is DateTime.MaxValue.
  ''' </summary>
  Friend Function GetNextPlannedExecutionDateTimeUtc() As DateTime
    Dim lNextExecutionDates As New List(Of DateTime)

    ' Seeding MaxValue keeps Min from throwing on an empty list and makes MaxValue the "none
    ' planned" result.
    lNextExecutionDates.Add(DateTime.MaxValue)
    For Each lExecutionPlan In Me.ExecutionPlans
      lNextExecutionDates.Add(lExecutionPlan.GetNextPlannedExecutionDateTimeUtc.PlannedExecutionDateTime)
    Next
    Return lNextExecutionDates.Min
  End Function

  ''' <summary>
  ''' Produces the extra text for failure log entries. For an AggregateException it states the inner
  ''' exception count and the first inner message; otherwise it uses the exception message. The
  ''' runtime version caption is appended on a new line.
  ''' </summary>
  Private Shared Function BuildAdditionalInformation(pException As Exception) As String
    Dim lAggregateException As AggregateException = Nothing
    Dim lAdditionalInformation As String = Nothing

    lAggregateException = TryCast(pException, AggregateException)
    If lAggregateException IsNot Nothing Then
      lAdditionalInformation = $"There were {lAggregateException.InnerExceptions.Count} exception(s). The first is: {lAggregateException.InnerExceptions(0).Message}"
    Else
      lAdditionalInformation = pException.Message
    End If

    lAdditionalInformation = lAdditionalInformation & Environment.NewLine & $"Version: {RuntimeContext.VersionCaption}"

    Return lAdditionalInformation
  End Function

  ''' <summary>
  ''' Opening entry of a task execution. Its OpenGroup indent pairs with the CloseGroup indent of
  ''' the finished entry.
  ''' </summary>
  Private Shared Function CreateExecutingTaskExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntryIndentType.OpenGroup,
                                 Data.Notification.NotificationType.Information,
                                 "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(GetType(Task)) & ".Notification.ExecutingTask.Message@]",
                                 New LocalizableString() {},
                                 String.Empty,
                                 String.Empty)
  End Function

  ''' <summary>
  ''' Warning entry for a cancelled execution. It carries the exception details and stack trace.
  ''' </summary>
  Private Function CreateTaskExecutionCancelledExecutionLogEntry(pException As Exception) As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntryIndentType.None,
                                 Data.Notification.NotificationType.Warning,
                                 "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.TaskExecutionCancelled.Message@]",
                                 New LocalizableString() {},
                                 BuildAdditionalInformation(pException),
                                 NotificationSupporter.GetStackTrace(pException))
  End Function

  ''' <summary>
  ''' Shared so that code outside a task instance can log a stop the same way Execute does.
  ''' </summary>
  Friend Shared Function CreateTaskExecutionStoppedExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntryIndentType.None,
                                 Data.Notification.NotificationType.Information,
                                 "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(GetType(Task)) & ".Notification.TaskExecutionStopped.Message@]",
                                 New LocalizableString() {},
                                 String.Empty,
                                 String.Empty)
  End Function

  ''' <summary>
  ''' Shared failure entry. Its additional information comes from BuildAdditionalInformation, and
  ''' its stack trace from the given exception.
  ''' </summary>
  Friend Shared Function CreateTaskExecutionFailedExecutionLogEntry(pException As Exception) As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntryIndentType.None,
                                 Data.Notification.NotificationType.Exception,
                                 "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(GetType(Task)) & ".Notification.TaskExecutionFailed.Message@]",
                                 New LocalizableString() {},
                                 BuildAdditionalInformation(pException),
                                 NotificationSupporter.GetStackTrace(pException))
  End Function

  ''' <summary>
  ''' Exception-level entry for a thread abort that was not a timeout; it carries no exception
  ''' details.
  ''' </summary>
  Private Function CreateTaskExecutionAbortedExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntryIndentType.None,
                                 Data.Notification.NotificationType.Exception,
                                 "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.TaskExecutionAborted.Message@]",
                                 New LocalizableString() {},
                                 String.Empty,
                                 String.Empty)
  End Function

  ''' <summary>
  ''' Exception-level entry for an abort whose state was "timeout".
  ''' </summary>
  Private Function CreateTaskExecutionTimedOutExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntryIndentType.None,
                                 Data.Notification.NotificationType.Exception,
                                 "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.TaskExecutionTimedOut.Message@]",
                                 New LocalizableString() {},
                                 String.Empty,
                                 String.Empty)
  End Function

  Private Function CreateFinishedExecutingTaskLogEntry() As ExecutionLogEntry
    ' CloseGroup ends the log group opened by the executing entry.
    Return New ExecutionLogEntry(ExecutionLogEntryIndentType.CloseGroup,
                                 Data.Notification.NotificationType.Information,
                                 "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedExecutingTask.Message@]",
                                 New LocalizableString() {},
                                 String.Empty,
                                 String.Empty)
  End Function

  ''' <summary>
  ''' Evaluates every parameter's default expressions and returns one value list per parameter, in
  ''' parameter order. Workspace.Current is switched to this task's workspace during each evaluation
  ''' and restored afterwards, even on failure. Any evaluation error is rethrown wrapped with the
  ''' parameter's name.
  ''' </summary>
  Friend Function EvaluateParameterDefaultValues() As IEnumerable(Of EvaluatedParameterValue)
    Dim lEvaluatedParameterValues As New List(Of EvaluatedParameterValue)
    Dim lParameterValue As New ObjectList
    Dim lOldWorkspaceContext As QuabeTor.Server.Persistency.Entities.Workspace = Nothing

    For Each lTaskParameter In Me.Parameters
      ' A single buffer is reused for all parameters and cleared before each one.
      lParameterValue.Clear()
      Try
        lOldWorkspaceContext = QuabeTor.Server.Persistency.Entities.Workspace.Current
        ' Expressions evaluate against this task's workspace regardless of which workspace the
        ' caller had set as current.
        QuabeTor.Server.Persistency.Entities.Workspace.Current = Me.Workspace
        For Each lExpression In lTaskParameter.DefaultValues
          lParameterValue.AddRange(CType(lExpression.Evaluate(), IEnumerable(Of Object)))
        Next
      Catch ex As Exception
        Throw New Exception($"An exception occurred when evaluating the default values for parameter '{lTaskParameter.Name}'.", ex)
      Finally
        QuabeTor.Server.Persistency.Entities.Workspace.Current = lOldWorkspaceContext
      End Try

      ' Each result is built from a ToArray snapshot rather than the reused buffer, which is
      ' cleared for the next parameter.
      lEvaluatedParameterValues.Add(New EvaluatedParameterValue(lTaskParameter.Name, New ObjectList(lParameterValue.ToArray)))
    Next

    Return lEvaluatedParameterValues
  End Function

#End Region

  ''' <summary>
  ''' Holds the per-job parameter value sets produced by splitting the parallelization parameter.
  ''' </summary>
  Friend Class TaskParallelizationDetails

#Region "Constructor"
    ''' <summary>
    ''' Called with no arguments, the ParamArray yields an empty JobDetails array, which callers
    ''' treat as "not parallelized".
    ''' </summary>
    Private Sub New(ParamArray pJobDetails() As TaskParallelizationJobDetails)
      Me.JobDetails = pJobDetails
    End Sub

#End Region

#Region "Properties"
    Friend ReadOnly Property JobDetails As TaskParallelizationJobDetails() = Nothing

#End Region

#Region "Methods"
    ''' <summary>
    ''' Splits the values of the parallelization parameter across jobs. Each job gets a contiguous
    ''' chunk of that parameter plus clones of every other parameter value. The job count is the
    ''' jobs expression capped at the number of values. Each job takes the remaining items divided
    ''' by the remaining jobs, rounded by CInt, so the last job takes everything left.
    ''' </summary>
    Friend Shared Function FromTask(pTask As Task, Optional pParameterValues As IEnumerable(Of EvaluatedParameterValue) = Nothing) As TaskParallelizationDetails
      Dim lTaskParallelizationJobDetails As New List(Of TaskParallelizationJobDetails)
      Dim lEvaluatedParameterValues As New List(Of EvaluatedParameterValue)
      Dim lParameterSuppliedExplicitly As Boolean = False
      Dim lParameterValues As List(Of EvaluatedParameterValue) = Nothing
      Dim lNumberOfJobs As Integer = Integer.MinValue
      Dim lRemainingNumberOfJobs As Integer = Integer.MinValue
      Dim lObjectList As ObjectList = Nothing
      Dim lNumberOfItemsPerJobs As Integer = Integer.MinValue
      Dim lObjectListPerJob As ObjectList = Nothing
      Dim lShouldCreateTaskExecutionContext As Boolean = False

      'If the Task is not parallelized, return no parallelization details
      If Not pTask.EnableParallelization Then
        ' Returns empty details, so the callers' JobDetails.Count > 1 check is false.
        Return New TaskParallelizationDetails()
      End If

      'Evaluate the parameter values, supplied or defaults
      If pParameterValues Is Nothing Then
        ' With no supplied values, every parameter comes from its defaults.
        lEvaluatedParameterValues.AddRange(pTask.EvaluateParameterDefaultValues)
      Else
        lEvaluatedParameterValues.AddRange(pParameterValues)
        For Each lEvaluatedParameterValue In lEvaluatedParameterValues
          If lEvaluatedParameterValue.ParameterName = pTask.ParallelizationParameterName Then
            lParameterSuppliedExplicitly = True
          End If
        Next
        ' If the supplied values lack the parallelization parameter, only that parameter's default
        ' is added; other missing parameters are not filled in.
        If Not lParameterSuppliedExplicitly Then
          'The parameter that the task is parallelized on was not supplied explicitly, get the default values and put them in our list
          For Each lDefaultValue In pTask.EvaluateParameterDefaultValues
            If lDefaultValue.ParameterName = pTask.ParallelizationParameterName Then
              lEvaluatedParameterValues.Add(lDefaultValue)
              Exit For
            End If
          Next
        End If
      End If

      'Get the number of jobs that the task should be parallelized on and how the parameter values should be distributed across the jobs
      If TaskExecutionContext.Current Is Nothing Then
        ' The jobs expression may need the parameter values, so a temporary context is created
        ' when none exists. It is removed again in Finally; an existing context is left untouched.
        lShouldCreateTaskExecutionContext = True
        TaskExecutionContext.Current = New TaskExecutionContext(pTask, lEvaluatedParameterValues)
      End If
      Try
        'Get the number of jobs
        lNumberOfJobs = pTask.NumberOfParallelizedJobs.EvaluateScalar(Of Integer)()
        ' A count of zero or less throws, and callers turn this into an Exception duty.
        If lNumberOfJobs <= 0 Then
          Throw New Exception("The 'Number Of Jobs' expression returned a value less than or equal to zero.")
        End If

        'Get the number of values in the parameter
        For Each lEvaluatedParameterValue In lEvaluatedParameterValues
          ' If the name appears more than once, the last matching value is used.
          If lEvaluatedParameterValue.ParameterName = pTask.ParallelizationParameterName Then
            lObjectList = lEvaluatedParameterValue.Value
          End If
        Next

        'Don't exceed the number of parameters that we actually have
        lNumberOfJobs = Math.Min(lNumberOfJobs, lObjectList.Count)

        'Split the parameter values
        For lJobNumber = 1 To lNumberOfJobs
          ' Example with 10 values and 3 jobs: job 1 takes CInt(10/3) = 3. Job 2 takes CInt(7/2) =
          ' 4, because CInt rounds 3.5 to the even number 4. Job 3 takes 3/1 = 3.
          lRemainingNumberOfJobs = lNumberOfJobs - (lJobNumber - 1)
          lNumberOfItemsPerJobs = CInt(lObjectList.Count / lRemainingNumberOfJobs)
          lObjectListPerJob = New ObjectList
          For lCounter = 1 To lNumberOfItemsPerJobs
            ' Items are taken from the front of the parameter's list and removed from it, so the
            ' next job starts where this one ended.
            lObjectListPerJob.Add(lObjectList.First)
            lObjectList.RemoveAt(0)
          Next
          lParameterValues = New List(Of EvaluatedParameterValue)
          ' Rebuilds the full parameter set for each job. The split parameter gets this job's
          ' chunk, and every other value is cloned so each job has its own copy.
          For Each lEvaluatedParameterValue In lEvaluatedParameterValues
            If lEvaluatedParameterValue.ParameterName = pTask.ParallelizationParameterName Then
              lParameterValues.Add(New EvaluatedParameterValue(lEvaluatedParameterValue.ParameterName, lObjectListPerJob))
            Else
              lParameterValues.Add(DirectCast(lEvaluatedParameterValue.GetClone, EvaluatedParameterValue))
            End If
          Next
          lTaskParallelizationJobDetails.Add(New TaskParallelizationJobDetails(lJobNumber, lParameterValues))
        Next

        Return New TaskParallelizationDetails(lTaskParallelizationJobDetails.ToArray)
      Catch ex As Exception
        Throw
      Finally
        ' Clears only a context that this method created, so a caller's existing context survives.
        If lShouldCreateTaskExecutionContext Then
          TaskExecutionContext.Current = Nothing
        End If
      End Try

    End Function

#End Region

  End Class

  ''' <summary>
  ''' Pairs a one-based job number with that job's full parameter value set.
  ''' </summary>
  Friend Class TaskParallelizationJobDetails

#Region "Constructor"
    Friend Sub New(pJobNumber As Integer,
                   pParameterValues As IEnumerable(Of EvaluatedParameterValue))
      Me.JobNumber = pJobNumber
      Me.ParameterValues = pParameterValues
    End Sub

#End Region

#Region "Properties"
    Friend ReadOnly Property JobNumber As Integer = Integer.MinValue
    Friend ReadOnly Property ParameterValues As IEnumerable(Of EvaluatedParameterValue) = Nothing

#End Region

  End Class
End Class
End Namespace
