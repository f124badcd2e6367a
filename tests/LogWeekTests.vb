Imports EvneTia
Imports Xunit

Public Class LogWeekTests

    <Fact>
    Public Sub FromDate_StartsOnTheFirstDayOfWeek()
        Dim week = LogWeek.FromDate(New Date(2024, 5, 15), DayOfWeek.Sunday, 0)
        Assert.Equal(New Date(2024, 5, 12), week.Days.First)
    End Sub

End Class
