' Removes the filter restrictions from one field of a datasource. It does this through the
' connector that the current task execution context supplies for that datasource. The field
' reference supplies both the field name and the datasource. Validation requires the reference to
' be set. The caption and the start log entry show both names, and the two log entries open and
' close a group around the removal.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
''' <summary>
''' Registered for both the full and the preparation action hierarchy, so it can run as a
''' preparation action.
''' </summary>
<Execution.Action(Execution.ActionHierarchyType.FullActionHierarchy,
                  Execution.ActionHierarchyType.PreparationActionHierarchy)> _
Friend Class RemoveDatasourceFieldFilterRestrictionsAction
   Inherits Action

#Region "Properties"
   ''' <summary>
   ''' Gets or sets the reference to the field, the filter restrictions of which should be removed.
   ''' </summary>
   <EntityProperty()> _
   Friend Property DatasourceField As DatasourceFieldReference = Nothing
#End Region

#Region "Methods"
#Region "Inherited methods"
   Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If (Me.DatasourceField Is Nothing) Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("DatasourceField"))
   End Sub

   ''' <summary>
   ''' The arguments are the field name, then the datasource name, and this order must match the
   ''' placeholders in the localized caption phrase. Both reads assume DatasourceField and its
   ''' Datasource are set.
   ''' </summary>
   Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"),
                                                Me.DatasourceField.FieldName,
                                                Me.DatasourceField.Datasource.Name)
   End Function

   ''' <summary>
   ''' Looks the connector up on each run from TaskExecutionContext.Current, so the action only
   ''' works while a task execution context is current. The field is identified by its name alone.
   ''' The method always returns True; a failure can only surface as an exception.
   ''' </summary>
   Friend Overrides Function ExecuteAction() As Boolean
      TaskExecutionContext.Current.GetDatasourceConnector(Me.DatasourceField.Datasource).RemoveFieldFilterRestrictions(Me.DatasourceField.FieldName)

      Return True
   End Function

   ''' <summary>
   ''' The parameters are the field name, then the datasource name, in the order the localized
   ''' message expects.
   ''' </summary>
   Protected Overrides Function CreateStartExecutionLogEntry() As Execution.ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information,
                                   "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.RemovingFilterRestrictionsFromFieldInDatasource.Message@]",
                                   New Localization.LocalizableString() {Me.DatasourceField.FieldName,
                                                                         Me.DatasourceField.Datasource.Name},
                                   String.Empty, String.Empty)
   End Function

   ''' <summary>
   ''' CloseGroup ends the log group opened by the start entry, and the empty array reflects a
   ''' message without parameters.
   ''' </summary>
   Protected Overrides Function CreateFinishedExecutionLogEntry() As Execution.ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information,
                                   "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedRemovingFilterRestrictionsFromFieldInDatasource.Message@]",
                                   New Localization.LocalizableString() {},
                                   String.Empty, String.Empty)
   End Function
#End Region
#End Region
End Class
End Namespace
