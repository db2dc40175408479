' Defines an action, usable in both the full and the preparation action hierarchies, that sorts
' one object of a data source through the connector of the current task execution. Validation
' requires both the object reference and the sort expression. The caption and start log entry read
' the object's id and its data source's name, so they rely on the reference being set.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Utils

Namespace Persistency.Entities

	<[Action](ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)>
	Friend Class SortDatasourceObjectAction
		Inherits Action

		<EntityProperty>
		Friend Property DatasourceObject As DatasourceObjectReference = Nothing

		<EntityProperty>
		Friend Property SortSpecifications As Expression = Nothing

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)
			If DatasourceObject Is Nothing Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DatasourceObject)))
			End If
			If SortSpecifications Is Nothing Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(SortSpecifications)))
			End If
		End Sub

		Friend Overrides Function GetFormattedActionCaption() As LocalizableString
			Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), {DatasourceObject.ObjectId, DatasourceObject.Datasource.Name})
		End Function

		Friend Overrides Function ExecuteAction() As Boolean
			' The sort expression is evaluated each time the action runs, and its results are
			' materialized into an Object array before being handed to the connector together with
			' the object id.
			TaskExecutionContext.Current.GetDatasourceConnector(DatasourceObject.Datasource).SortObject(DatasourceObject.ObjectId, SortSpecifications.Evaluate(Of Object)().ToArray())
			Return True
		End Function

		Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.SortingDatasourceObject.Message@]", {DatasourceObject.ObjectId, DatasourceObject.Datasource.Name}, String.Empty, String.Empty)
		End Function

		Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
			' Closes the log group opened by the start entry and carries no message arguments.
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedSortingDatasourceObject.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
		End Function

	End Class

End Namespace
