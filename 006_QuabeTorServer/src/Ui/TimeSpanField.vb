' Edits a TimeSpan with three number inputs, for days, hours and minutes, each followed by a unit
' label. The six parts are handed to the base InputField in a fixed order, and the private
' properties fetch them back by index. Reordering the constructor's array would therefore break
' every accessor.
Namespace Ui
	Friend Class TimeSpanField
		Inherits InputField

		#Region "Private - Members"

		Private ReadOnly Property DaysInput As NumberInput
			Get
				Return Me.FieldComponents(0).CastAs(Of NumberInput)
			End Get
		End Property
		Private ReadOnly Property DaysLabel As Label
			Get
				Return Me.FieldComponents(1).CastAs(Of Label)
			End Get
		End Property
		Private ReadOnly Property HoursInput As NumberInput
			Get
				Return Me.FieldComponents(2).CastAs(Of NumberInput)
			End Get
		End Property
		Private ReadOnly Property HoursLabel As Label
			Get
				Return Me.FieldComponents(3).CastAs(Of Label)
			End Get
		End Property
		Private ReadOnly Property MinutesInput As NumberInput
			Get
				Return Me.FieldComponents(4).CastAs(Of NumberInput)
			End Get
		End Property
		Private ReadOnly Property MinutesLabel As Label
			Get
				Return Me.FieldComponents(5).CastAs(Of Label)
			End Get
		End Property

		#End Region

		#Region "Friend - Properties"

		Friend Property Value As TimeSpan
			Get
				' Seconds and milliseconds always read as zero, so inputs of 1, 2 and 30 give
				' 1.02:30:00.
				Return New TimeSpan(Me.DaysInput.Value, Me.HoursInput.Value, Me.MinutesInput.Value, 0, 0)
			End Get
			Set(value As TimeSpan)
				' Only the Days, Hours and Minutes components are kept. For example, 00:01:30 is
				' shown as 1 minute and reads back as 00:01:00. A span over 365 days exceeds the
				' range given to the days input.
				Me.DaysInput.Value = value.Days
				Me.HoursInput.Value = value.Hours
				Me.MinutesInput.Value = value.Minutes
			End Set
		End Property

		#End Region

		#Region "(Constructors)"

		Friend Sub New(pTitle As String)
			' The input ranges follow the TimeSpan components: hours 0 to 23 and minutes 0 to 59,
			' with days capped at 365.
			MyBase.New(
				pTitle,
				New Component() {
					New NumberInput(0, 365),
					New Label,
					New NumberInput(0, 23),
					New Label,
					New NumberInput(0, 59),
					New Label
				}
			)

			Me.DaysInput.Width = ComponentLength.FromAbsolute(55)
			Me.DaysLabel.Text = "Day(s)"
			Me.DaysLabel.CustomCssClassName = "Base_TimeSpanField_ComponentLabel"
			Me.HoursInput.Width = ComponentLength.FromAbsolute(40)
			Me.HoursLabel.Text = "hr(s)"
			Me.HoursLabel.CustomCssClassName = "Base_TimeSpanField_ComponentLabel"
			Me.MinutesInput.Width = ComponentLength.FromAbsolute(40)
			Me.MinutesLabel.Text = "min"
			Me.MinutesLabel.CustomCssClassName = "Base_TimeSpanField_ComponentLabel"
		End Sub

		#End Region

	End Class

End Namespace
