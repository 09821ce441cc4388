Partial Public Class UserData
    ''' <summary>
    ''' The next moment after Now that falls on day of week dow (0 = Sunday to 6 = Saturday) at the
    ''' time of day of Time: today if that time is still ahead, else up to a week on.
    ''' </summary>
    Public Shared Function GetNextTime(ByVal dow As Integer, ByVal Time As Date) As Date
        Dim Current As Date = Now
        Dim NextTime As Date = Current.Date.AddDays((dow - Current.DayOfWeek + 7) Mod 7) + Time.TimeOfDay

        If NextTime <= Current Then NextTime = NextTime.AddDays(7)
        Return NextTime
    End Function
End Class
