' Runs one background loop that collects execution duty groups from tasks, due requests, alerts,
' subscriptions and in-process custom groups. It starts one Executor per duty while licensed
' capacity allows, and settles the results those executors hand back. FinishExecution persists a
' past-execution record, patches last-execution timestamps, writes data-exchange output, sends
' notification mails and finally queues the result. The next pass of Run drains that queue,
' releases executors and completes requests and custom groups. Start, pause and stop set a
' requested state that Run polls, while callers poll the current state until it matches.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Communication
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Repository
Imports System.Threading
Imports QuabeTor.Server.Persistency.Patching
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.FeatureFlags
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Exchange
Imports QuabeTor.Server.Configuration
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.Collections

Namespace Execution
  ''' <summary>
  ''' Holds the engine lock inherited from Lockable; the members that change Executors, the
  ''' duty-group maps or the state take it with Using Me.CreateLock, so the core thread and caller
  ''' threads work on consistent data.
  ''' </summary>
  Class ExecutionEngine
    Inherits Lockable

#Region "Fields"
    ''' <summary>
    ''' Backing value for CurrentState; it is assigned only in the property setter, so each real
    ''' state transition is logged.
    ''' </summary>
    Private m_CurrentState As ExecutionEngineState = ExecutionEngineState.Stopped
#End Region

#Region "Properties"
    ''' <summary>
    ''' Thread running Run; Nothing means no loop is active, which StartEngine uses to decide
    ''' whether to create one, and Run clears it when it stops or ends on an exception.
    ''' </summary>
    Private Property CoreThread As Thread = Nothing
    Private Property CurrentState As ExecutionEngineState
      Get
        Return m_CurrentState
      End Get
      Set(pValue As ExecutionEngineState)
        ' The old value is captured before assignment so the log line can name both states;
        ' setting the same state again logs nothing.
        Dim lCurrentState As ExecutionEngineState = Me.CurrentState
        If pValue <> Me.CurrentState Then
          m_CurrentState = pValue
          Me.LogWriter.WriteInformation("The execution engine has changed its state from '" & lCurrentState.ToString & "' to '" & pValue.ToString & "'.")
        End If
      End Set
    End Property
    ''' <summary>
    ''' State the core thread is asked to reach; Run polls it on each cycle, and callers wait on
    ''' CurrentState to see the request honoured.
    ''' </summary>
    Private Property RequestedState As ExecutionEngineState = ExecutionEngineState.Running
    ''' <summary>
    ''' One Executor per duty currently being run; Run adds and removes entries under the engine
    ''' lock, and the licence limit is checked against the entries whose duty does not use an
    ''' additional executor.
    ''' </summary>
    Private ReadOnly Property Executors As New List(Of Executor)
    ''' <summary>
    ''' Queue of finished results: FinishExecution appends under the list's own lock, and Run drains
    ''' it, releasing executors and completing groups.
    ''' </summary>
    Private ReadOnly Property ExecutionResults As New ConcurrentList(Of ExecutionResult)
    ''' <summary>
    ''' Groups added at run time through AddCustomDutyGroup; GetDutyGroups offers them alongside
    ''' repository-derived groups until their last duty has a processed result.
    ''' </summary>
    Private ReadOnly Property CustomDutyGroups As New ConcurrentList(Of ExecutionDutyGroup)
    ''' <summary>
    ''' Links a running duty to the custom groups it spawned, so aborting that duty can cascade to
    ''' its descendants.
    ''' </summary>
    Private ReadOnly Property ChildDutyGroupsByParentDuty As New Dictionary(Of ExecutionDuty, List(Of ExecutionDutyGroup))
    ''' <summary>
    ''' For each assigned group key, the ids of its duties that have not yet produced a processed
    ''' result; the key is removed when its list becomes empty.
    ''' </summary>
    Private ReadOnly Property AssignedDutyIdsByDutyGroupKeys As New Dictionary(Of String, List(Of Guid))
    ''' <summary>
    ''' Results of custom-group duties, held until RetrieveCustomDutyExecutionResult takes each one
    ''' out.
    ''' </summary>
    Private ReadOnly Property AcceptedExecutionResultsByCustomDuty As New ConcurrentDictionary(Of ExecutionDuty, ExecutionResult)
    Private ReadOnly Property LogWriter As New RawLogWriter("ExecutionEngine")
    ''' <summary>
    ''' Thread of the current repository clean-up; Run resets it to Nothing after the thread has
    ''' ended, so a later day can start a new one.
    ''' </summary>
    Private Property RepositoryCleanUpThread As Thread = Nothing
