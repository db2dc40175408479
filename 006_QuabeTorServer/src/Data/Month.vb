Namespace Data

    ''' <summary>
    ''' Represents a month.
    ''' </summary>
    Friend Class Month

        ''' <summary>
        ''' Both constructors overwrite these defaults. Neither value is validated here, so an
        ''' invalid month or year throws only when a day is built.
        ''' </summary>
        Friend Property Month As Integer = 1
        Friend Property Year As Integer = Date.Today.Year

        Friend Sub New(ByVal pMonth As Integer, ByVal pYear As Integer)

            Me.Month = pMonth
            Me.Year = pYear

        End Sub

        Friend Sub New(ByVal pDateTime As Date)

            Me.New(pDateTime.Month, pDateTime.Year)

        End Sub

        ''' <summary>
        ''' Gets the month before the current month.
        ''' </summary>
        Friend Function GetMonthBefore() As Month

            ' Stepping from the first day lets AddMonths handle the year change: month 1 of year Y
            ' gives month 12 of year Y-1.
            Return New Month(Me.GetFirstDay.AddMonths(-1))

        End Function

        ''' <summary>
        ''' Gets the month after the current month.
        ''' </summary>
        Friend Function GetMonthAfter() As Month

            ' Month 12 of year Y gives month 1 of year Y+1.
            Return New Month(Me.GetFirstDay.AddMonths(1))

        End Function

        ''' <summary>
        ''' Gets a specified day of the month.
        ''' </summary>
        ''' <param name="pDay">
        ''' The specified day.
        ''' </param>
        Friend Function GetDay(ByVal pDay As Integer) As Date

            ' The result is midnight with Kind Unspecified. A pDay outside 1 to the month's day
            ' count throws ArgumentOutOfRangeException.
            Return New Date(Me.Year, Me.Month, pDay, 0, 0, 0, DateTimeKind.Unspecified)

        End Function

        ''' <summary>
        ''' Gets the first day of the month.
        ''' </summary>
        Friend Function GetFirstDay() As Date

            Return Me.GetDay(1)

        End Function

        ''' <summary>
        ''' Gets the last day of the month.
        ''' </summary>
        Friend Function GetLastDay() As Date

            ' DaysInMonth accounts for leap years, so February gives day 29 in a leap year.
            Return Me.GetDay(DateTime.DaysInMonth(Me.Year, Me.Month))

        End Function

    End Class

End Namespace
