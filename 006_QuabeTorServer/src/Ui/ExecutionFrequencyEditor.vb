' Edits an execution frequency entity through a type drop-down and six type-specific fields that
' all start hidden. Changing the type or the custom-time checkbox calls UpdateUserInterface, which
' shows only the fields that belong to the selected type. LoadSupportingData fills the type list
' from the enum and the calendar list from the repository. LoadEntityIntoUserInterface copies the
' entity's values for its type into the fields, and WriteEntityFromUserInterface writes them back
' for the chosen type.
Namespace Ui
Friend Class ExecutionFrequencyEditor
  Inherits EntityEditor(Of Server.Persistency.Entities.ExecutionFrequency)

  Private ReadOnly _TypeField As New DropDownField("[@Core.Ui.ExecutionFrequencyEditor.TypeField.Title@]")
  Protected ReadOnly Property TypeField As DropDownField
    Get
      Return _TypeField
    End Get
  End Property

  Private ReadOnly _SetToLastDayOfMonthField As New CheckboxField("[@Core.Ui.ExecutionFrequencyEditor.SetToLastDayOfMonthField.Title@]")
  Protected ReadOnly Property SetToLastDayOfMonthField As CheckboxField
    Get
      Return _SetToLastDayOfMonthField
    End Get
  End Property

  Private ReadOnly _DaysOfWeekField As New DaysOfWeekField("[@Core.Ui.ExecutionFrequencyEditor.DaysOfWeekField.Title@]")
  Protected ReadOnly Property DaysOfWeekField As DaysOfWeekField
    Get
      Return _DaysOfWeekField
    End Get
  End Property

  Private ReadOnly _IntervalField As New TimeSpanField("[@Core.Ui.ExecutionFrequencyEditor.IntervalField.Title@]")
  Protected ReadOnly Property IntervalField As TimeSpanField
    Get
      Return _IntervalField
    End Get
  End Property

  Private ReadOnly _CalendarField As New DropDownField("[@Core.Ui.ExecutionFrequencyEditor.CalendarField.Title@]")
  Protected ReadOnly Property CalendarField As DropDownField
    Get
      Return _CalendarField
    End Get
  End Property

  Private ReadOnly _UseCustomTimeField As New CheckboxField("[@Core.Ui.ExecutionFrequencyEditor.UseCustomTimeField.Title@]")
  Protected ReadOnly Property UseCustomTimeField As CheckboxField
    Get
      Return _UseCustomTimeField
    End Get
  End Property

  Private ReadOnly _CustomTimeField As New DateTimeField("[@Core.Ui.ExecutionFrequencyEditor.CustomTimeField.Title@]", False, True)
  Protected ReadOnly Property CustomTimeField As DateTimeField
    Get
      Return _CustomTimeField
    End Get
  End Property

  Friend Sub New()
    Initialize()

    'Disable vertical scrolling
    VerticalScrollingType = ControlScrollingType.Never
  End Sub

  Protected Overrides Sub Initialize()
    MyBase.Initialize()

    With ChildComponents

      .Add(TypeField)
      AddHandler TypeField.SelectionChanged,
        Sub()
          UpdateUserInterface()
        End Sub

      ' Every type-specific field starts hidden, and only UpdateUserInterface makes one visible
      ' once a type is selected.
      SetToLastDayOfMonthField.Visible = False
      .Add(SetToLastDayOfMonthField)

      DaysOfWeekField.Visible = False
      .Add(DaysOfWeekField)

      IntervalField.Visible = False
      .Add(IntervalField)

      CalendarField.Visible = False
      .Add(CalendarField)

      UseCustomTimeField.Visible = False
      .Add(UseCustomTimeField)
      ' The custom-time checkbox also refreshes visibility, because CustomTimeField depends on
      ' both the type and this checkbox.
      AddHandler UseCustomTimeField.CheckedChanged,
        Sub()
          UpdateUserInterface()
        End Sub

      CustomTimeField.Visible = False
      .Add(CustomTimeField)

    End With
  End Sub

  Protected Overrides Sub LoadSupportingData()
    MyBase.LoadSupportingData()

    TypeField.PopulateEnumValues(Of Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType)()

    ' Each calendar becomes an item keyed by its id, shown by its name and tagged with the entity
    ' itself, so selection and write-back work with Calendar objects; the items are sorted by
    ' name.
    For Each qItem In Runtime.RuntimeContext.Repository.QueryEntities(Of Server.Persistency.Entities.Calendar)().
                                            Select(Function(qCalendar) qCalendar).
                                            OrderBy(Function(qCalendar) qCalendar.Name)
      CalendarField.Items.Add(New DropDownInput.DropDownItem(qItem.Id.ToString(), qItem.Name, qItem))
    Next
  End Sub

  Protected Overrides Sub LoadEntityIntoUserInterface()
    ' Only the fields of the entity's own type are loaded, and fields that belong to other types
    ' keep whatever they already showed.
    TypeField.SelectItemByTag(Entity.Type)
    Select Case Entity.Type
      Case Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.SelectedDaysOfWeek
        DaysOfWeekField.Value = Entity.DaysOfWeek

      Case Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Monthly, Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Quarterly
        SetToLastDayOfMonthField.Checked = Entity.SetToLastDayOfMonth

      Case Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Custom
        IntervalField.Value = Entity.Interval

      Case Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Calendar
        CalendarField.SelectItemByTag(Entity.Calendar)
        UseCustomTimeField.Checked = Entity.UseCustomTime
        ' Only the hour and minute matter here, and the fixed date 1 January 1900 just carries
        ' them, so hour 14 and minute 30 become 14:30 in the time field.
        CustomTimeField.Value = New DateTime(1900, 1, 1, Entity.CustomTimeHour, Entity.CustomTimeMinute, 0, DateTimeKind.Unspecified)

    End Select
  End Sub

  Protected Overrides Sub WriteEntityFromUserInterface()
    ' Daily is written if no type is selected. Types without a case below write only Type and
    ' leave Calendar and every other value as it was.
    Entity.Type = TypeField.GetSelectedTag(Of Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType)(Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Daily)
    Select Case Entity.Type
      Case Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.SelectedDaysOfWeek
        ' Each non-calendar case clears Calendar but leaves the values of other types on the
        ' entity untouched, so switching to Monthly keeps the old DaysOfWeek.
        Entity.Calendar = Nothing
        Entity.DaysOfWeek = DaysOfWeekField.Value

      Case Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Monthly, Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Quarterly
        Entity.Calendar = Nothing
        Entity.SetToLastDayOfMonth = SetToLastDayOfMonthField.Checked

      Case Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Custom
        Entity.Calendar = Nothing
        Entity.Interval = IntervalField.Value

      Case Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Calendar
        ' Falls back to Nothing when no calendar is selected.
        Entity.Calendar = CalendarField.GetSelectedTag(Of Server.Persistency.Entities.Calendar)(Nothing)
        Entity.UseCustomTime = UseCustomTimeField.Checked
        ' Only the hour and minute are kept, as shorts, and the seconds and date part of the field
        ' value are dropped, so 14:30:45 stores 14 and 30.
        Entity.CustomTimeHour = CShort(CustomTimeField.Value.Hour)
        Entity.CustomTimeMinute = CShort(CustomTimeField.Value.Minute)

    End Select
  End Sub

  Protected Sub UpdateUserInterface()
    Dim qSelectedFrequencyType As Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType = Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Daily
    ' With no selection this falls back to Daily, which hides every type-specific field.
    qSelectedFrequencyType = TypeField.GetSelectedTag(Of Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType)(Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Daily)

    ' Each field's visibility is worked out again on every call: Monthly shows only
    ' SetToLastDayOfMonthField, and Calendar shows the calendar list and the custom-time checkbox.
    SetToLastDayOfMonthField.Visible = (qSelectedFrequencyType = Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Monthly Or
                                        qSelectedFrequencyType = Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Quarterly)
    DaysOfWeekField.Visible = (qSelectedFrequencyType = Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.SelectedDaysOfWeek)
    IntervalField.Visible = (qSelectedFrequencyType = Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Custom)
    CalendarField.Visible = (qSelectedFrequencyType = Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Calendar)
    UseCustomTimeField.Visible = (qSelectedFrequencyType = Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Calendar)
    ' The time field needs both the Calendar type and a checked custom-time box; unchecking hides
    ' it, but its value is still written back for the Calendar type.
    CustomTimeField.Visible = (qSelectedFrequencyType = Server.Persistency.Entities.ExecutionFrequency.ExecutionFrequencyType.Calendar) AndAlso UseCustomTimeField.Checked
  End Sub
End Class
End Namespace
