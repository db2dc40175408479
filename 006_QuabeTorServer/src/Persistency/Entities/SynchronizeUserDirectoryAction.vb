' Runs a user directory synchronization as an executable action. It reads the configured
' directory's current content, hands that content to the directory's Synchronize, and reports
' progress to the current task's execution log. Log entries come in OpenGroup/CloseGroup pairs for
' execution, querying and synchronizing, so the reading and writing steps appear nested. Users
' that could not be deleted are logged as warnings rather than failing the action. Validation
' requires UserDirectory to be set, because the caption and the start log entry read its name.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  <Execution.Action(New ActionHierarchyType() {ActionHierarchyType.FullActionHierarchy})>
  Friend Class SynchronizeUserDirectoryAction
    Inherits Action

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Defines different modes of writing to a file.
    ''' </summary>
    '''-------------------------------------------------------------------------------------------------
    Friend Enum WriteMode As Byte
      ''' <summary>   Overwrite the file if it exists. </summary>
      OverwriteFile = 0
      ''' <summary>   Append to the end of the file if it exists. </summary>
      AppendToFile = 1
    End Enum

    #Region "Constructor"

    ''' <summary>
    ''' UserDirectory starts as Nothing, so a new action is invalid until a directory is assigned.
    ''' </summary>
    Public Sub New()
      ' Initialize properties that otherwise would be null or have environment-specific default values.
      Me.UserDirectory = Nothing
    End Sub

    #End Region

    #Region "Properties"

    <EntityProperty()>
    Friend Property UserDirectory As UserDirectory

    #End Region

    #Region "Validation"

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Collects the validation messages.
    ''' </summary>
    '''
    ''' <param name="pResult">  [in,out] The result of the validation. </param>
    '''-------------------------------------------------------------------------------------------------
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      If (Me.UserDirectory Is Nothing) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("UserDirectory"))
    End Sub

    #End Region

    ''' <summary>
    ''' The caption phrase is looked up for this entity type under the Action key, with the
    ''' directory name as its only argument.
    ''' </summary>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), New LocalizableString() {Me.UserDirectory.Name})
    End Function

    ''' <summary>
    ''' The steps run strictly in order: ReadContent completes before Synchronize receives its
    ''' result. Neither call is wrapped in error handling, so an exception from either propagates
    ''' out and the remaining closing log entries are not written.
    ''' </summary>
    Friend Overrides Function ExecuteAction() As Boolean
      Dim lContext As TaskExecutionContext
      Dim lContent As UserDirectory.UserDirectoryContent = Nothing
      Dim lResult As UserDirectory.UserDirectorySynchronizationResult
      lContext = TaskExecutionContext.Current
      lContext.Log.AppendEntry(CreateQueryingUserDirectoryExecutionLogEntry(), False)
      ' All reading happens before any data changes; for the CSV directory, a bad row throws here
      ' and Synchronize is never reached.
      lContent = Me.UserDirectory.ReadContent()
      lContext.Log.AppendEntry(CreateFinishedQueryingUserDirectoryExecutionLogEntry(), False)
      lContext.Log.AppendEntry(CreateSynchronizingDataExecutionLogEntry(), False)
      lResult = Me.UserDirectory.Synchronize(lContent)
      ' Each entry pairs a user that could not be removed with the exception raised for it, and
      ' each becomes its own warning entry carrying the exception message and stack trace as
      ' detail.
      For Each lPair In lResult.UserDeletionExceptionsByUser
        lContext.Log.AppendEntry(CreateUserCouldNotBeDeletedExecutionLogEntry(lPair.Key.Name, lPair.Value), False)
      Next
      lResult = Nothing
      lContext.Log.AppendEntry(CreateFinishedSynchronizingDataExecutionLogEntry(), False)
      ' True is returned even when deletions failed, since those failures are reported only as
      ' warnings.
      Return True
    End Function

    #Region "Log"

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' Message keys are built as a bracketed token from the entity type's root namespace plus the
      ' notification name, and the LocalizableString array supplies the message arguments, here
      ' the directory name.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SynchronizingUserDirectory.Message@]", New LocalizableString() {Me.UserDirectory.Name}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSynchronizingUserDirectory.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' The querying and synchronizing entries open and close their own groups nested inside the
    ''' group opened by the start entry.
    ''' </summary>
    Private Function CreateQueryingUserDirectoryExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.QueryingUserDirectory.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Private Function CreateFinishedQueryingUserDirectoryExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedQueryingUserDirectory.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Private Function CreateSynchronizingDataExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SynchronizingData.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Private Function CreateUserCouldNotBeDeletedExecutionLogEntry(pName As String, pException As Exception) As ExecutionLogEntry
      ' IndentType None keeps the warning at the current nesting level, inside the synchronizing
      ' group.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.None, Notification.NotificationType.Warning, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.UserCouldNotBeDeleted.Message@]", New LocalizableString() {pName}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function

    Private Function CreateFinishedSynchronizingDataExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSynchronizingData.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    #End Region

  End Class
End Namespace
