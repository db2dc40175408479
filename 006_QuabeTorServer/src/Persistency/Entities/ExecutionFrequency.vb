Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents an execution frequency.
  ''' </summary>
  Friend Class ExecutionFrequency : Inherits ComponentEntity

#Region "Types"

    ''' <summary>
    ''' Represents the type of an execution frequency.
    ''' </summary>
    Friend Enum ExecutionFrequencyType As Byte
      ''' <summary>
      ''' Values are numbered in declaration order from 0, so reordering or inserting members
      ''' changes the Byte value of every later member.
      ''' </summary>
      Daily
      SelectedDaysOfWeek
      Weekly
      Monthly
      Quarterly
      Yearly
      Custom
      Calendar
    End Enum

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance with default values.
    ''' </summary>
    Public Sub New()
      MyBase.New()
      Me.Type = ExecutionFrequencyType.Daily
      Me.SetToLastDayOfMonth = False
      Me.DaysOfWeek = New DayOfWeek() {}
      ' The one-hour default lets a new Custom frequency pass validation, while the empty
      ' DaysOfWeek array makes SelectedDaysOfWeek fail until days are chosen.
      Me.Interval = TimeSpan.FromHours(1)
      Me.Calendar = Nothing
      Me.UseCustomTime = False
      Me.CustomTimeHour = 0
      Me.CustomTimeMinute = 0
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The type of the execution frequency.
    ''' </summary>
    <EntityProperty()> Friend Property Type() As ExecutionFrequencyType
    ''' <summary>
    ''' Specifies if its day should be set to the last day of month.
    ''' </summary>
    <EntityProperty()> Friend Property SetToLastDayOfMonth() As Boolean
    ''' <summary>
    ''' Specifies days of week. This filter can be used when type is set to 'SelectedDaysOfWeek'.
    ''' </summary>
    <EntityProperty()> Friend Property DaysOfWeek() As DayOfWeek()
    'For a custom schedule type, we have to configure an execution anchor date and an interval.
    ''' <summary>
    ''' The interval of custom execution frequency.
    ''' </summary>
    <EntityProperty()> Friend Property Interval() As TimeSpan
    ''' <summary>
    ''' Specifies a schedule configuration.
    ''' </summary>
    <EntityProperty()> Friend Property Calendar() As Calendar
    ''' <summary>
    ''' Specifies if the specified custom time should be used.
    ''' </summary>
    <EntityProperty()> Friend Property UseCustomTime() As Boolean
    ''' <summary>
    ''' The custom hour to set.
    ''' </summary>
    <EntityProperty()> Friend Property CustomTimeHour() As Short
    ''' <summary>
    ''' The custom minute to set.
    ''' </summary>
    <EntityProperty()> Friend Property CustomTimeMinute() As Short

#End Region

#Region "Functions - overrides - inherited from Entity"

    ''' <summary>
    ''' Collects validation messages. This function is called by the actual 'Validate' function.
    ''' </summary>
    ''' <param name="pResult">An entity validation result object collecting validation messages.</param>
    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult) 'Collect validation results from inheritance chain.

      ' These checks guard the calculation: a zero Interval would break the division, an empty
      ' DaysOfWeek would never end the day loop, and a Nothing Calendar cannot be read.
      If (Me.Type = ExecutionFrequencyType.Custom) Then
        'Ensure that a non-zero interval is used.
        If (Me.Interval = TimeSpan.Zero) Then
          pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Interval"))
        End If
      End If

      If (Me.Type = ExecutionFrequencyType.SelectedDaysOfWeek) Then
        'Ensure that the DaysOfWeek collection is not zero length.
        If (Me.DaysOfWeek Is Nothing OrElse Me.DaysOfWeek.Count() = 0) Then
          pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("DaysOfWeek"))
        End If
      End If

      If (Me.Type = ExecutionFrequencyType.Calendar) Then
        'Ensure that the Calendar is not nothing.
        If (Me.Calendar Is Nothing) Then
          pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Calendar"))
        End If
      End If

    End Sub

#End Region

#Region "Function (CalculateNextExecutionDateTime)"

    ''' <summary>
    ''' Calculates next execution date-time.
    ''' </summary>
    ''' <param name="pStartDateTime">The start date-time.</param>
    ''' <param name="pReferenceDateTime">The reference date-time.</param>
    ''' <returns>The next execution date-time.</returns>
    Friend Function CalculateNextExecutionDateTime(ByVal pStartDateTime As DateTime, ByVal pReferenceDateTime As DateTime) As DateTime
      Dim lNextExecutionDateTime As DateTime
      Dim lTicksPerFrequency As Int64 = Int64.MinValue
      Dim lFrequencyDeltaCount As Int64 = Int64.MinValue
      Dim lCandidateDateTime As DateTime = DateTime.MaxValue
      Dim lFromDateTime As DateTime = DateTime.MaxValue
      Dim lToDateTime As DateTime = DateTime.MaxValue

      ' In every case, a reference of DateTime.MaxValue or a start still in the future yields the
      ' start itself as the first run.
      Select Case Me.Type
        Case ExecutionFrequencyType.Daily
          If (pReferenceDateTime = DateTime.MaxValue OrElse pStartDateTime > pReferenceDateTime) Then
            lNextExecutionDateTime = pStartDateTime
          Else
            lTicksPerFrequency = TimeSpan.FromDays(1).Ticks
            ' "/" is floating-point division, so the tick span becomes a fractional count of days
            ' before GetNextInt64 turns it into a whole number of periods; e.g. start Mon 08:00
            ' and reference Wed 14:00 give 2.25.
            lFrequencyDeltaCount = MathSupporter.GetNextInt64((pReferenceDateTime.Ticks - pStartDateTime.Ticks) / lTicksPerFrequency)
            lNextExecutionDateTime = pStartDateTime.AddTicks(lTicksPerFrequency * lFrequencyDeltaCount)
          End If

        Case ExecutionFrequencyType.SelectedDaysOfWeek
          If (pReferenceDateTime = DateTime.MaxValue OrElse pStartDateTime > pReferenceDateTime) Then
            lCandidateDateTime = pStartDateTime
          Else
            lTicksPerFrequency = TimeSpan.FromDays(1).Ticks
            lFrequencyDeltaCount = MathSupporter.GetNextInt64((pReferenceDateTime.Ticks - pStartDateTime.Ticks) / lTicksPerFrequency)
            lCandidateDateTime = pStartDateTime.AddTicks(lTicksPerFrequency * lFrequencyDeltaCount)
          End If
          ' This loop ends only when DaysOfWeek holds at least one day, which validation requires
          ' for this type; with any day listed it steps at most six days.
          Do
            If (Me.DaysOfWeek.Contains(lCandidateDateTime.DayOfWeek)) Then
              lNextExecutionDateTime = lCandidateDateTime
              Exit Do
            End If
            lCandidateDateTime = lCandidateDateTime.AddDays(1)
          Loop

        Case ExecutionFrequencyType.Weekly
          If (pReferenceDateTime = DateTime.MaxValue OrElse pStartDateTime > pReferenceDateTime) Then
            lNextExecutionDateTime = pStartDateTime
          Else
            lTicksPerFrequency = TimeSpan.FromDays(7).Ticks
            lFrequencyDeltaCount = MathSupporter.GetNextInt64((pReferenceDateTime.Ticks - pStartDateTime.Ticks) / lTicksPerFrequency)
            lNextExecutionDateTime = pStartDateTime.AddTicks(lTicksPerFrequency * lFrequencyDeltaCount)
          End If

        Case ExecutionFrequencyType.Monthly
          If (pReferenceDateTime = DateTime.MaxValue OrElse pStartDateTime > pReferenceDateTime) Then
            lCandidateDateTime = pStartDateTime 'This is not part of the normal sequence of iteration, but signs the first DateTime.
            If (Me.SetToLastDayOfMonth) Then
              lCandidateDateTime = New DateTime(lCandidateDateTime.Year, lCandidateDateTime.Month, DateTime.DaysInMonth(lCandidateDateTime.Year, lCandidateDateTime.Month), pStartDateTime.Hour, pStartDateTime.Minute, 0, DateTimeKind.Unspecified)
            End If
            lNextExecutionDateTime = lCandidateDateTime
          Else
            lCandidateDateTime = pStartDateTime
            lFrequencyDeltaCount = 0
            Do
              If (Me.SetToLastDayOfMonth) Then
                ' Snapping on every pass is needed because AddMonths keeps the start's day or
                ' clamps it to a shorter month. Seconds are dropped to zero
                ' here.
                lCandidateDateTime = New DateTime(lCandidateDateTime.Year, lCandidateDateTime.Month, DateTime.DaysInMonth(lCandidateDateTime.Year, lCandidateDateTime.Month), pStartDateTime.Hour, pStartDateTime.Minute, 0, DateTimeKind.Unspecified)
              End If
              ' Strictly later than the reference, so a run exactly at the reference moment moves
              ' on to the next period.
              If (lCandidateDateTime > pReferenceDateTime) Then
                lNextExecutionDateTime = lCandidateDateTime
                Exit Do
              End If
              ' Each step counts whole months from the start, so a clamped day does not carry
              ' forward, e.g. Jan 31 steps to Feb 28 and then Mar 31.
              lFrequencyDeltaCount += 1
              lCandidateDateTime = pStartDateTime.AddMonths(CInt(lFrequencyDeltaCount))
            Loop
          End If

        Case ExecutionFrequencyType.Quarterly
          If (pReferenceDateTime = DateTime.MaxValue OrElse pStartDateTime > pReferenceDateTime) Then
            lCandidateDateTime = pStartDateTime 'This is not part of the normal sequence of iteration, but signs the first DateTime.
            If (Me.SetToLastDayOfMonth) Then
              lCandidateDateTime = New DateTime(lCandidateDateTime.Year, lCandidateDateTime.Month, DateTime.DaysInMonth(lCandidateDateTime.Year, lCandidateDateTime.Month), pStartDateTime.Hour, pStartDateTime.Minute, 0, DateTimeKind.Unspecified)
            End If
            lNextExecutionDateTime = lCandidateDateTime
          Else
            lCandidateDateTime = pStartDateTime
            lFrequencyDeltaCount = 0
            Do
              If (Me.SetToLastDayOfMonth) Then
                lCandidateDateTime = New DateTime(lCandidateDateTime.Year, lCandidateDateTime.Month, DateTime.DaysInMonth(lCandidateDateTime.Year, lCandidateDateTime.Month), pStartDateTime.Hour, pStartDateTime.Minute, 0, DateTimeKind.Unspecified)
              End If
              If (lCandidateDateTime > pReferenceDateTime) Then
                lNextExecutionDateTime = lCandidateDateTime
                Exit Do
              End If
              lFrequencyDeltaCount += 3
              lCandidateDateTime = pStartDateTime.AddMonths(CInt(lFrequencyDeltaCount))
            Loop
          End If

        Case ExecutionFrequencyType.Yearly
          If (pReferenceDateTime = DateTime.MaxValue OrElse pStartDateTime > pReferenceDateTime) Then
            lNextExecutionDateTime = pStartDateTime
          Else
            lCandidateDateTime = pStartDateTime
            lFrequencyDeltaCount = 0
            Do
              If (lCandidateDateTime > pReferenceDateTime) Then
                lNextExecutionDateTime = lCandidateDateTime
                Exit Do
              End If
              ' Years are counted from the start, so Feb 29 becomes Feb 28 in a non-leap year
              ' only, and leap years keep the 29th.
              lFrequencyDeltaCount += 1
              lCandidateDateTime = pStartDateTime.AddYears(CInt(lFrequencyDeltaCount))
            Loop
          End If

        Case ExecutionFrequencyType.Custom
          If (pReferenceDateTime = DateTime.MaxValue OrElse pStartDateTime > pReferenceDateTime) Then
            lNextExecutionDateTime = pStartDateTime
          Else
            lTicksPerFrequency = Me.Interval.Ticks
            ' Validation rejects a zero Interval for this type, which would otherwise make the
            ' division yield a non-finite value.
            lFrequencyDeltaCount = MathSupporter.GetNextInt64((pReferenceDateTime.Ticks - pStartDateTime.Ticks) / lTicksPerFrequency)
            lNextExecutionDateTime = pStartDateTime.AddTicks(lTicksPerFrequency * lFrequencyDeltaCount)
          End If

        Case ExecutionFrequencyType.Calendar
          If (pReferenceDateTime = DateTime.MaxValue OrElse pStartDateTime > pReferenceDateTime) Then
            lFromDateTime = pStartDateTime
          Else
            lFromDateTime = pReferenceDateTime
          End If
          If (Me.UseCustomTime) Then
            ' Entries are taken in stored order and the first one later than lFromDateTime wins,
            ' so this branch expects DateTimes sorted ascending. Each entry's own time of day is
            ' replaced by the custom hour and minute.
            For Each lEntry In Me.Calendar.DateTimes
              lToDateTime = New Date(lEntry.Year, lEntry.Month, lEntry.Day, Me.CustomTimeHour, Me.CustomTimeMinute, 0, DateTimeKind.Unspecified)
              If (lToDateTime > lFromDateTime) Then
                lNextExecutionDateTime = lToDateTime
                Exit Select
              End If
            Next
          Else
            Dim lQueryable = (From qDateTime In Me.Calendar.DateTimes
                               Where qDateTime >= lFromDateTime AndAlso qDateTime <> pReferenceDateTime
                               Order By qDateTime)
            For Each lEntry In lQueryable
              lNextExecutionDateTime = lEntry
              Exit Select
            Next
          End If
          ' Reached only when no entry matched, because a match leaves through Exit Select;
          ' MaxValue then means no further run.
          lNextExecutionDateTime = DateTime.MaxValue

        Case Else
          ' Reached only for a Byte value outside the declared members.
          Throw New Exception("The calculation of the next execution date-time failed.")

      End Select

      Return lNextExecutionDateTime
    End Function

#End Region

  End Class
End Namespace
