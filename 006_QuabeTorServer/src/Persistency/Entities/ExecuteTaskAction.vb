Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents the action for executing of tasks.
  ''' </summary>
  <ActionAttribute({ActionHierarchyType.FullActionHierarchy})>
  Friend Class ExecuteTaskAction
    Inherits Action
#Region "CONSTUCTORS"
    ''' <summary>
    ''' Creates new action.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Gets or sets the task to be executed.
    ''' </summary>
    <EntityProperty()>
    Friend Property Task As Task = Nothing

    ''' <summary>
    ''' Gets or sets flag indicating if the execution of the task where the action is specified should wait on the result of the execution of the task specified in this action.
    ''' </summary>
    <EntityProperty()>
    Friend Property WaitForExecutionToBeFinished As Boolean = False

    ''' <summary>
    ''' Gets or sets entities that parameters values.
    ''' </summary>
    <ChildEntityList()>
    Friend ReadOnly Property ParameterValues As New EntityList(Of ParameterValue)
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Collects validation messages.
    ''' </summary>    
    ''' <param name="pResult">Result to be updated.</param>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      Call MyBase.CollectValidationMessages(pResult)

      ' Only presence is checked here. The caption and log entries read Task.Name directly, so
      ' they need this property set.
      If Task Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Task"))
    End Sub

    ''' <summary>
    ''' Gets formatted caption for action.
    ''' </summary>
    ''' <returns>Caption.</returns>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      ' Task.Name fills the caption placeholder, so Task must not be Nothing here.
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Task.Name)
    End Function

    ''' <summary>
    ''' Executes the action.
    ''' </summary>
    ''' <returns>Flag indicating if the execution was successful.</returns>
    Friend Overrides Function ExecuteAction() As Boolean
      Dim lDutyGroup As ExecutionDutyGroup = Nothing
      Dim lExecutionResult As ExecutionResult = Nothing
      Dim lFinishedDuties As New List(Of ExecutionDuty)
      Dim lWaiting As Boolean = False

      '  ---------------------------------------------------------------------------------------------------------------------------------------------------------

      lDutyGroup = Task.GetInitiatedExecutionDutyGroup(Me.ParameterValues)

      ' The duties are registered under a new group named with a fresh GUID string, so each run
      ' gets its own group even for the same task. The duty objects are the same ones polled
      ' below.
      RuntimeContext.ExecutionEngine.AddCustomDutyGroup(New ExecutionDutyGroup(System.Guid.NewGuid.ToString, lDutyGroup.Duties))

      ' Without waiting, the action reports success once the duties are handed to the engine. The
      ' outcome of the started task is not seen here.
      If WaitForExecutionToBeFinished = False Then Return True

      '  ---------------------------------------------------------------------------------------------------------------------------------------------------
      Do
        ' Reset on every pass. It is set again only if some duty still has no result.
        lWaiting = False

        For Each lExecutionDuty As ExecutionDuty In lDutyGroup.Duties
          ' Duties already seen finished are skipped, so their results are fetched only once.
          If lFinishedDuties.Contains(lExecutionDuty) = False Then
            lExecutionResult = RuntimeContext.ExecutionEngine.RetrieveCustomDutyExecutionResult(lExecutionDuty)

            ' A result of Nothing means the duty has not finished yet.
            If lExecutionResult IsNot Nothing Then
              If lExecutionResult.Type = ExecutionResultType.Failed Then
                ' The first failed duty ends the wait and fails this action, even if other duties
                ' are still running.
                Throw New Exception("The execution of initiated task '" & lExecutionDuty.Task.Name & "' has failed.")
              End If

              lFinishedDuties.Add(lExecutionDuty)
            Else
              lWaiting = True

              ' Scanning stops at the first unfinished duty. The remaining duties are checked on a
              ' later pass.
              Exit For
            End If
          End If
        Next

        If lWaiting Then
          ' Polls every 2 seconds on the calling thread. The loop ends only when every duty has a
          ' result or one of them fails.
          System.Threading.Thread.Sleep(2000)
        End If

      Loop While lWaiting

      '  ---------------------------------------------------------------------------------------------------------------------------------------------------------

      Return True
    End Function

    ''' <summary>
    ''' Creates the start execution log entry.
    ''' </summary>
    ''' <returns>Start execution log entry.</returns>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' The task name is the only argument for the message placeholder.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.InitiatingTaskExecution.Message@]", {Task.Name}, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Creates the finished execution log entry.
    ''' </summary>
    ''' <returns>Finished execution log entry.</returns>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedInitiatingTaskExecution.Message@]", {})
    End Function
#End Region
  End Class
End Namespace
