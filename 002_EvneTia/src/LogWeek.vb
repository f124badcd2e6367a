' Represents a seven-day week identified by year and week number, built either from a date or from
' a year-week pair; both paths go through GetStartDate, so they agree on the start day. Week
' numbers follow the invariant calendar's FirstFullWeek rule for the given first weekday.
' weekNumberAdjustment shifts numbering by whole weeks: dates are moved back that many weeks
' before numbering, and computed starts are moved forward by the same amount. Equality and hashing
' use only Start and End.
Imports System.Globalization

Public Class LogWeek

    Public ReadOnly Property Start As Date
    Public ReadOnly Property [End] As Date
    Public ReadOnly Property Year As Integer
    Public ReadOnly Property WeekNumber As Integer
    Public ReadOnly Property Label As String
    ''' <summary>
    ''' Builds a new list on each read by stepping one day at a time from Start through End
    ''' inclusive, giving seven dates for weeks made by this class.
    ''' </summary>
    Public ReadOnly Property Days As IEnumerable(Of Date)
        Get
            Dim t As New List(Of Date)
            Dim current As Date = Start
            While current <= [End]
                t.Add(current)
                current = current.Add(TimeSpan.FromDays(1))
            End While
            Return t
        End Get
    End Property

    ''' <summary>
    ''' The date is moved back by weekNumberAdjustment weeks for numbering, and GetStartDate moves
    ''' the start forward by the same amount, so the two shifts offset each other.
    ''' </summary>
    Public Shared Function FromDate([date] As Date, firstDayOfWeek As DayOfWeek, weekNumberAdjustment As Integer) As LogWeek
        Dim weekNum As Integer = GetWeekNumberFromDate([date], firstDayOfWeek, weekNumberAdjustment)
        Dim year As Integer = GetYearFromDate([date], firstDayOfWeek, weekNumberAdjustment)
        Dim startDate As Date = GetStartDate(year, weekNum, firstDayOfWeek, weekNumberAdjustment)
        ' Both factories set End six days after Start, giving seven days counted inclusively.
        Dim endDate As Date = startDate.AddDays(6)
        Return New LogWeek(year, weekNum, startDate, endDate)
    End Function

    Public Shared Function FromYearWeek(year As Integer, weekNumber As Integer, firstDayOfWeek As DayOfWeek, weekNumberAdjustment As Integer) As LogWeek
        Dim startDate As Date = GetStartDate(year, weekNumber, firstDayOfWeek, weekNumberAdjustment)
        Dim endDate As Date = startDate.AddDays(6)
        Return New LogWeek(year, weekNumber, startDate, endDate)
    End Function

    Private Sub New(year As Integer, weekNumber As Integer, start As Date, end_ As Date)
        Me._Year = year
        Me._WeekNumber = weekNumber
        Me._Start = start
        Me._End = end_
        Me._Label = GetWeekLabel(start, weekNumber)
    End Sub
    Private Shared Function GetStartDate(year As Integer, weekNumber As Integer, firstDayOfWeek As DayOfWeek, weekNumberAdjustment As Integer) As Date
        ' Example: if the first week starts on January 3, week 5 starts 28 days later, on January
        ' 31, before the adjustment is applied.
        Dim startDate As Date = GetFirstDayOfFirstWeek(firstDayOfWeek, year).AddDays((weekNumber - 1) * 7)
        Dim yearFirstDay As New Date(year, 1, 1)
        ' The first week starts on or after January 1, so only a week number below 1 can land
        ' earlier; such a start is moved to January 1.
        If startDate < yearFirstDay Then
            startDate = yearFirstDay
        End If
        ' A negative adjustment moves the start back instead of forward.
        Return startDate.AddDays(weekNumberAdjustment * 7)
    End Function

    ''' <summary>
    ''' Weeks covering the same dates are equal even if their year or week numbers differ.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj IsNot LogWeek Then
            Return False
        Else
            Dim that As LogWeek = obj
            Return Start.Equals(that.Start) AndAlso [End].Equals(that.[End])
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim hash As New HashCode()
        hash.Add(Start)
        hash.Add([End])
        Return hash.ToHashCode()
    End Function

    ''' <summary>
    ''' Returns the first date on or after January 1 that falls on firstDayOfWeek, by walking back
    ''' from January 10 to that weekday and then stepping back one week if that day is already in
    ''' week 2.
    ''' </summary>
    Private Shared Function GetFirstDayOfFirstWeek(firstDayOfWeek As DayOfWeek, year As Integer) As Date
        Dim firstDay As New Date(year, 1, 10)
        While Not firstDay.DayOfWeek = firstDayOfWeek
            firstDay = firstDay.AddDays(-1)
        End While
        Dim firstWeekNum As Integer = CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(firstDay, CalendarWeekRule.FirstFullWeek, firstDayOfWeek)
        ' Example: if January 10 is a Wednesday and weeks start Monday, the walk stops at January
        ' 8; January 1 is then a Monday, so January 8 is week 2, and 8 + 7 - 14 gives January 1.
        Return firstDay.AddDays(7 - (firstWeekNum * 7))
    End Function

    Public Shared Function GetWeekNumberFromDate([date] As Date, firstDayOfWeek As DayOfWeek, weekNumberAdjustment As Integer) As Integer
        ' With an adjustment of 1, a date is numbered as the date seven days earlier.
        Dim adjustedDate As Date = [date].AddDays(weekNumberAdjustment * -7)
        Return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(adjustedDate, CalendarWeekRule.FirstFullWeek, firstDayOfWeek)
    End Function

    Public Shared Function GetYearFromDate([date] As Date, firstDayOfWeek As DayOfWeek, weekNumberAdjustment As Integer) As Integer
        Dim adjustedDate As Date = [date].AddDays(weekNumberAdjustment * -7)
        ' Dates before the year's first full week belong to the previous year, matching the
        ' previous year's week number that GetWeekOfYear returns for them under FirstFullWeek.
        If adjustedDate < GetFirstDayOfFirstWeek(firstDayOfWeek, adjustedDate.Year) Then
            Return adjustedDate.Year - 1
        End If
        Return adjustedDate.Year
    End Function

    ''' <summary>
    ''' For callers that have a year and week but no LogWeek; it builds the label from the same
    ''' start date the factories would compute.
    ''' </summary>
    Public Shared Function GetWeekLabel(year As Integer, weekNumber As Integer, firstDayOfWeek As DayOfWeek, weekNumberAdjustment As Integer) As String
        Return GetWeekLabel(GetStartDate(year, weekNumber, firstDayOfWeek, weekNumberAdjustment), weekNumber)
    End Function

    Private Shared Function GetWeekLabel(start As Date, weekNumber As Integer) As String
        ' Fills the resource format's first placeholder with the start date as yyyy-MM-dd and its
        ' second with the week number.
        Return String.Format(My.Resources.YearWeekFormat, start.ToString("yyyy-MM-dd"), weekNumber)
    End Function

End Class
