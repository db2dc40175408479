' Stores a user's alert on a datasource and turns it into a runnable task when its execution plan
' falls due. GetExecutionDutyGroups reads the plan's next and skipped times and wraps each one in
' a scheduled duty, all sharing one group key. Only a duty that is due gets a real task from
' CreateTask; skipped times and build failures get an empty task instead. CreateTask adds the
' filter preparation actions first. It then builds one of two action trees: a per-value check over
' a datasource field, or a single whole-alert check silenced by the last trigger time from
' AlertStatistics. Both trees e-mail the owning user and then call UpdateAlertStatistics.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
Friend Class Alert : Inherits WorkspaceEntity : Implements IHaveAName
	<EntityProperty({EntityPropertyFeature.Indexed})> Friend Property Name As String = String.Empty Implements IHaveAName.Name
	<EntityProperty({EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion})> Friend Property User As User = Nothing
	<EntityProperty({EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion})> Friend Property Datasource As Datasource = Nothing
	''' <summary>
	''' When True, CreateTask checks the condition separately for each value of the field named by
	''' CycleFieldName; when False, the condition is checked once for the whole datasource.
	''' </summary>
	<EntityProperty()> Friend Property CycleOverField As Boolean = False
	<EntityProperty()> Friend Property CycleFieldName As String = String.Empty
	<EntityProperty()> Friend Property ConditionCode As String = String.Empty
	<EntityProperty()> Friend Property ExecutionPlan As ExecutionPlan = Nothing
	''' <summary>
	''' Used only by the non-cycle branch of CreateTask, where it is added to the last trigger time
	''' to give the earliest moment the alert may fire again.
	''' </summary>
	<EntityProperty()> Friend Property SilencePeriod As TimeSpan = TimeSpan.FromDays(7)
	<EntityProperty({EntityPropertyFeature.InsertedOnly})> Friend Property LastExecutionDateTimeUtc As NeutralMinuteDateTime = DateTime.MaxValue
	''' <summary>
	''' Each filter adds one preparation action at the start of the task, in list order, before any
	''' condition is checked.
	''' </summary>
	<ChildEntityList()> Friend ReadOnly Property Filters As New EntityList(Of Filter)()

	''' <summary>
	''' Adds one message for each required value that is missing; CreateTask relies on User,
	''' Datasource and ConditionCode being set.
	''' </summary>
	Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
		MyBase.CollectValidationMessages(pResult)

		If Name = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Name"))
		If User Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("User"))
		If Datasource Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Datasource"))
		If ConditionCode = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ConditionCode"))
	End Sub

	''' <summary>
	''' The caption pairs the localized phrase for the entity type with the alert's Name.
	''' </summary>
	Friend Overrides Function GetCaption() As LocalizableString
		Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), Name)
	End Function

	''' <summary>
	''' Subject and body texts are localized now, in the owning user's language, and stored as
	''' constants, so they do not follow later language changes. User must not be Nothing, because
	''' User.Language is read straight away.
	''' </summary>
	Protected Function CreateTask() As Task
		Dim lResult As Task = Nothing
		Dim lLanguageDictionary As LanguageDictionary = Nothing
		Dim lLastTriggerDateTimeUtc As DateTime = DateTime.MaxValue
		Dim lAlertStatistics As AlertStatistics = Nothing

		lLanguageDictionary = New LanguageDictionary(User.Language)

		' At most one statistics row is used; if none exists, lLastTriggerDateTimeUtc stays at
		' DateTime.MaxValue, which means the alert has never triggered.
		lAlertStatistics = RuntimeContext.Repository.QueryEntities(Of AlertStatistics)(New EntityPropertyQueryCondition("Alert", EntityPropertyQueryOperator.Equals, Me)).FirstOrDefault()
		If lAlertStatistics IsNot Nothing Then lLastTriggerDateTimeUtc = lAlertStatistics.LastTriggerDateTimeUtc

		If CycleOverField Then
			lResult = New Task() With {.Workspace = Workspace, .Name = Name}

			With lResult
				For Each lFilter As Filter In Filters
					.Actions.Add(lFilter.GetPreparationAction(Datasource))
				Next

				' These three locals are set before the cycle so every iteration can add to them:
				' a flag that any value triggered, the text shown in the e-mail body, and the list
				' passed to UpdateAlertStatistics.
				.Actions.Add(New SetLocalVariableAction())
				With .Actions.Last.CastAs(Of SetLocalVariableAction)()
					.Name = "HasTriggeredValue"
					.Value = Expression.FromConstant(False)
				End With

				.Actions.Add(New SetLocalVariableAction())
				With .Actions.Last.CastAs(Of SetLocalVariableAction)()
					.Name = "TriggeredValues"
					.Value = Expression.FromConstant(String.Empty)
				End With

				.Actions.Add(New SetLocalVariableAction())
				With .Actions.Last.CastAs(Of SetLocalVariableAction)()
					.Name = "TriggeredTextValues"
					.Value = Expression.FromCode("CreateList()")
				End With

				' Each field value is exposed as [CycleValue].[CurrentValue], and the datasource
				' is filtered to that value, so ConditionCode below is evaluated per value.
				.Actions.Add(New CycleAction())
				With .Actions.Last.CastAs(Of CycleAction)()
					.DatasourceField = New DatasourceFieldReference(Datasource, CycleFieldName)
					.AutomaticallyFilterToCycleValue = True
					.Selector = Connectors.DatasourceFieldValueSelector.Applicable
					.ValueName = "CurrentValue"

					.Actions.Add(New GroupAction())
					With .Actions.Last.CastAs(Of GroupAction)()
						.Name = "Is Alert Condition Fulfilled?"
						.Condition = Expression.FromPortions(New DatasourceExpressionResultExpressionPortion(Datasource, ConditionCode))

						.Actions.Add(New GroupAction())
						With .Actions.Last.CastAs(Of GroupAction)()
							.Name = "Is Value Not Silenced?"
							' The alert's Id is embedded as a Guid literal, so the runtime can
							' look up whether this particular value of this alert is still
							' silenced.
							.Condition = Expression.FromCode("Not IsAlertValueSilenced(New Guid(""" & Id.ToString() & """), ConvertToText([CycleValue].[CurrentValue]))")

							.Actions.Add(New SetLocalVariableAction())
							With .Actions.Last.CastAs(Of SetLocalVariableAction)()
								.Name = "HasTriggeredValue"
								.Value = Expression.FromConstant(True)
							End With

							.Actions.Add(New SetLocalVariableAction())
							With .Actions.Last.CastAs(Of SetLocalVariableAction)()
								.Name = "TriggeredValues"
								' Concat receives the "<br>" literal first, then the text gathered
								' so far, then the current value, so the e-mail can show the
								' triggered values separated by line breaks.
								.Value = Expression.FromCode("Concat(" & Expression.GetLiteral("<br>") & ", [LocalVariable].[TriggeredValues], [CycleValue].[CurrentValue])")
							End With

							.Actions.Add(New ExecuteCodeAction())
							.Actions.Last.CastAs(Of ExecuteCodeAction)().Code = Expression.FromCode("[LocalVariable].[TriggeredTextValues].Add(ConvertToText([CycleValue].[CurrentValue]))")
						End With
					End With
				End With

				' This group sits outside the cycle, so at most one e-mail is sent per run, and
				' only if at least one value passed both checks.
				.Actions.Add(New GroupAction())
				With .Actions.Last.CastAs(Of GroupAction)()
					.Name = "Has Triggered Value?"
					.Condition = Expression.FromCode("[LocalVariable].[HasTriggeredValue]")
					.Actions.Add(New SendEMailAction())

					With .Actions.Last.CastAs(Of SendEMailAction)()
						.EMailServer = EMailServer.GetDefault(Workspace)
						.Subject = Expression.FromConstant(lLanguageDictionary.Localize("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Phrase.EMailSubject@]", Name))
						.BodyType = SendEMailAction.SendEMailActionBodyType.Expression
						' The body is assembled at run time: the localized intro (user name, alert
						' name, field name), followed by the gathered values wrapped in a
						' blockquote.
						.BodyExpression = Expression.FromCode(
							Expression.GetLiteral(lLanguageDictionary.Localize("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Phrase.EMailBody.Cycle@]", User.Name, Name, CycleFieldName)) &
							" & " &
							Expression.GetLiteral("<blockquote>") &
							" & [LocalVariable].[TriggeredValues] & " &
							Expression.GetLiteral("</blockquote>"))

						.SendEMailEvenIfThereAreNoAttachments = True
						.RecipientsReferences.Add(New EMailMessageRecipientsReference())

						With .RecipientsReferences.Last.CastAs(Of EMailMessageRecipientsReference)()
							.Type = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.ToRecipients
							.Selector = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceSelector.SelectedUsersOrUserGroups
							' The only recipient is the user who owns the alert.
							.UserContainers.Add(User)
						End With
					End With

					.Actions.Add(New ExecuteCodeAction())
					' Runs only after the e-mail action and receives the list of triggered values,
					' so that those values can be silenced on later runs.
					.Actions.Last.CastAs(Of ExecuteCodeAction)().Code = Expression.FromCode("UpdateAlertStatistics(New Guid(""" & Id.ToString() & """), [LocalVariable].[TriggeredTextValues])")
				End With
			End With
		Else
			' Without cycling, the condition is evaluated once and silencing applies to the alert
			' as a whole.
			lResult = New Task() With {.Workspace = Workspace, .Name = Name}

			With lResult
				For Each lFilter As Filter In Filters
					.Actions.Add(lFilter.GetPreparationAction(Datasource))
				Next

				.Actions.Add(New GroupAction())
				With .Actions.Last.CastAs(Of GroupAction)()
					.Name = "Is Alert Condition Fulfilled?"
					.Condition = Expression.FromPortions(New DatasourceExpressionResultExpressionPortion(Datasource, ConditionCode))

					.Actions.Add(New GroupAction())
					With .Actions.Last.CastAs(Of GroupAction)()
						.Name = "Is Alert Not Silenced?"
						' With no recorded trigger, nothing is silenced. Otherwise the cut-off is
						' computed now and embedded as a constant; for example, a trigger at 10:00
						' on day 1 with the default 7 days lets the alert fire again only after
						' 10:00 on day 8.
						If lLastTriggerDateTimeUtc = DateTime.MaxValue Then
							.Condition = Expression.FromConstant(True)
						Else
							.Condition = Expression.FromCode("DateTime.UtcNow > " & Expression.FromConstant(lLastTriggerDateTimeUtc.Add(SilencePeriod)).ToCode())
						End If

						.Actions.Add(New SendEMailAction())
						With .Actions.Last.CastAs(Of SendEMailAction)()
							.EMailServer = EMailServer.GetDefault(Workspace)
							.Subject = Expression.FromConstant(lLanguageDictionary.Localize("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Phrase.EMailSubject@]", Name))
							.BodyType = SendEMailAction.SendEMailActionBodyType.Expression
							.BodyExpression = Expression.FromConstant(lLanguageDictionary.Localize("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Phrase.EMailBody.Default@]", User.Name, Name))
							.SendEMailEvenIfThereAreNoAttachments = True
							.RecipientsReferences.Add(New EMailMessageRecipientsReference())

							With .RecipientsReferences.Last.CastAs(Of EMailMessageRecipientsReference)()
								.Type = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.ToRecipients
								.Selector = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceSelector.SelectedUsersOrUserGroups
								.UserContainers.Add(User)
							End With
						End With

						.Actions.Add(New ExecuteCodeAction())
						' No value list is passed here, because the non-cycle branch has no
						' per-value results.
						.Actions.Last.CastAs(Of ExecuteCodeAction)().Code = Expression.FromCode("UpdateAlertStatistics(New Guid(""" & Id.ToString() & """))")
					End With
				End With
			End With
		End If

		Return lResult
	End Function

	''' <summary>
	''' ExecutionPlan must be set, because it is dereferenced directly. An inactive plan yields an
	''' empty list.
	''' </summary>
	Friend Function GetExecutionDutyGroups() As IEnumerable(Of Execution.ExecutionDutyGroup)
		Dim lGroupKey As String = String.Empty
		Dim lResult As New List(Of Execution.ExecutionDutyGroup)
		Dim lNextExecutionDateTimeUtc As DateTime = DateTime.MaxValue
		Dim lNextExecutionCalculationResult As ExecutionPlan.PlannedExecutionCalculationResult

		If Not ExecutionPlan.IsActive Then Return (lResult)

		' Joining the alert Id and the plan Id with the ☼ separator gives every duty from this
		' alert and plan the same group key.
		lGroupKey = Id.ToString() & "☼" & ExecutionPlan.Id.ToString()
		lNextExecutionCalculationResult = ExecutionPlan.GetNextPlannedExecutionDateTimeUtc()
		lNextExecutionDateTimeUtc = lNextExecutionCalculationResult.PlannedExecutionDateTime

		For Each lMissedExecutionDateTimeUtc As DateTime In lNextExecutionCalculationResult.SkippedExecutionDateTimes
			' Missed times are recorded as Skipped, with an empty task from Task.Create, so
			' nothing actually runs for them.
			lResult.Add(New Execution.ExecutionDutyGroup(lGroupKey, New Execution.ExecutionDuty() {New Execution.ScheduledAlertExecutionDuty(Me, ExecutionPlan, Task.Create(Workspace), lMissedExecutionDateTimeUtc, Execution.ExecutionDuty.ExecutionDutyContinuationType.Skipped, Nothing)}))
		Next

		' DateTime.MaxValue means the plan has no next time, so a duty is added only when a real
		' time exists and has already passed.
		If lNextExecutionDateTimeUtc <> DateTime.MaxValue AndAlso lNextExecutionDateTimeUtc <= DateTime.UtcNow Then
			Try
				lResult.Add(New Execution.ExecutionDutyGroup(lGroupKey, New Execution.ExecutionDuty() {New Execution.ScheduledAlertExecutionDuty(Me, ExecutionPlan, CreateTask(), lNextExecutionDateTimeUtc, Execution.ExecutionDuty.ExecutionDutyContinuationType.Execute, Nothing)}))
			Catch ex As Exception
				lResult.Add(New Execution.ExecutionDutyGroup(lGroupKey, New Execution.ExecutionDuty() {New Execution.ScheduledAlertExecutionDuty(Me, ExecutionPlan, Task.Create(Workspace), lNextExecutionDateTimeUtc, Execution.ExecutionDuty.ExecutionDutyContinuationType.Exception, ex)}))
			End Try
		End If

		Return (lResult)
	End Function

	Friend Function GetNextPlannedExecutionDateTimeUtc() As DateTime
		' Returns the plan's next planned time, bounded above by DateTime.MaxValue.
		Return {DateTime.MaxValue, ExecutionPlan.GetNextPlannedExecutionDateTimeUtc().PlannedExecutionDateTime}.Min()
	End Function
End Class
End Namespace