#End Region

    ''' <summary>
    ''' Creates the core thread only if none exists, so a repeated call, or a call while paused,
    ''' does not start a second loop; a paused loop instead sees the Running request and resumes.
    ''' </summary>
    Friend Sub StartEngine()
      Using Me.CreateLock
        If Me.CoreThread Is Nothing Then
          Me.RequestedState = ExecutionEngineState.Running
          Me.CoreThread = ThreadSupporter.CreateThread(AddressOf Run)
          Me.CoreThread.Name = "ExecutionEngine.Run"
          Me.CoreThread.Start()
          Monitoring.Instance.IncrementThreadStart(Me.CoreThread.Name)
        End If
      End Using

      ' Blocks until Run reports Running; a fresh thread gets there after its first state check,
      ' about one second of 200 ms polls.
      Me.RequestAndWaitForState(ExecutionEngineState.Running)
    End Sub
    ''' <summary>
    ''' Returns once Run has set Paused; running executors are not aborted, Run just stops assigning
    ''' duties and processing results.
    ''' </summary>
    Friend Sub PauseEngine()
      Me.RequestAndWaitForState(ExecutionEngineState.Paused)
    End Sub
    ''' <summary>
    ''' Returns once Run has aborted its executors, cleared its bookkeeping and exited.
    ''' </summary>
    Friend Sub StopEngine()
      Me.RequestAndWaitForState(ExecutionEngineState.Stopped)
    End Sub
    ''' <summary>
    ''' Sets the request under the lock, then polls CurrentState every 50 ms, releasing the lock
    ''' between checks so Run can take it and change state; there is no timeout, so the call returns
    ''' only when Run reaches the requested state.
    ''' </summary>
    Private Sub RequestAndWaitForState(pState As ExecutionEngineState)
      Using Me.CreateLock
        Me.RequestedState = pState
      End Using

      Do
        Using Me.CreateLock
          If Me.CurrentState = pState Then Exit Do
        End Using
        Thread.Sleep(TimeSpan.FromMilliseconds(50))
      Loop
    End Sub
    ''' <summary>
    ''' Each cycle checks the licence, honours stop or pause, starts the clean-up thread when due,
    ''' settles or assigns duty groups within the parallel limit, then processes queued results. An
    ''' unhandled exception ends the loop and leaves the engine Stopped.
    ''' </summary>
    Private Sub Run()
      Dim lNewDutyGroups As List(Of ExecutionDutyGroup) = Nothing

      Dim lNoLicense As Boolean = False
      Dim lLicenseErrorLogged As Boolean = False
      Dim lPlannedDuties As New List(Of ExecutionDuty)
      Dim lParallelExecutions As Int16 = Int16.MinValue
      Dim lUsedLicensedExecutors As Int16 = Int16.MinValue

      Dim lServerStatistics As ServerStatistics = Nothing
      Dim lAllCustomDutyGroupsFinished As Boolean = False
      Dim lLastDutyAssignment As DateTime = Date.Now
      Dim lDutyLimitReached As Boolean = False
      Dim lCurrentDutyExecutorCount As Integer = Integer.MinValue

      Try
        Do
          lNoLicense = False
          ' The licence is re-read every cycle, so a licence that becomes valid later lets
          ' execution resume without a restart; the warning is logged once per lifetime of this
          ' thread.
          If LicenseConfiguration.GetLicense Is Nothing OrElse LicenseConfiguration.GetLicense.IsValid = False Then
            lNoLicense = True
            If Not lLicenseErrorLogged Then
              Me.LogWriter.WriteWarning("The license of the server is not valid. No executions will be performed.")
              lLicenseErrorLogged = True
            End If
          End If

          ' Checks the requested state up to five times, 200 ms apart. Stop and pause act at once;
          ' while Running all five checks pass, so each cycle begins with about one second of
          ' waiting.
          For lTryAttempt = 1 To 5
            Using Me.CreateLock
              Select Case Me.RequestedState
                Case ExecutionEngineState.Stopped
                  ' Calls AbortDutyExecution on each executor while holding the lock, then drops
                  ' all executors and group bookkeeping; ExecutionResults is not cleared here.
                  For Each lExecutor In Me.Executors
                    lExecutor.AbortDutyExecution()
                  Next
                  Me.Executors.Clear()
                  Me.AssignedDutyIdsByDutyGroupKeys.Clear()
                  Me.CoreThread = Nothing
                  Me.CurrentState = ExecutionEngineState.Stopped
                  Return
                Case ExecutionEngineState.Paused
                  ' Continue Do leaves the Using block, releasing the lock, and restarts the cycle
                  ' at the licence check, so no duties are assigned and no results are processed
                  ' while paused.
                  Me.CurrentState = ExecutionEngineState.Paused
                  Continue Do
                Case Else
                  Exit Select
              End Select
            End Using
            Thread.Sleep(TimeSpan.FromMilliseconds(200))
          Next
          ' Reached only when all five checks saw Running.
          Using Me.CreateLock
            Me.CurrentState = ExecutionEngineState.Running
          End Using
          If lDutyLimitReached Then
            Thread.Sleep(2000)
            Continue Do
          End If

          Using Me.CreateLock
            lCurrentDutyExecutorCount = Me.Executors.Count
          End Using
          If lCurrentDutyExecutorCount = 0 Then
            If Date.Now >= lLastDutyAssignment Then
              lLastDutyAssignment = lLastDutyAssignment.AddMinutes(30)
            End If
          End If

          ' Without a valid licence the cycle still honours stop and pause above, but assigns
          ' nothing and processes no results, retrying every two seconds.
          If lNoLicense Then
            Thread.Sleep(2000)
            Continue Do
          End If

          ' A finished clean-up thread is forgotten so the check below can start a new one.
          If Me.RepositoryCleanUpThread IsNot Nothing AndAlso Not Me.RepositoryCleanUpThread.IsAlive Then
            Me.RepositoryCleanUpThread = Nothing
          End If
          lServerStatistics = ServerStatistics.Read
          ' Clean-up is due when it has never run (MaxValue) or the stored UTC day-of-month
          ' differs from today's. It starts only during the configured local hour and only if no
          ' clean-up thread exists. Example: RepositoryCleanUpHour 3, last run yesterday: a cycle
          ' at 03:10 local starts it, and the timestamp CleanUpRepository writes prevents another
          ' start that day.
          If lServerStatistics.LastRepositoryCleanUpDateTimeUtc = Date.MaxValue OrElse lServerStatistics.LastRepositoryCleanUpDateTimeUtc.Day <> Date.UtcNow.Day Then
            If Date.Now.Hour = ServerConfiguration.Read.RepositoryCleanUpHour AndAlso Me.RepositoryCleanUpThread Is Nothing Then
              Me.RepositoryCleanUpThread = New Thread(AddressOf Me.CleanUpRepository)
              Me.RepositoryCleanUpThread.Name = "CleanUpRepository"
              Me.RepositoryCleanUpThread.Start()
              Monitoring.Instance.IncrementThreadStart(Me.RepositoryCleanUpThread.Name)
            End If
          End If

          ' Effective concurrency is the smaller of the licensed and configured executor counts,
          ' e.g. a licence for 4 and NumberOfExecutors 6 give 4.
          lParallelExecutions = Math.Min(LicenseConfiguration.GetLicense.ParallelExecutions, ServerConfiguration.Read.NumberOfExecutors)

          Using Me.CreateLock
            lPlannedDuties.Clear()
            ' Recounted from scratch each cycle: only executors whose duty does not use an
            ' additional executor consume licensed capacity.
            lUsedLicensedExecutors = 0
            For Each lExecutor In Me.Executors
              If Not lExecutor.Duty.UsesAdditionalExecutor Then
                lUsedLicensedExecutors += 1
              End If
              lPlannedDuties.Add(lExecutor.Duty)
            Next
            ' Groups come in GetDutyGroups order (tasks, due requests, alerts, subscriptions,
            ' custom groups), and that order decides which groups get capacity first when it is
            ' short.
            lNewDutyGroups = Me.GetDutyGroups.ToList

            'Detect and settle duty groups, which ContinuationType is Exception, but at least one of the parent duties failed.
            'The necessary for the settlement is that the duty group has not been assigned yet.
            For Each lNewDutyGroup In lNewDutyGroups.ToList
              ' Each duty in such a group is recorded as Failed, with a log built from the duty's
              ' exception and its planned time as both start and end; the group is then dropped
              ' from this cycle's list so it is not also assigned.
              If lNewDutyGroup.ContinuationType = ExecutionDuty.ExecutionDutyContinuationType.Exception Then
                If Not Me.IsDutyGroupAssigned(lNewDutyGroup) Then
                  For Each lDuty In lNewDutyGroup.Duties
                    ' FinishExecution runs synchronously on the core thread while the lock is
                    ' held, including persistence and any notification mails; its result joins the
                    ' queue and is processed further down in this same cycle.
                    Me.FinishExecution(New ExecutionResult(lDuty, New ExecutionLog({Task.CreateTaskExecutionFailedExecutionLogEntry(lDuty.Exception)}), ExecutionResultType.Failed, lDuty.PlannedExecutionDateTimeUtc, lDuty.PlannedExecutionDateTimeUtc, {}), {})
                  Next
                  lNewDutyGroups.Remove(lNewDutyGroup)
                End If
              End If
            Next

            'Detect and settle duty groups, which ContinuationType is Skipped, but none of the parent duties was successful.
            'The necessary for the settlement is that the duty group has not been assigned yet.
            For Each lNewDutyGroup In lNewDutyGroups.ToList
              If lNewDutyGroup.ContinuationType = ExecutionDuty.ExecutionDutyContinuationType.Skipped Then
                If Not Me.IsDutyGroupAssigned(lNewDutyGroup) Then
                  For Each lDuty In lNewDutyGroup.Duties
                    ' Same settlement with a Skipped result and an empty log, which leads
                    ' FinishExecution to send the skipped-execution mail when the workspace has
                    ' notifications on.
                    Me.FinishExecution(New ExecutionResult(lDuty, New ExecutionLog({}), ExecutionResultType.Skipped, lDuty.PlannedExecutionDateTimeUtc, lDuty.PlannedExecutionDateTimeUtc, {}), {})
                  Next
                  lNewDutyGroups.Remove(lNewDutyGroup)
                End If
              End If
            Next


            For Each lNewDutyGroup In lNewDutyGroups.ToList
              ' A group is assigned whole or not at all and must fit in the remaining licensed
              ' capacity. Example: limit 4 with 3 in use; a group needing 2 waits, while a later
              ' group needing 1 is taken. Groups that still have executors are skipped via
              ' IsDutyGroupAssigned.
              If Not Me.IsDutyGroupAssigned(lNewDutyGroup) AndAlso lUsedLicensedExecutors + lNewDutyGroup.RequiredLicenseRelevantExecutors <= lParallelExecutions Then
                ' Dictionary.Add throws on a duplicate key; keys leave this map in the result pass
                ' below once all the group's duties have reported.
                Me.AssignedDutyIdsByDutyGroupKeys.Add(lNewDutyGroup.Key, New List(Of Guid))
                For Each lDuty In lNewDutyGroup.Duties
                  ' The group key stored on the executor is what IsDutyGroupAssigned compares.
                  Me.Executors.Add(New Executor(Me, lNewDutyGroup.Key, lDuty))
                  Me.AssignedDutyIdsByDutyGroupKeys(lNewDutyGroup.Key).Add(lDuty.Id)
                  If Not lDuty.UsesAdditionalExecutor Then
                    lUsedLicensedExecutors += 1
                  End If
                Next
              End If
            Next
          End Using

          ' Both locks are held so FinishExecution cannot append while the queue is drained;
          ' ToList iterates a snapshot because entries are removed inside the loop.
          Using Me.CreateLock
            Using Me.ExecutionResults.CreateLock
              For Each lResult In Me.ExecutionResults.ToList
                ' Reset for each result. It stays True when the duty belongs to no tracked group,
                ' e.g. a settled Exception or Skipped group that was never assigned; otherwise it
                ' shows whether the duty's group has just emptied.
                lAllCustomDutyGroupsFinished = True
                For Each lItem In Me.AssignedDutyIdsByDutyGroupKeys.ToList
                  ' Example: key K holds ids {a, b}; result a leaves {b} and sets False, then
                  ' result b empties the list, removes K and sets True.
                  If lItem.Value.Contains(lResult.Duty.Id) Then
                    lItem.Value.Remove(lResult.Duty.Id)
                    If lItem.Value.Count > 0 Then
                      lAllCustomDutyGroupsFinished = False
                    Else
                      lAllCustomDutyGroupsFinished = True
                      Me.AssignedDutyIdsByDutyGroupKeys.Remove(lItem.Key)
                    End If
                  End If
                Next
                ' Frees this duty's executor, so its capacity is counted as available on the next
                ' cycle.
                For Each lExecutor In Me.Executors.ToList
                  If lExecutor.Duty.Id = lResult.Duty.Id Then
                    Me.Executors.Remove(lExecutor)
                    Exit For
                  End If
                Next
                ' Custom-group results are parked here for a later
                ' RetrieveCustomDutyExecutionResult call.
                For Each lCustomDutyGroup In Me.CustomDutyGroups.ToList
                  If lCustomDutyGroup.Duties.Contains(lResult.Duty) Then
                    Me.AcceptedExecutionResultsByCustomDuty.Add(lResult.Duty, lResult)
                    Exit For
                  End If
                Next
                ' The custom group is dropped only after its last duty reports, and GetDutyGroups
                ' stops offering it from then on.
                If lAllCustomDutyGroupsFinished Then
                  For Each lCustomDutyGroup In Me.CustomDutyGroups.ToList
                    If lCustomDutyGroup.Duties.Contains(lResult.Duty) Then
                      Me.CustomDutyGroups.Remove(lCustomDutyGroup)
                      Exit For
                    End If
                  Next
                End If
                ' The finished duty's parent link is dropped, so a later AbortDuty for it finds no
                ' descendants.
                If Me.ChildDutyGroupsByParentDuty.ContainsKey(lResult.Duty) Then
                  Me.ChildDutyGroupsByParentDuty.Remove(lResult.Duty)
                End If
                ' A request is completed only when its duty's group has finished, so it is marked
                ' processed once rather than per duty.
                If TypeOf lResult.Duty Is RequestedTaskExecutionDuty Then
                  If lAllCustomDutyGroupsFinished Then
                    Me.FinishRequest(lResult)
                  End If
                End If
                Me.ExecutionResults.Remove(lResult)
              Next
            End Using
          End Using
        Loop
      Catch pException As Exception
        ' Clearing CoreThread lets a later StartEngine create a fresh loop; executors and group
        ' bookkeeping are left as they are.
        Using Me.CreateLock
          Me.CoreThread = Nothing
          Me.CurrentState = ExecutionEngineState.Stopped
        End Using
        Me.LogWriter.WriteException(pException, "")
      End Try
    End Sub
    ''' <summary>
    ''' Snapshot of the state plus each executor's duty status, taken under the lock; executors
    ''' returning Nothing from GetDutyStatus are left out.
    ''' </summary>
    Friend Function GetStatus() As ExecutionEngineStatus
      Dim lResult As ExecutionEngineStatus = Nothing
      Dim lDutyStatus As ExecutionDutyStatus = Nothing

      Using Me.CreateLock
        lResult = New ExecutionEngineStatus(Me.CurrentState)
        For Each lExecutor In Me.Executors
          lDutyStatus = lExecutor.GetDutyStatus
          If lDutyStatus IsNot Nothing Then
            lResult.DutyStatuses.Add(lDutyStatus)
          End If
        Next
      End Using

      Return lResult
    End Function
    Friend Function GetExecutorCount() As Integer
      Return Me.Executors.Count
    End Function
    Friend Function GetExecutionEngineState() As ExecutionEngineState
      Return Me.CurrentState
    End Function
    ''' <summary>
    ''' Rebuilds the full candidate list on every cycle from the repository: all tasks, alerts and
    ''' subscriptions, and only requests that are unprocessed and planned for now or earlier, with
    ''' custom groups last. Each entity's own GetExecutionDutyGroups decides whether it yields any
    ''' groups at that moment.
    ''' </summary>
    Private Function GetDutyGroups() As IEnumerable(Of ExecutionDutyGroup)
      Dim lDutyGroups As New List(Of ExecutionDutyGroup)
      For Each lTask In RuntimeContext.Repository.QueryEntities(Of Task)()
        lDutyGroups.AddRange(lTask.GetExecutionDutyGroups)
      Next
      ' HasBeenProcessed is set by FinishRequest, so a completed request drops out of this query.
      For Each lRequest In RuntimeContext.Repository.QueryEntities(Of Request)(New Querying.EntityPropertyQueryCondition(NameOf(Request.HasBeenProcessed), EntityPropertyQueryOperator.Equals, False), New Querying.EntityPropertyQueryCondition(NameOf(Request.PlannedExecutionDateTimeUtc), EntityPropertyQueryOperator.LessThanOrEquals, DateTime.UtcNow))
        lDutyGroups.AddRange(lRequest.GetExecutionDutyGroups)
      Next
      For Each lAlert In RuntimeContext.Repository.QueryEntities(Of Alert)()
        lDutyGroups.AddRange(lAlert.GetExecutionDutyGroups)
      Next
      For Each lSubscription In RuntimeContext.Repository.QueryEntities(Of Subscription)()
        lDutyGroups.AddRange(lSubscription.GetExecutionDutyGroups)
      Next
      For Each lCustomDutyGroup In Me.CustomDutyGroups
        lDutyGroups.Add(lCustomDutyGroup)
      Next
      Return lDutyGroups
    End Function
    ''' <summary>
    ''' A group counts as assigned while any executor with its key remains, i.e. until the result of
    ''' its last duty has been processed by Run.
    ''' </summary>
    Private Function IsDutyGroupAssigned(pDutyGroup As ExecutionDutyGroup) As Boolean
      Using Me.CreateLock
        For Each lExecutor In Me.Executors
          If lExecutor.DutyGroupKey = pDutyGroup.Key Then Return True
        Next
      End Using
      Return False
    End Function

#Region "Custom Duty Group Interaction"
    ''' <summary>
    ''' Registers a group produced during execution. When called inside a running task
    ''' (TaskExecutionContext.Current is set), the group is also linked to that duty so aborting the
    ''' parent reaches it; otherwise it gets no parent link.
    ''' </summary>
    Friend Sub AddCustomDutyGroup(pDutyGroup As ExecutionDutyGroup)
      Using Me.CreateLock
        Me.CustomDutyGroups.Add(pDutyGroup)
        If TaskExecutionContext.Current IsNot Nothing Then
          With TaskExecutionContext.Current
            If Not Me.ChildDutyGroupsByParentDuty.ContainsKey(.Duty) Then
              Me.ChildDutyGroupsByParentDuty.Add(.Duty, New List(Of ExecutionDutyGroup))
            End If
            Me.ChildDutyGroupsByParentDuty(.Duty).Add(pDutyGroup)
          End With
        End If
      End Using
    End Sub
    Friend Sub AbortDuty(pId As Guid)
      Me.AbortDuty(pId, False)
    End Sub
    Friend Sub AbortDutyAsync(pId As Guid)
      Me.AbortDuty(pId, True)
    End Sub
    ''' <summary>
    ''' Collects the target id and every duty id in its descendant groups, removes those groups from
    ''' CustomDutyGroups so they are not assigned later, and unlinks their duties as parents. The
    ''' abort calls run after the lock is released, on a copy of Executors, so the list can change
    ''' meanwhile without disturbing the loop. Ids with no executor, such as children not yet
    ''' started, simply match nothing.
    ''' </summary>
    Private Sub AbortDuty(pId As Guid, pAsync As Boolean)
      Dim lExecutors As IEnumerable(Of Executor) = Nothing
      Dim lDutyIdsToAbort As New List(Of Guid)
      Dim lChildDutyGroups As New List(Of ExecutionDutyGroup)

      Using Me.CreateLock
        lDutyIdsToAbort.Add(pId)
        lChildDutyGroups.AddRange(Me.GetAllChildDutyGroups(pId))
        For Each lChildDutyGroup In lChildDutyGroups
          For Each lDuty In lChildDutyGroup.Duties
            lDutyIdsToAbort.Add(lDuty.Id)
          Next
        Next
        For Each lCustomDutyGroup In lChildDutyGroups
          Me.CustomDutyGroups.Remove(lCustomDutyGroup)
          For Each lDuty In lCustomDutyGroup.Duties
            Me.ChildDutyGroupsByParentDuty.Remove(lDuty)
          Next
        Next
        lExecutors = Me.Executors.ToList
      End Using

      For Each lExecutor In lExecutors
        If lDutyIdsToAbort.Contains(lExecutor.Duty.Id) Then
          If pAsync Then
            lExecutor.AbortDutyExecutionAsync()
          Else
            lExecutor.AbortDutyExecution()
          End If
        End If
      Next
    End Sub
    ''' <summary>
    ''' Example: duty A spawned group G1 containing duty B, and B spawned G2;
    ''' GetAllChildDutyGroups(A.Id) returns G1, then G2.
    ''' </summary>
    Private Function GetAllChildDutyGroups(pDutyId As Guid) As IEnumerable(Of ExecutionDutyGroup)
      Dim lResult As New List(Of ExecutionDutyGroup)

      Using Me.CreateLock
        For Each lParentDuty In Me.ChildDutyGroupsByParentDuty
          If lParentDuty.Key.Id = pDutyId Then
            Me.CollectChildDutyGroups(lParentDuty.Key, lResult)
          End If
        Next
      End Using

      Return lResult
    End Function
    ''' <summary>
    ''' Depth-first: each group is added before the groups spawned by its own duties.
    ''' </summary>
    Private Sub CollectChildDutyGroups(pDuty As ExecutionDuty, pResult As List(Of ExecutionDutyGroup))
      If Me.ChildDutyGroupsByParentDuty.ContainsKey(pDuty) Then
        For Each lDutyGroup In Me.ChildDutyGroupsByParentDuty(pDuty)
          pResult.Add(lDutyGroup)
          For Each lDuty In lDutyGroup.Duties
            Me.CollectChildDutyGroups(lDuty, pResult)
          Next
        Next
      End If
    End Sub
    Friend Function RetrieveCustomDutyExecutionResult(pCustomDuty As ExecutionDuty) As ExecutionResult
      Return Me.RetrieveCustomDutyExecutionResult(pCustomDuty.Id)
    End Function
    ''' <summary>
    ''' One-shot hand-off: the first matching entry is removed and returned, so a second call for
    ''' the same id gets Nothing, as does a call made before Run has processed the duty's result.
    ''' </summary>
    Friend Function RetrieveCustomDutyExecutionResult(pCustomDutyId As Guid) As ExecutionResult
      Using Me.AcceptedExecutionResultsByCustomDuty.CreateLock
        For Each lItem In Me.AcceptedExecutionResultsByCustomDuty
          If lItem.Key.Id = pCustomDutyId Then
            Me.AcceptedExecutionResultsByCustomDuty.Remove(lItem.Key)
            Return lItem.Value
          End If
        Next
      End Using
      Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Created report documents are persisted as copies and attached to the request; a
    ''' single-document request gets the first copy, or Nothing when none was created. The request
    ''' is then marked processed and persisted, which removes it from GetDutyGroups.
    ''' </summary>
    Private Sub FinishRequest(pResult As ExecutionResult)
      Dim lRequestedDuty As RequestedTaskExecutionDuty = Nothing
      Dim lReportDocument As ReportDocument = Nothing

      lRequestedDuty = pResult.Duty.CastAs(Of RequestedTaskExecutionDuty)

      If TypeOf lRequestedDuty.Request Is CreateReportDocumentRequest Then
        lReportDocument = pResult.CreatedReportDocuments.FirstOrDefault
        If lReportDocument IsNot Nothing Then
          lReportDocument = lReportDocument.GetCopy()
          lReportDocument.Persist()
        End If
        lRequestedDuty.Request.CastAs(Of CreateReportDocumentRequest).ReportDocument = lReportDocument
      End If

      If TypeOf lRequestedDuty.Request Is CreateReportDocumentsRequest Then
        For Each lCreatedreportDocument In pResult.CreatedReportDocuments
          lReportDocument = lCreatedreportDocument.GetCopy()
          lReportDocument.Persist()
          lRequestedDuty.Request.CastAs(Of CreateReportDocumentsRequest).ReportDocuments.Add(lReportDocument)
        Next
      End If

      With lRequestedDuty.Request
        ' Custom actions are cleared only for the exact type CreateReportDocumentRequest and only
        ' while the feature flag is on, before the request is persisted.
        If FeatureFlagService.Instance.RemoveUnneededDataBeforePersist AndAlso .GetType = GetType(CreateReportDocumentRequest) Then
          .CastAs(Of CreateReportDocumentRequest).CustomActions.Clear()
        End If
        .HasBeenProcessed = True
        .Persist()
      End With
    End Sub
    ''' <summary>
    ''' Steps run in order: build repository operations, apply them in one Batch, write
    ''' data-exchange output, send notification mails, and only then queue the result. Run releases
    ''' an executor only for a result queued here, so its history is stored before its slot is
    ''' freed.
    ''' </summary>
    Friend Sub FinishExecution(pResult As ExecutionResult, pTrackedEMailedReports As TrackedEMailedReport())
      Dim lTask As Task = Nothing
      Dim lAlert As Alert = Nothing
      Dim lNotificationEmailRecipients As EntityList(Of User) = Nothing
      Dim lSubscription As Subscription = Nothing
      Dim lPatchInstructions As New List(Of EntityPropertyPatchInstruction)
      Dim lPastInitiatedTaskExecution As PastInitiatedTaskExecution = Nothing
      Dim lPastRequestedTaskExecution As PastRequestedTaskExecution = Nothing
      Dim lPastScheduledTaskExecution As PastScheduledTaskExecution = Nothing
      Dim lPastScheduledAlertTaskExecution As PastScheduledAlertTaskExecution = Nothing
      Dim lPastScheduledSubscriptionTaskExecution As PastScheduledSubscriptionTaskExecution = Nothing
      Dim lEMailMessage As EMailMessage = Nothing
      Dim lDictionary As LanguageDictionary = Nothing
      Dim lRepositoryOperations As New List(Of RepositoryOperation)
      Dim lJobNumber As String = ""
      Dim lUser As User = Nothing
      Dim lUserName As String = ""

      ' Matches the exact runtime type; a duty of any other type adds no operations, so Batch
      ' receives an empty array. Each branch persists a past-execution record and patches the
      ' owning entity read fresh from the repository, skipping the patch if that entity is no
      ' longer found.
      Select Case pResult.Duty.GetType
        Case GetType(InitiatedTaskExecutionDuty)
          lPastInitiatedTaskExecution = New PastInitiatedTaskExecution()
          lPastInitiatedTaskExecution.Log = pResult.Log
          lPastInitiatedTaskExecution.JobNumber = pResult.Duty.CastAs(Of InitiatedTaskExecutionDuty).JobNumber
          lPastInitiatedTaskExecution.Result = pResult.Type
          lPastInitiatedTaskExecution.StartDateTimeUtc = pResult.StartDateTimeUtc
          lPastInitiatedTaskExecution.EndDateTimeUtc = pResult.EndDateTimeUtc
          lPastInitiatedTaskExecution.Task = pResult.Duty.Task
          lPastInitiatedTaskExecution.Workspace = pResult.Duty.Task.Workspace
          lRepositoryOperations.Add(New PersistRepositoryOperation(lPastInitiatedTaskExecution))

          lTask = RuntimeContext.Repository.QueryEntity(Of Task)(pResult.Duty.Task.Id)
          ' Date.MaxValue marks "never executed"; otherwise the timestamp only moves forward, so
          ' an older result finishing late cannot overwrite a newer start time.
          If lTask IsNot Nothing AndAlso (lTask.LastExecutionDateTimeUtc = Date.MaxValue OrElse pResult.StartDateTimeUtc > lTask.LastExecutionDateTimeUtc) Then
            lRepositoryOperations.Add(New PatchRepositoryOperation(lTask, New EntityPropertyPatchInstruction(lTask, NameOf(lTask.LastExecutionDateTimeUtc), pResult.StartDateTimeUtc)))
          End If
        Case GetType(RequestedTaskExecutionDuty)
          lPastRequestedTaskExecution = New PastRequestedTaskExecution()
          lPastRequestedTaskExecution.Log = pResult.Log
          lPastRequestedTaskExecution.JobNumber = pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).JobNumber
          lPastRequestedTaskExecution.Result = pResult.Type
          lPastRequestedTaskExecution.StartDateTimeUtc = pResult.StartDateTimeUtc
          lPastRequestedTaskExecution.EndDateTimeUtc = pResult.EndDateTimeUtc
          lPastRequestedTaskExecution.Workspace = pResult.Duty.Task.Workspace
          lPastRequestedTaskExecution.Request = pResult.Duty.CastAs(Of RequestedTaskExecutionDuty).Request
          lRepositoryOperations.Add(New PersistRepositoryOperation(lPastRequestedTaskExecution))

          lTask = RuntimeContext.Repository.QueryEntity(Of Task)(pResult.Duty.Task.Id)
          If lTask IsNot Nothing AndAlso (lTask.LastExecutionDateTimeUtc = Date.MaxValue OrElse pResult.StartDateTimeUtc > lTask.LastExecutionDateTimeUtc) Then
            lRepositoryOperations.Add(New PatchRepositoryOperation(lTask, New EntityPropertyPatchInstruction(lTask, NameOf(lTask.LastExecutionDateTimeUtc), pResult.StartDateTimeUtc)))
          End If
        Case GetType(ScheduledTaskExecutionDuty)
          lPastScheduledTaskExecution = New PastScheduledTaskExecution()
          lPastScheduledTaskExecution.Log = pResult.Log
          lPastScheduledTaskExecution.Task = pResult.Duty.Task
          lPastScheduledTaskExecution.JobNumber = pResult.Duty.CastAs(Of ScheduledTaskExecutionDuty).JobNumber
          lPastScheduledTaskExecution.Result = pResult.Type
          lPastScheduledTaskExecution.StartDateTimeUtc = pResult.StartDateTimeUtc
          lPastScheduledTaskExecution.EndDateTimeUtc = pResult.EndDateTimeUtc
          lPastScheduledTaskExecution.Workspace = pResult.Duty.Task.Workspace
          lRepositoryOperations.Add(New PersistRepositoryOperation(lPastScheduledTaskExecution))

          lTask = RuntimeContext.Repository.QueryEntity(Of Task)(pResult.Duty.Task.Id)
          If lTask IsNot Nothing Then
            ' Patches the matching execution plan's reference time and, unless the run was
            ' Skipped, the task's last execution time, both in one patch operation.
            Me.AddLastExecutionReferencePatchInstruction(lTask.ExecutionPlans.FirstOrDefault(Function(qExecutionPlan) qExecutionPlan.Id = pResult.Duty.CastAs(Of ScheduledTaskExecutionDuty).ExecutionPlan.Id), pResult.Duty.CastAs(Of ScheduledTaskExecutionDuty).PlannedExecutionDateTimeUtc, lPatchInstructions)

            If pResult.Type <> ExecutionResultType.Skipped Then
              If lTask.LastExecutionDateTimeUtc = Date.MaxValue OrElse pResult.StartDateTimeUtc > lTask.LastExecutionDateTimeUtc Then
                lPatchInstructions.Add(New EntityPropertyPatchInstruction(lTask, NameOf(lTask.LastExecutionDateTimeUtc), pResult.StartDateTimeUtc))
              End If
            End If

            lRepositoryOperations.Add(New PatchRepositoryOperation(lTask, lPatchInstructions.ToArray))
          End If
        Case GetType(ScheduledAlertExecutionDuty)
          lPastScheduledAlertTaskExecution = New PastScheduledAlertTaskExecution()
          lPastScheduledAlertTaskExecution.Log = pResult.Log
          lPastScheduledAlertTaskExecution.Alert = pResult.Duty.CastAs(Of ScheduledAlertExecutionDuty).Alert
          lPastScheduledAlertTaskExecution.Result = pResult.Type
          lPastScheduledAlertTaskExecution.StartDateTimeUtc = pResult.StartDateTimeUtc
          lPastScheduledAlertTaskExecution.EndDateTimeUtc = pResult.EndDateTimeUtc
          lPastScheduledAlertTaskExecution.Workspace = pResult.Duty.Task.Workspace
          lRepositoryOperations.Add(New PersistRepositoryOperation(lPastScheduledAlertTaskExecution))

          lAlert = RuntimeContext.Repository.QueryEntity(Of Alert)(pResult.Duty.CastAs(Of ScheduledAlertExecutionDuty).Alert.Id)
          If lAlert IsNot Nothing Then
            ' Alerts and subscriptions have one plan each; unlike scheduled tasks, their last
            ' execution time is advanced even for Skipped results.
            Me.AddLastExecutionReferencePatchInstruction(lAlert.ExecutionPlan, pResult.Duty.CastAs(Of ScheduledAlertExecutionDuty).PlannedExecutionDateTimeUtc, lPatchInstructions)
            If lAlert.LastExecutionDateTimeUtc = Date.MaxValue OrElse pResult.StartDateTimeUtc > lAlert.LastExecutionDateTimeUtc Then
              lPatchInstructions.Add(New EntityPropertyPatchInstruction(lAlert, NameOf(lAlert.LastExecutionDateTimeUtc), pResult.StartDateTimeUtc))
            End If
            lRepositoryOperations.Add(New PatchRepositoryOperation(lAlert, lPatchInstructions.ToArray))
          End If
        Case GetType(ScheduledSubscriptionExecutionDuty)
          lPastScheduledSubscriptionTaskExecution = New PastScheduledSubscriptionTaskExecution()
          lPastScheduledSubscriptionTaskExecution.Log = pResult.Log
          lPastScheduledSubscriptionTaskExecution.Result = pResult.Type
          lPastScheduledSubscriptionTaskExecution.StartDateTimeUtc = pResult.StartDateTimeUtc
          lPastScheduledSubscriptionTaskExecution.EndDateTimeUtc = pResult.EndDateTimeUtc
          lPastScheduledSubscriptionTaskExecution.Subscription = pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription
          lRepositoryOperations.Add(New PersistRepositoryOperation(lPastScheduledSubscriptionTaskExecution))

          lSubscription = RuntimeContext.Repository.QueryEntity(Of Subscription)(pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).Subscription.Id)
          If lSubscription IsNot Nothing Then
            Me.AddLastExecutionReferencePatchInstruction(lSubscription.ExecutionPlan, pResult.Duty.CastAs(Of ScheduledSubscriptionExecutionDuty).PlannedExecutionDateTimeUtc, lPatchInstructions)
            If lSubscription.LastExecutionDateTimeUtc = Date.MaxValue OrElse pResult.StartDateTimeUtc > lSubscription.LastExecutionDateTimeUtc Then
              lPatchInstructions.Add(New EntityPropertyPatchInstruction(lSubscription, NameOf(lSubscription.LastExecutionDateTimeUtc), pResult.StartDateTimeUtc))
            End If
            lRepositoryOperations.Add(New PatchRepositoryOperation(lSubscription, lPatchInstructions.ToArray))
          End If
      End Select

      ' All persistence for this result goes through this single Batch call.
      RuntimeContext.Repository.Batch(lRepositoryOperations.ToArray)

      ' Report previews produce no data-exchange output and, below, no notification mails.
      If Not TypeOf pResult.Duty Is ReportPreviewTaskExecutionDuty Then
        DataExchangeWriter.WriteExecutionResult(pResult)
        DataExchangeWriter.WriteTrackedEMailedReports(pTrackedEMailedReports)
      End If


      ' Job number and user name feed the mail bodies; they stay empty strings when the duty has
      ' no job number or no associated user.
      If pResult.Duty.Task.Workspace.SendNotificationEMails Then
        If pResult.Duty.HasJobNumber Then
          lJobNumber = pResult.Duty.JobNumber.ToString
        End If
        lUser = pResult.Duty.GetAssociatedUser
        If lUser IsNot Nothing Then
          lUserName = lUser.Name
        End If
      End If

      ' Recipients are gathered from the workspace's containers, de-duplicated and filtered to
      ' users with an address. Each gets a separate mail in their own language, and a failed send
      ' is logged before the loop moves on to the next user.
      If pResult.Type = ExecutionResultType.Skipped AndAlso pResult.Duty.Task.Workspace.SendNotificationEMails AndAlso Not TypeOf pResult.Duty Is ReportPreviewTaskExecutionDuty Then
        lNotificationEmailRecipients = New EntityList(Of User)
        For Each lUserContainer In pResult.Duty.Task.Workspace.NotificationEMailRecipients
          For Each lUser In lUserContainer.GetUsers
            If Not lNotificationEmailRecipients.Contains(lUser) AndAlso lUser.EMailAddress <> String.Empty Then
              lNotificationEmailRecipients.Add(lUser)
            End If
          Next
        Next
        For Each lUser In lNotificationEmailRecipients
          lEMailMessage = New EMailMessage()
          With lEMailMessage
            lDictionary = New LanguageDictionary(lUser.Language)
            .ToEMailAddresses.Add(lUser.EMailAddress)
            .Subject = lDictionary.Localize("[@Core.Phrase.EMailNotification.ExecutionSkipped.Subject@]", pResult.Duty.Task.Name)
            .Body = lDictionary.Localize("[@Core.Phrase.EMailNotification.ExecutionSkipped.Body@]", pResult.Duty.Task.Name, pResult.Duty.Task.Workspace.Name, lUserName, lJobNumber, LocalizationSupporter.GetExecutionType(pResult.Duty).GetLocalizedText(lDictionary), LocalizationSupporter.GetExecutionTrigger(pResult.Duty).GetLocalizedText(lDictionary))
            .BodyIsHtml = True
            Try
              pResult.Duty.Task.Workspace.EMailServer.SendMessage(lEMailMessage)
            Catch lException As Exception
              Me.LogWriter.WriteException(lException, "")
            End Try
          End With
        Next
      End If

      If pResult.Type = ExecutionResultType.Failed AndAlso pResult.Duty.Task.Workspace.SendNotificationEMails AndAlso Not TypeOf pResult.Duty Is ReportPreviewTaskExecutionDuty Then
        lNotificationEmailRecipients = New EntityList(Of User)
        For Each lUserContainer In pResult.Duty.Task.Workspace.NotificationEMailRecipients
          For Each lUser In lUserContainer.GetUsers
            If Not lNotificationEmailRecipients.Contains(lUser) AndAlso lUser.EMailAddress <> String.Empty Then
              lNotificationEmailRecipients.Add(lUser)
            End If
          Next
        Next
        For Each lUser In lNotificationEmailRecipients
          lEMailMessage = New EMailMessage()
          With lEMailMessage
            lDictionary = New LanguageDictionary(lUser.Language)
            .ToEMailAddresses.Add(lUser.EMailAddress)
            .Subject = lDictionary.Localize("[@Core.Phrase.EMailNotification.ExecutionFailed.Subject@]", pResult.Duty.Task.Name)
            ' Start and end times are shown in each recipient's local time, and the log is
            ' attached as an HTML export in the same language.
            .Body = lDictionary.Localize("[@Core.Phrase.EMailNotification.ExecutionFailed.Body@]", pResult.Duty.Task.Name, pResult.Duty.Task.Workspace.Name, lUserName, lJobNumber, LocalizationSupporter.GetExecutionType(pResult.Duty).GetLocalizedText(lDictionary), LocalizationSupporter.GetExecutionTrigger(pResult.Duty).GetLocalizedText(lDictionary), lUser.FormatShortDateTime(lUser.ConvertUtcToLclDateTime(pResult.StartDateTimeUtc), " "), lUser.FormatShortDateTime(lUser.ConvertUtcToLclDateTime(pResult.EndDateTimeUtc), " "))
            .BodyIsHtml = True
            .Attachments.Add(New EMailMessageAttachment())
            With .Attachments.Last
              .Content = pResult.Log.Export(FileType.HtmlDocument, lDictionary)
              .Name = "Execution Log.htm"
            End With
            Try
              pResult.Duty.Task.Workspace.EMailServer.SendMessage(lEMailMessage)
            Catch lException As Exception
              Me.LogWriter.WriteException(lException, "")
            End Try
          End With
        Next
      End If

      ' Queued last, under the list's own lock, for the next result pass in Run.
      Using Me.ExecutionResults.CreateLock
        Me.ExecutionResults.Add(pResult)
      End Using
    End Sub
    ''' <summary>
    ''' Moves an execution plan's reference up to this run's planned time, stored as local time in
    ''' the plan's time zone. Nothing is added when the plan is Nothing (e.g. no plan on the task
    ''' matches the duty's plan id), or when its reference is already at or past the planned time.
    ''' </summary>
    Friend Shared Sub AddLastExecutionReferencePatchInstruction(pExecutionPlan As ExecutionPlan, pPlannedExecutionDateTimeUtc As Date, pPatchInstructions As List(Of EntityPropertyPatchInstruction))
      Dim lLastExecutionReferenceDateTimeUtc As Date = Date.MaxValue
      If pExecutionPlan IsNot Nothing Then
        lLastExecutionReferenceDateTimeUtc = pExecutionPlan.GetLastExecutionReferenceDateTimeUtc()
        If lLastExecutionReferenceDateTimeUtc = Date.MaxValue OrElse lLastExecutionReferenceDateTimeUtc < pPlannedExecutionDateTimeUtc Then
          pPatchInstructions.Add(New EntityPropertyPatchInstruction(pExecutionPlan, NameOf(pExecutionPlan.LastExecutionReferenceDateTimeLcl), DateTimeSupporter.ConvertToLcl(pPlannedExecutionDateTimeUtc, pExecutionPlan.TimeZone)))
        End If
      End If
    End Sub
    ''' <summary>
    ''' Runs on its own thread. Deletes library report documents whose expiry is before now, then
    ''' stamps LastRepositoryCleanUpDateTimeUtc, which is what keeps Run from starting another
    ''' clean-up that day. If anything before the stamp throws, the exception is logged and no stamp
    ''' is written, so Run can start it again once this thread has ended.
    ''' </summary>
    Private Sub CleanUpRepository()
      Dim lExpiredLibraryReportDocuments As IEnumerable(Of LibraryReportDocument) = Nothing
      Try
        lExpiredLibraryReportDocuments = RuntimeContext.Repository.QueryEntities(Of LibraryReportDocument)(New EntityPropertyQueryCondition(NameOf(LibraryReportDocument.ExpirationDateTimeUtc), EntityPropertyQueryOperator.LessThan, Date.UtcNow))
        If lExpiredLibraryReportDocuments.Any Then
          Me.LogWriter.WriteInformation($"Deleting {lExpiredLibraryReportDocuments.Count} expired library report documents.")
          For Each lDocument In lExpiredLibraryReportDocuments
            lDocument.Delete()
          Next
          Me.LogWriter.WriteInformation($"Deletion of {lExpiredLibraryReportDocuments.Count} expired library report documents completed.")
        End If
        ' The statistics record is read, changed and persisted inside ServerStatistics.CreateLock,
        ' so other holders of that lock see either the old or the new timestamp.
        Using ServerStatistics.CreateLock
          With ServerStatistics.Read
            .LastRepositoryCleanUpDateTimeUtc = Date.UtcNow
            .Persist()
          End With
        End Using
      Catch lEx As ThreadAbortException
        ' A thread abort is passed on rather than logged like other failures.
        Throw
      Catch lException As Exception
        Me.LogWriter.WriteException(lException, "")
      End Try
    End Sub
  End Class
End Namespace
