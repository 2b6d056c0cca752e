' Members of Globals that the tasks, calendar, time, reminders and overview screens call and no file holds.
Partial Public Class Globals

    ''' <summary>The weekdays (Monday to Friday) from dFrom to dTo, both days counted (MyOverviewLink's targets).</summary>
    Public Shared Function WorkingDays(ByVal dFrom As Date, ByVal dTo As Date) As Integer
        Dim nDays As Integer = 0
        Dim dDay As Date = dFrom.Date
        While dDay <= dTo.Date
            If dDay.DayOfWeek <> DayOfWeek.Saturday AndAlso dDay.DayOfWeek <> DayOfWeek.Sunday Then nDays += 1
            dDay = dDay.AddDays(1)
        End While
        Return nDays
    End Function

End Class
