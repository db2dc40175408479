' Saves one datasource through the connector that the current task execution context supplies for
' it. Unlike the reload and filter-removal actions, it is registered only for the full action
' hierarchy. Validation requires a datasource to be set. The caption and start log entry show its
' name, and the two log entries open and close a group around the save.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
''' <summary>
''' Only the full hierarchy is listed, so this action is not offered among preparation actions.
''' </summary>
<Execution.Action(Execution.ActionHierarchyType.FullActionHierarchy)> _
Friend Class SaveDatasourceAction
   Inherits Action

#Region "Properties"
   ''' <summary>
   ''' Gets or sets the datasource that should be saved by this action.
   ''' </summary>
   <EntityProperty()> _
   Friend Property Datasource As Datasource = Nothing
#End Region

#Region "Methods"
#Region "Inherited methods"
   Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If (Me.Datasource Is Nothing) Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Datasource"))
   End Sub

   ''' <summary>
   ''' Reads Datasource.Name without a null check, so the datasource must be set, as validation
   ''' requires.
   ''' </summary>
   Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Me.Datasource.Name)
   End Function

   ''' <summary>
   ''' The connector is fetched from TaskExecutionContext.Current at run time, so saving needs a
   ''' current task execution context. The result is always True; a failed save can only appear as
   ''' an exception.
   ''' </summary>
   Friend Overrides Function ExecuteAction() As Boolean
      TaskExecutionContext.Current.GetDatasourceConnector(Me.Datasource).Save()

      Return True
   End Function

   ''' <summary>
   ''' The datasource name fills the single parameter of the localized message. OpenGroup starts the
   ''' group that the finished entry closes.
   ''' </summary>
   Protected Overrides Function CreateStartExecutionLogEntry() As Execution.ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information,
                                   "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SavingDatasource.Message@]",
                                   New Localization.LocalizableString() {Me.Datasource.Name},
                                   String.Empty, String.Empty)
   End Function

   ''' <summary>
   ''' CloseGroup ends the group from the start entry, and no parameters are passed because the
   ''' finished message needs none.
   ''' </summary>
   Protected Overrides Function CreateFinishedExecutionLogEntry() As Execution.ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information,
                                   "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSavingDatasource.Message@]",
                                   New Localization.LocalizableString() {},
                                   String.Empty, String.Empty)
   End Function
#End Region
#End Region

End Class
End Namespace
