' Reloads one value table as an action that may run in both the full and the preparation action
' hierarchy. Validation requires a table to be set. The caption and the start log entry show the
' table's name. The start and finished log entries open and close a log group around the reload.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
''' <summary>
''' Listing both hierarchy types lets this action be used among preparation actions as well as in
''' the full hierarchy.
''' </summary>
<Execution.Action(Execution.ActionHierarchyType.FullActionHierarchy, Execution.ActionHierarchyType.PreparationActionHierarchy)> _
Friend Class ReloadValueTableAction
   Inherits Action

#Region "Properties"
   ''' <summary>
   ''' Gets or sets the value table that should be reloaded by this action.
   ''' </summary>
   <EntityProperty()> _
   Friend Property ValueTable As ValueTable = Nothing
#End Region

#Region "Methods"
#Region "Inherited methods"
   Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If (Me.ValueTable Is Nothing) Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("ValueTable"))
   End Sub

   ''' <summary>
   ''' Reads ValueTable.Name without a null check, so it relies on the table being set, as
   ''' validation demands.
   ''' </summary>
   Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Me.ValueTable.Name)
   End Function

   ''' <summary>
   ''' Always reports success once Reload returns; a failing reload can only surface as an
   ''' exception, not as False.
   ''' </summary>
   Friend Overrides Function ExecuteAction() As Boolean
      Me.ValueTable.Reload()

      Return True
   End Function

   ''' <summary>
   ''' The message key is the runtime type's root namespace plus a fixed suffix inside "[@" and
   ''' "@]", and the table name fills its single parameter. OpenGroup here pairs with CloseGroup in
   ''' CreateFinishedExecutionLogEntry.
   ''' </summary>
   Protected Overrides Function CreateStartExecutionLogEntry() As Execution.ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information,
                                   "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.ReloadingValueTable.Message@]",
                                   New Localization.LocalizableString() {Me.ValueTable.Name},
                                   String.Empty, String.Empty)
   End Function

   ''' <summary>
   ''' Passes an empty parameter array because the finished message takes no values. CloseGroup ends
   ''' the group opened by the start entry.
   ''' </summary>
   Protected Overrides Function CreateFinishedExecutionLogEntry() As Execution.ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information,
                                   "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedReloadingValueTable.Message@]",
                                   New Localization.LocalizableString() {},
                                   String.Empty, String.Empty)
   End Function
#End Region
#End Region
End Class
End Namespace
