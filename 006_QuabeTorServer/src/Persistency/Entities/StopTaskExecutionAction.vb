Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Localization

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents the action for stoping of task execution.
  ''' </summary>
  <[Action]({ActionHierarchyType.FullActionHierarchy})>
  Friend Class StopTaskExecutionAction
    Inherits Action
#Region "CONSTUCTORS"
    ''' <summary>
    ''' Creates new action.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Gets formatted caption for action.
    ''' </summary>
    ''' <returns>Caption.</returns>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"))
    End Function

    ''' <summary>
    ''' Executes the action.
    ''' </summary>
    ''' <returns>Flag indicating if the execution was successful.</returns>
    Friend Overrides Function ExecuteAction() As Boolean
      ' Stopping is signalled only by throwing StopTaskExecutionException, so this function never
      ' returns a value.
      Throw New StopTaskExecutionException
    End Function

    ''' <summary>
    ''' Creates the start execution log entry.
    ''' </summary>
    ''' <returns>Start execution log entry.</returns>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' Returns Nothing, so this action supplies no start log entry.
      Return Nothing
    End Function

    ''' <summary>
    ''' Creates the finished execution log entry.
    ''' </summary>
    ''' <returns>Finished execution log entry.</returns>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      ' Returns Nothing, so this action supplies no finished log entry.
      Return Nothing
    End Function
#End Region
  End Class
End Namespace
