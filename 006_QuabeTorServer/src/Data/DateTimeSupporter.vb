Imports QuabeTor.Server.Data

Namespace Data
  Friend Class DateTimeSupporter

#Region "Methods"

    ''' <summary>
    ''' Expects a local wall-clock time in the given zone. Ambiguous times fall in the repeated hour
    ''' when clocks go back, and invalid times fall in the skipped hour when clocks go forward.
    ''' Ambiguity is tested first.
    ''' </summary>
    Friend Shared Function ValidateLcl(pValue As Date, pTimeZone As TimeZoneInfo) As DateTimeValidity

      ' Check if the value is ambiguous or invalid
      If pTimeZone.IsAmbiguousTime(pValue) Then Return DateTimeValidity.Ambigious
      If pTimeZone.IsInvalidTime(pValue) Then Return DateTimeValidity.Invalid

      ' Return that it is valid
      Return DateTimeValidity.Valid

    End Function
    ''' <summary>
    ''' Only values from 0 up to the fixed upper bound, inclusive, count as convertible. Negative
    ''' values are rejected.
    ''' </summary>
    Friend Shared Function IsValidOleDate(pValue As Double) As Boolean

      ' Check if the OLE value is within the valid range
      If pValue < 0 Then Return False
      If pValue > 2958465.9999999884 Then Return False

      ' The value can be correctly converted
      Return True

    End Function
    Friend Shared Function GetNeutralDateTime(pValue As Date) As Date
      ' Keeps the ticks but drops the kind, so later time zone conversions do not reinterpret the
      ' value as UTC or local.
      Return New Date(pValue.Ticks, DateTimeKind.Unspecified)
    End Function
    Friend Shared Function GetSecondDateTime(pValue As Date) As Date
      ' Date.MaxValue is passed through so the sentinel survives truncation. Otherwise
      ' milliseconds are dropped, for example 10:15:42.730 becomes 10:15:42, and the result kind
      ' is Unspecified.
      If pValue = Date.MaxValue Then Return Date.MaxValue
      Return New Date(pValue.Year, pValue.Month, pValue.Day, pValue.Hour, pValue.Minute, pValue.Second)
    End Function
    Friend Shared Function GetMinuteDateTime(pValue As Date) As Date
      If pValue = Date.MaxValue Then Return Date.MaxValue
      Return New Date(pValue.Year, pValue.Month, pValue.Day, pValue.Hour, pValue.Minute, 0)
    End Function
    Friend Shared Function GetDayDateTime(pValue As Date) As Date
      If pValue = Date.MaxValue Then Return Date.MaxValue
      Return New Date(pValue.Year, pValue.Month, pValue.Day)
    End Function
    ''' <summary>
    ''' With no values, the result is Date.MaxValue. The result always has kind Unspecified.
    ''' </summary>
    Friend Shared Function GetMaxDateTime(ParamArray pValues() As Date) As Date
      Dim lMaxLocalDateTime As Date = Nothing

      ' Check if the max time can be determined
      If pValues.Count = 0 Then Return DateTimeSupporter.GetNeutralDateTime(Date.MaxValue)

      ' Determine lmax local date time
      lMaxLocalDateTime = Date.MinValue
      For Each lDate As Date In pValues
        If lDate > lMaxLocalDateTime Then lMaxLocalDateTime = lDate
      Next

      ' Return the max local date time
      Return DateTimeSupporter.GetNeutralDateTime(lMaxLocalDateTime)


#Disable Warning BC42105, BC42106 ' Not all code paths
    End Function
#Enable Warning BC42105, BC42106 ' Not all code paths
    ''' <summary>
    ''' Returns seven days starting at the culture's first day and wrapping after Saturday. For
    ''' example, a Monday start gives Monday through Saturday, then Sunday.
    ''' </summary>
    Friend Shared Function GetDaysOfWeek(pCulture As Globalization.CultureInfo) As IEnumerable(Of DayOfWeek)
      Dim lList As List(Of DayOfWeek) = Nothing
      Dim lDayOfWeekByte As Byte = Nothing

      ' Get the list
      lList = New List(Of DayOfWeek)
      lDayOfWeekByte = Convert.ToByte(pCulture.DateTimeFormat.FirstDayOfWeek)
      For lLoop As Integer = 1 To 7

        ' Add the day
        lList.Add(lDayOfWeekByte)

        ' Increase the day of week
        lDayOfWeekByte = lDayOfWeekByte + 1
        ' Saturday is 6 and Sunday is 0 in DayOfWeek.
        If lDayOfWeekByte > DayOfWeek.Saturday Then lDayOfWeekByte = 0

      Next

      ' Return the list
      Return lList

    End Function

    ''' <summary>
    ''' Date.MaxValue is returned unconverted, since shifting it could overflow. The kind is cleared
    ''' first because ConvertTimeToUtc rejects a Local-kind value paired with a non-local zone.
    ''' Invalid local times throw, so check them with ValidateLcl beforehand.
    ''' </summary>
    Friend Shared Function ConvertToUtc(pValue As Date, pTimeZone As TimeZoneInfo) As Date

      ' Check if the time can be determined
      If pValue = Date.MaxValue Then Return DateTimeSupporter.GetNeutralDateTime(pValue)

      ' Convert time
      Return DateTimeSupporter.GetNeutralDateTime(TimeZoneInfo.ConvertTimeToUtc(DateTimeSupporter.GetNeutralDateTime(pValue), pTimeZone))

    End Function
    ''' <summary>
    ''' Date.MaxValue stays as is. The kind is cleared because ConvertTimeFromUtc rejects Local-kind
    ''' input.
    ''' </summary>
    Friend Shared Function ConvertToLcl(pValue As Date, pTimeZone As TimeZoneInfo) As Date

      ' Check if the time can be determined
      If pValue = Date.MaxValue Then Return DateTimeSupporter.GetNeutralDateTime(pValue)

      ' Convert time
      Return DateTimeSupporter.GetNeutralDateTime(TimeZoneInfo.ConvertTimeFromUtc(DateTimeSupporter.GetNeutralDateTime(pValue), pTimeZone))

    End Function

#End Region

  End Class
End Namespace
