Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Localization

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents the action for setting object states in the datasource.
  ''' </summary>
  <[Action]()>
  Friend Class SetDatasourceObjectStatesAction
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
    ''' Gets or sets the datasource.
    ''' </summary>
    <EntityProperty()>
    Friend Property Datasource As Datasource = Nothing

    ''' <summary>
    ''' Gets or sets object states.
    ''' </summary>
    <EntityProperty()>
    Friend Property States As JsonObject = Nothing
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Gets formatted caption for action.
    ''' </summary>
    ''' <returns>Caption.</returns>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      ' This class adds no validation of its own, but the caption and both log entries read
      ' Datasource.Name, so Datasource must be set.
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Me.Datasource.Name)
    End Function

    ''' <summary>
    ''' Executes the action.
    ''' </summary>
    ''' <returns>Flag indicating if the execution was successful.</returns>
    Friend Overrides Function ExecuteAction() As Boolean
      '  ---------------------------------------------------------------------------------------------------------------------------------------------------------

      TaskExecutionContext.Current.GetDatasourceConnector(Datasource).SetObjectStates(States)

      '  ---------------------------------------------------------------------------------------------------------------------------------------------------------

      Return True
    End Function

    ''' <summary>
    ''' Creates the start execution log entry.
    ''' </summary>
    ''' <returns>Start execution log entry.</returns>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' The datasource name is the only argument for the message placeholder.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SettingObjectStatesInDatasource.Message@]", {Me.Datasource.Name})
    End Function

    ''' <summary>
    ''' Creates the finished execution log entry.
    ''' </summary>
    ''' <returns>Finished execution log entry.</returns>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      ' The finished entry carries no additional information. The object states that were set are
      ' not logged.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSettingObjectStatesInDatasource.Message@]", {})
    End Function
#End Region
  End Class
End Namespace
