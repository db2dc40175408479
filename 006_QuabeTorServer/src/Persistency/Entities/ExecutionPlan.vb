Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  ''' <summary>
  ''' Schedule times are stored as local wall-clock values in TimeZone; the UTC values are derived
  ''' from them on each read.
  ''' </summary>
  Friend Class ExecutionPlan
    Inherits ComponentEntity

    <EntityProperty()> Friend Property IsActive As Boolean = False
    <EntityProperty()> Friend Property TimeZone As TimeZoneInfo = TimeZoneInfo.Local
    <EntityProperty()> Friend Property StartDateTimeLcl As Data.NeutralMinuteDateTime = DateTime.Now
    <EntityProperty()> Friend Property HasEndDateTime As Boolean = False
    <EntityProperty()> Friend Property EndDateTimeLcl As Data.NeutralMinuteDateTime = DateTime.Now
    <EntityProperty()> Friend Property MaximumDelay As TimeSpan = TimeSpan.FromMinutes(5)
    <EntityProperty()> Friend Property Frequency As New ExecutionFrequency
    ''' <summary>
    ''' DateTime.MaxValue means no reference time has been recorded yet.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.InsertedOnly)> Friend Property LastExecutionReferenceDateTimeLcl As Data.NeutralDateTime = DateTime.MaxValue

    Friend ReadOnly Property StartDateTimeUtc As DateTime
      Get
        Return Data.DateTimeSupporter.ConvertToUtc(Me.StartDateTimeLcl, Me.TimeZone)
      End Get
    End Property

    Friend ReadOnly Property EndDateTimeUtc As DateTime
      Get
        Return Data.DateTimeSupporter.ConvertToUtc(Me.EndDateTimeLcl, Me.TimeZone)
      End Get
    End Property

#Region "Overrides"

    Protected Overrides Sub CollectValidationMessages(ByVal pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      If Me.TimeZone Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.TimeZone)))
      End If

      ' A zero delay is rejected, so any scheduled time already passed would count as missed.
      If Me.MaximumDelay = TimeSpan.Zero Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.MaximumDelay)))
      End If

      If Me.Frequency Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Frequency)))
      End If

    End Sub

    ''' <summary>
    ''' The run reference is reset only when the plan is switched on, or when its time zone or
    ''' frequency changes.
    ''' </summary>
    Friend Overrides Sub OnUpdating(ByVal pCurrentEntity As Entity)

      Dim lCurrentExecutionPlan As ExecutionPlan = Nothing
      Dim lReferenceDateTimeUtc As DateTime = DateTime.MaxValue
      Dim lLastExecutionDateTimeUtc As DateTime = DateTime.MaxValue

      MyBase.OnUpdating(pCurrentEntity)

      lCurrentExecutionPlan = pCurrentEntity.CastAs(Of ExecutionPlan)()

      If Me.IsActive Then

        If Not lCurrentExecutionPlan.IsActive OrElse
           Not ExecutionPlan.AreTimeZonesEqual(Me.TimeZone, lCurrentExecutionPlan.TimeZone) OrElse
           Not Entity.AreEntitiesEqual(Me.Frequency, lCurrentExecutionPlan.Frequency) Then

          ' Example: with a 5-minute delay and 10:00 UTC now, the reference becomes 09:55, so runs
          ' due from 09:55 on are still taken.
          lReferenceDateTimeUtc = Date.UtcNow.Subtract(Me.MaximumDelay)

          ' This reads the stored plan's reference, converted with the old time zone, before it is
          ' rewritten in the new zone.
          lLastExecutionDateTimeUtc = lCurrentExecutionPlan.GetLastExecutionReferenceDateTimeUtc
          ' A later stored reference wins, so runs already counted are not planned again.
          If lLastExecutionDateTimeUtc <> DateTime.MaxValue AndAlso lLastExecutionDateTimeUtc > lReferenceDateTimeUtc Then
            lReferenceDateTimeUtc = lLastExecutionDateTimeUtc
          End If

          Me.LastExecutionReferenceDateTimeLcl = Data.DateTimeSupporter.ConvertToLcl(lReferenceDateTimeUtc, Me.TimeZone)

        End If

      End If

    End Sub

#End Region

