''' <summary>
''' Entity describing a recurrence: a kind from the eight-member Byte enum (default Daily), a
''' last-day-of-month flag, a weekday array, a one-hour default interval, an optional calendar, and
''' a custom-time flag with Int16 hour and minute, all zero or false by default. Being an entity, it
''' gets its own Id and follows EntityStructure duplication rules.
''' </summary>
Public Class ExecutionFrequencyStructure
    Inherits EntityStructure

#Region "Properties"

    <InteropStructureProperty(False)>
    Public Property Type() As ExecutionFrequencyType = ExecutionFrequencyType.Daily

    <InteropStructureProperty(False)>
    Public Property SetToLastDayOfMonth() As Boolean = False

    <InteropStructureProperty(False)>
    Public Property DaysOfWeek() As DayOfWeek() = {}

    <InteropStructureProperty(False)>
    Public Property Interval() As TimeSpan = TimeSpan.FromHours(1)

    <InteropStructureProperty(False)>
    Public Property Calendar() As CalendarStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property UseCustomTime() As Boolean = False

    <InteropStructureProperty(False)>
    Public Property CustomTimeHour() As Int16 = 0

    <InteropStructureProperty(False)>
    Public Property CustomTimeMinute() As Int16 = 0

#End Region

    Public Enum ExecutionFrequencyType As Byte
        Daily
        SelectedDaysOfWeek
        Weekly
        Monthly
        Quarterly
        Yearly
        Custom
        Calendar
    End Enum
End Class
