' Defines an action that removes field filter restrictions from one data source's connector in the
' current task execution, driven by a comma-separated field selector. Validation requires a data
' source, and the caption and start log entry both name it. The start and finish log entries open
' and close one log group around the execution.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Utils

Namespace Persistency.Entities

	Friend Class RemoveMultipleDatasourceFieldFilterRestrictionsAction
		Inherits Action

		<EntityProperty>
		Friend Property Datasource As Datasource = Nothing

		<EntityProperty>
		Friend Property FieldSelector As String = String.Empty

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)
			If Datasource Is Nothing Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Datasource)))
			End If
		End Sub

		Friend Overrides Function GetFormattedActionCaption() As LocalizableString
			Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), {Datasource.Name})
		End Function

		Friend Overrides Function ExecuteAction() As Boolean
			' The selector is read three ways: exactly "*" is passed through unchanged, text with
			' a comma is split into trimmed names, and anything else, including an empty selector,
			' is passed as one name.
			If FieldSelector = "*" Then
				TaskExecutionContext.Current.GetDatasourceConnector(Datasource).RemoveFieldFilterRestrictions("*")
			ElseIf FieldSelector.Contains(",") Then
				' For example "A, B" calls the connector with "A" and then "B"; "A,,B" also passes
				' an empty name between them.
				For Each lFieldName In FieldSelector.Split(","c)
					TaskExecutionContext.Current.GetDatasourceConnector(Datasource).RemoveFieldFilterRestrictions(lFieldName.Trim)
				Next
			Else
				TaskExecutionContext.Current.GetDatasourceConnector(Datasource).RemoveFieldFilterRestrictions(FieldSelector)
			End If

			Return True
		End Function

		Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.RemovingFilterRestrictionsFromFieldInDatasource.Message@]", {Datasource.Name}, String.Empty, String.Empty)
		End Function

		Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedRemovingFilterRestrictionsFromFieldInDatasource.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
		End Function

	End Class

End Namespace
