' Entity editor for an execution plan: active flag, time zone, start, optional end, maximum delay
' and a nested frequency editor. Supporting data fills the time-zone list from the runtime and
' preselects the local zone. Loading then selects the entity's own zone and copies the other
' values in, and writing copies them back. The end field is editable only while the has-end
' checkbox is ticked. A plan without an end stores Date.MaxValue as its end.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Ui
	Friend Class ExecutionPlanEditor
		Inherits EntityEditor(Of ExecutionPlan)

		#Region "Private - Properties"

		Protected ReadOnly Property IsActiveField As CheckboxField = New CheckboxField("[@Core.Ui.ExecutionPlanEditor.IsActiveField.Title@]")
		Private ReadOnly Property TimeZoneField As DropDownField = New DropDownField("[@Core.Ui.ExecutionPlanEditor.TimeZoneField.Title@]")
		Private ReadOnly Property StartDateTimeLclField As DateTimeField = New DateTimeField("[@Core.Ui.ExecutionPlanEditor.StartDateTimeLclField.Title@]", True, True)
		Private ReadOnly Property HasEndDateTimeField As CheckboxField = New CheckboxField("[@Core.Ui.ExecutionPlanEditor.HasEndDateTimeField.Title@]")
		Private ReadOnly Property EndDateTimeLclField As DateTimeField = New DateTimeField("[@Core.Ui.ExecutionPlanEditor.EndDateTimeLclField.Title@]", True, False)
		Private ReadOnly Property MaximumDelayField As TimeSpanField = New TimeSpanField("[@Core.Ui.ExecutionPlanEditor.MaximumDelayField.Title@]")

		Private ReadOnly Property FrequencyEditor As ExecutionFrequencyEditor = New ExecutionFrequencyEditor

		#End Region

		#Region "(Constructors)"

		Friend Sub New()
			Me.Initialize()

			Me.VerticalScrollingType = ControlScrollingType.Never
		End Sub

		#End Region

		#Region "(Methods)"

		Protected Overrides Sub Initialize()
			MyBase.Initialize()

			With Me.ChildComponents
				.Add(Me.IsActiveField)
				.Add(Me.TimeZoneField)
				.Add(Me.StartDateTimeLclField)
				.Add(Me.HasEndDateTimeField)
				' Each toggle of the checkbox re-evaluates, through UpdateUserInterface, whether
				' the end field can be edited.
				AddHandler Me.HasEndDateTimeField.CheckedChanged,
					Sub()
						Me.UpdateUserInterface()
					End Sub
				' The end field starts disabled to match an unchecked box until the checkbox's
				' change event calls UpdateUserInterface.
				Me.EndDateTimeLclField.Enabled = False
				.Add(Me.EndDateTimeLclField)
				.Add(Me.MaximumDelayField)
				Me.FrequencyEditor.Width = ComponentLength.FromPercentage(100)
				.Add(Me.FrequencyEditor)
			End With
		End Sub

		Protected Overrides Sub LoadSupportingData()
			MyBase.LoadSupportingData()

			With Me.TimeZoneField
				.Items.Clear()
				For Each Timezone In Runtime.RuntimeContext.GetTimezones()
					' Each item carries the zone's Id as its value and the TimeZoneInfo itself as
					' its tag. Preselection matches by Id, while loading an entity matches by tag.
					.Items.Add(New DropDownInput.DropDownItem(Timezone.Id, Timezone.DisplayName, Timezone))
				Next

				' The local zone is only a default, because LoadEntityIntoUserInterface reselects
				' using the entity's own zone.
				.SelectItemByValue(Runtime.RuntimeContext.GetLocalTimezone.Id)
			End With
		End Sub

		Protected Overrides Sub LoadEntityIntoUserInterface()
			Me.IsActiveField.Checked = Me.Entity.IsActive
			Me.TimeZoneField.SelectItemByTag(Me.Entity.TimeZone)
			Me.StartDateTimeLclField.Value = Me.Entity.StartDateTimeLcl
			Me.HasEndDateTimeField.Checked = Me.Entity.HasEndDateTime
			If Me.Entity.HasEndDateTime Then
				Me.EndDateTimeLclField.Value = Me.Entity.EndDateTimeLcl
			Else
				' If no end is stored, the field is prefilled with the current UTC time converted
				' to the plan's zone, plus one day, so ticking the box starts from a future end.
				Me.EndDateTimeLclField.Value = DateTimeSupporter.ConvertToLcl(Date.UtcNow, Me.Entity.TimeZone).AddDays(1)
			End If
			Me.MaximumDelayField.Value = Me.Entity.MaximumDelay
			Me.FrequencyEditor.Entity = Me.Entity.Frequency
		End Sub

		Protected Overrides Sub WriteEntityFromUserInterface()
			Me.Entity.IsActive = Me.IsActiveField.Checked
			' With no selection, the zone is written as Nothing.
			Me.Entity.TimeZone = Me.TimeZoneField.GetSelectedTag(Of TimeZoneInfo)(Nothing)
			Me.Entity.StartDateTimeLcl = Me.StartDateTimeLclField.Value
			Me.Entity.HasEndDateTime = Me.HasEndDateTimeField.Checked
			' When the checkbox is clear, the edited end value is discarded and Date.MaxValue is
			' stored instead.
			Me.Entity.EndDateTimeLcl = If(Me.Entity.HasEndDateTime, Me.EndDateTimeLclField.Value, Date.MaxValue)
			Me.Entity.MaximumDelay = Me.MaximumDelayField.Value
			Me.Entity.Frequency = Me.FrequencyEditor.GetEntity
		End Sub

		Protected Sub UpdateUserInterface()
			Me.EndDateTimeLclField.Enabled = Me.HasEndDateTimeField.Checked
		End Sub

		#End Region

	End Class

End Namespace