#Region "Privates"

    Private Shared Function AreTimeZonesEqual(ByVal pTimeZone1 As TimeZoneInfo, ByVal pTimeZone2 As TimeZoneInfo) As Boolean

      If pTimeZone1 Is Nothing OrElse pTimeZone2 Is Nothing Then
        ' Two Nothing values are equal; exactly one Nothing is unequal.
        Return pTimeZone1 Is pTimeZone2
      Else
        ' Zones are compared by Id only.
        Return pTimeZone1.Id = pTimeZone2.Id
      End If

    End Function

#End Region

#Region "Internals"

    Friend Function GetLastExecutionReferenceDateTimeUtc() As DateTime

      Dim lLastExecutionReferenceDateTimeLcl As DateTime = Me.LastExecutionReferenceDateTimeLcl

      If lLastExecutionReferenceDateTimeLcl = DateTime.MaxValue Then

        Return DateTime.MaxValue

      Else

        ' A reference inside a daylight-saving gap has no local time. It is moved forward a minute
        ' at a time to the first valid time before conversion.
        While Data.DateTimeSupporter.ValidateLcl(lLastExecutionReferenceDateTimeLcl, Me.TimeZone) = Data.DateTimeValidity.Invalid
          lLastExecutionReferenceDateTimeLcl = lLastExecutionReferenceDateTimeLcl.AddMinutes(1)
        End While

        Return Data.DateTimeSupporter.ConvertToUtc(lLastExecutionReferenceDateTimeLcl, Me.TimeZone)

      End If

    End Function

    ''' <summary>
    ''' Returns UTC run times within the inclusive range from pFromDateTimeUtc to pToDateTimeUtc.
    ''' Each step uses the previous local time as its reference. Times older than now minus
    ''' MaximumDelay count as skipped and never appear in the list.
    ''' </summary>
    Friend Function GetPlannedExecutionDateTimesUtc(ByVal pFromDateTimeUtc As DateTime, ByVal pToDateTimeUtc As DateTime) As IEnumerable(Of DateTime)

      Dim lOutput As List(Of Date) = New List(Of DateTime)()

      Dim lCurrentDateTimeLcl As DateTime = DateTime.MaxValue
      Dim lCurrentDateTimeUtc As DateTime = DateTime.MaxValue

      lCurrentDateTimeLcl = Me.GetNextPlannedExecutionDateTimeLcl.PlannedExecutionDateTime
      lCurrentDateTimeUtc = Data.DateTimeSupporter.ConvertToUtc(lCurrentDateTimeLcl, Me.TimeZone)

      ' DateTime.MaxValue from the calculation means there are no further runs.
      While lCurrentDateTimeLcl <> DateTime.MaxValue AndAlso lCurrentDateTimeUtc <= pToDateTimeUtc

        If lCurrentDateTimeUtc >= pFromDateTimeUtc Then
          lOutput.Add(lCurrentDateTimeUtc)
        End If

        lCurrentDateTimeLcl = Me.GetNextPlannedExecutionDateTimeLcl(lCurrentDateTimeLcl).PlannedExecutionDateTime
        lCurrentDateTimeUtc = Data.DateTimeSupporter.ConvertToUtc(lCurrentDateTimeLcl, Me.TimeZone)

      End While

      Return lOutput

    End Function

    Friend Function GetNextPlannedExecutionDateTimeLcl() As PlannedExecutionCalculationResult

      Return Me.GetNextPlannedExecutionDateTimeLcl(Me.LastExecutionReferenceDateTimeLcl)

    End Function

#Region "20211225"
    Friend Function GetNextPlannedExecutionDateTimeUtc() As PlannedExecutionCalculationResult

      Dim lSkippedExecutionDateTimesUtc As List(Of DateTime) = New List(Of DateTime)()
      Dim lOutput As PlannedExecutionCalculationResult = Me.GetNextPlannedExecutionDateTimeLcl()

      For Each lSkippedExecutionDateTimeLcl In lOutput.SkippedExecutionDateTimes
        lSkippedExecutionDateTimesUtc.Add(Data.DateTimeSupporter.ConvertToUtc(lSkippedExecutionDateTimeLcl, Me.TimeZone))
      Next

      Return New PlannedExecutionCalculationResult(Data.DateTimeSupporter.ConvertToUtc(lOutput.PlannedExecutionDateTime, Me.TimeZone),
                                                   lSkippedExecutionDateTimesUtc.ToArray)

    End Function
#End Region

#End Region

#Region "Privates"

    ''' <summary>
    ''' Returns the next run in local time together with every run passed over as missed.
    ''' DateTime.MaxValue means there is none.
    ''' </summary>
    Private Function GetNextPlannedExecutionDateTimeLcl(ByVal pReferenceDateTimeLcl As DateTime) As PlannedExecutionCalculationResult

      Dim lCurrentDateTimeLcl As DateTime = DateTime.MaxValue
      Dim lNextScheduledDateTimeLcl As DateTime = DateTime.MaxValue
      Dim lValidationResult As Data.DateTimeValidity = Nothing
      Dim lSkippedExecutionDateTimesLcl As New List(Of DateTime)

      If Not Me.IsActive Then

        Return New PlannedExecutionCalculationResult(DateTime.MaxValue)

      Else

        ' Now is taken in the plan's zone so that it compares local time to local time.
        lCurrentDateTimeLcl = Data.DateTimeSupporter.ConvertToLcl(DateTime.UtcNow, Me.TimeZone)

        lNextScheduledDateTimeLcl = Me.Frequency.CalculateNextExecutionDateTime(Me.StartDateTimeLcl, pReferenceDateTimeLcl)

        If lNextScheduledDateTimeLcl = DateTime.MaxValue Then

          Return New PlannedExecutionCalculationResult(DateTime.MaxValue)

        Else

          While True

            ' Every advanced candidate is checked against the end time. Skips found so far are
            ' still returned.
            If Me.HasEndDateTime AndAlso lNextScheduledDateTimeLcl > Me.EndDateTimeLcl Then
              Return New PlannedExecutionCalculationResult(DateTime.MaxValue, lSkippedExecutionDateTimesLcl.ToArray)
            End If

            lValidationResult = Data.DateTimeSupporter.ValidateLcl(lNextScheduledDateTimeLcl, Me.TimeZone)

            Select Case lValidationResult

              ' A candidate flagged next to a transition is moved one minute later and validated
              ' again.
              Case Data.DateTimeValidity.Ambigious, Data.DateTimeValidity.Invalid
                lNextScheduledDateTimeLcl = lNextScheduledDateTimeLcl.AddMinutes(1)

              Case Else

                ' Example: with a 5-minute delay and 10:00 now, 09:50 is skipped (09:55 < 10:00),
                ' but 09:56 is returned (10:01 is not earlier than 10:00).
                If lNextScheduledDateTimeLcl.Add(Me.MaximumDelay) < lCurrentDateTimeLcl Then

                  lSkippedExecutionDateTimesLcl.Add(lNextScheduledDateTimeLcl)

                  lNextScheduledDateTimeLcl = Me.Frequency.CalculateNextExecutionDateTime(Me.StartDateTimeLcl, lNextScheduledDateTimeLcl)

                  If lNextScheduledDateTimeLcl = DateTime.MaxValue Then

                    Return New PlannedExecutionCalculationResult(DateTime.MaxValue, lSkippedExecutionDateTimesLcl.ToArray)

                  End If

                Else

                  Return New PlannedExecutionCalculationResult(lNextScheduledDateTimeLcl, lSkippedExecutionDateTimesLcl.ToArray)

                End If

            End Select

          End While

        End If

      End If

    End Function

#End Region

#Region "PlannedExecutionCalculationResult"

    ''' <summary>
    ''' A PlannedExecutionDateTime of DateTime.MaxValue means no further run. Callers in this file
    ''' always supply a skipped array, empty if nothing was skipped.
    ''' </summary>
    Friend Class PlannedExecutionCalculationResult

#Region "Properties"

      Friend ReadOnly Property PlannedExecutionDateTime As DateTime = DateTime.MaxValue
      Friend ReadOnly Property SkippedExecutionDateTimes As DateTime() = Nothing

#End Region

#Region "Constructors"

      Friend Sub New(ByVal pPlannedExecutionDateTime As DateTime,
                     ByVal pSkippedExecutionDateTimes As DateTime())

        Me.PlannedExecutionDateTime = pPlannedExecutionDateTime
        Me.SkippedExecutionDateTimes = pSkippedExecutionDateTimes

      End Sub

      Friend Sub New(ByVal pPlannedExecutionDateTime As DateTime)

        Me.New(pPlannedExecutionDateTime, New DateTime() {})

      End Sub

#End Region

    End Class

#End Region

  End Class

End Namespace
