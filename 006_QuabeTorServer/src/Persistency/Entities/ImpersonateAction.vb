' Runs a group of child actions on behalf of a user identity that is resolved from two expressions
' against a chosen datasource. ExecuteAction activates an impersonation context on the current
' task execution context, runs the children in order inside it and counts each result in
' monitoring. The start log entry opens a log group naming the user and the datasource, and the
' finished entry closes that group, so the children's entries appear nested between them.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Services.Metrics

Namespace Persistency.Entities
	<Execution.Action(ActionHierarchyType.FullActionHierarchy)>
	Friend Class ImpersonateAction
		Inherits ContainerAction

#Region "Public properties"

		<EntityProperty()>
		Friend Property Datasource As Datasource = Nothing

		<EntityProperty()>
		Friend Property IdentityType As DatasourceIdentityType = DatasourceIdentityType.SubjectOrAccountIdentifier

		<EntityProperty()>
		Friend Property UserDirectory As Expression = Nothing

		<EntityProperty()>
		Friend Property UserId As Expression = Nothing

#End Region

#Region "Protected methods"

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			' Each missing reference adds its own message. The caption, identity and log code
			' below dereference these properties without further checks.
			If Datasource Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Datasource)))
			If UserDirectory Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(UserDirectory)))
			If UserId Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(UserId)))
		End Sub

#End Region

#Region "Internal methods"

		Friend Overrides Function GetFormattedActionCaption() As LocalizableString
			Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()),
										 Datasource.Name)
		End Function

		Friend Overrides Function GetFormattedActionClosingCaption() As LocalizableString
			Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action.Closing"))
		End Function

		Friend Overrides Function ExecuteAction() As Boolean
			' EvaluateIdentity is called here as an argument, so both expressions are evaluated
			' once before activation. The returned object is disposed at End Using even when a
			' child action throws.
			Using TaskExecutionContext.Current.ActivateImpersonationContext(Datasource, EvaluateIdentity, IdentityType)
				For Each lAction As Action In Actions
					Try
						Try
							If FeatureFlags.FeatureFlagService.Instance.EnhancedTaskExecutionLogging Then
								Logging.EnhancedTaskExecutionLogger.Instance.RunActionWithEnhancedLogging(lAction, "CycleAction")
							Else
								lAction.Execute()
							End If

							' Success is recorded with the outcome "None". A failure is recorded
							' with the exception's type name and then rethrown, so each child that
							' runs is counted once.
							Monitoring.Instance.IncrementActionTotal(lAction.TypeName, "None")
						Catch ex As Exception
							Monitoring.Instance.IncrementActionTotal(lAction.TypeName, ex.GetType.Name)
							Throw
						End Try
					Catch ex As System.Threading.ThreadAbortException
						Throw
					Catch ex As StopTaskExecutionException
						Throw
					End Try
				Next

			End Using

			Return True
		End Function

		Private Function EvaluateIdentity() As UserIdentity
			Return New UserIdentity(UserDirectory.EvaluateScalar(Of String)(),
									UserId.EvaluateScalar(Of String)())
		End Function

#End Region

#Region "Logging"

		Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
			Dim lIdentity As UserIdentity = Nothing
			Dim lDirectoryAndUserName As String = String.Empty

			lIdentity = EvaluateIdentity()
			lDirectoryAndUserName = lIdentity.UserDirectory

			If lIdentity.UserDirectory <> String.Empty AndAlso lIdentity.UserId <> String.Empty Then
				lDirectoryAndUserName &= "\"
			End If

			lDirectoryAndUserName &= lIdentity.UserId

			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup,
										 Data.Notification.NotificationType.Information,
										 $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.Impersonate.Message@]",
										 New LocalizableString() {lDirectoryAndUserName, Datasource.Name},
										 String.Empty,
										 String.Empty)
		End Function

		Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
										 Data.Notification.NotificationType.Information,
										 $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedImpersonation.Message@]",
										 New LocalizableString() {},
										 String.Empty,
										 String.Empty)
		End Function

#End Region

	End Class

End Namespace
