Imports System.Data.SQLite
Imports System.IO
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio
Imports PrisaVio.Data
Imports Xunit

''' <summary>
''' The jobs of a machine's week as the data view runs them: the same Database and EvneTia calls, in the order UscMain and
''' DataViewModel make them (DataViewModel holds a Window and does not load under Mono).
''' </summary>
<Collection("Database")>
Public Class WeekViewTests
    Inherits ProjectTests

    Private Shared ReadOnly Day As New Date(2024, 5, 14)
    Private Shared ReadOnly Machine As New LogMachine("11", "Grader 1")
    Private Const PAUSE As String = "VALVOBEX_PAUSE_AUTO"

    ''' <summary>
    ''' Imports one day of work type "Work" from 8:00 UTC, made of runs of rows (minutes, shake string or Nothing for no rows, description).
    ''' </summary>
    Private Async Function ImportDayAsync(ParamArray runs As (Minutes As Integer, Shake As String, Description As String)()) As Task
        Dim rows As New List(Of TestLogFiles.ShakeRow)
        Dim start = Day.AddHours(8)
        For Each run In runs
            If run.Shake IsNot Nothing Then rows.AddRange(TestLogFiles.Run(Machine.Name, Machine.ID, start, run.Minutes, "Work", shakeString:=run.Shake, workDescription:=run.Description))
            start = start.AddMinutes(run.Minutes)
        Next
        Dim filePath = TestLogFiles.WriteGsflogdb(Path.Combine(_folder, $"{Day:yyyy_MM_dd}_{Machine.Name}_{Machine.ID}.gsflogdb"), rows)
        Await Database.ImportLogData(ValvobexLogParser.ParseLogDBFile(filePath, TimeZoneInfo.Utc, New List(Of DbMachine)).Single, True)
    End Function

    Private Shared Function Describe(events As IEnumerable(Of ValvobexLogEvent)) As String()
        Return events.Select(Function(e) $"{e.TimeStamp:HH:mm} {e.EventType} {Math.Round(e.EventIntervalAsDecimalHours * 60)} {e.Comment}".TrimEnd).ToArray
    End Function

    <Fact>
    Public Async Function OpenWeek_TheTreeFindsTheWeekAndTheDayItsEvents() As Task
        Await ImportDayAsync((60, "1:10", Nothing))

        ' UscMain.Refresh: the machine's dates give its weeks.
        Dim week = (Await Database.QueryDates((Await Database.QueryLogMachines).Single)).Select(Function(d) LogWeek.FromDate(d, DayOfWeek.Sunday, 0)).Distinct.Single

        ' DataViewModel.Refresh: only the day with statistics gets a day; its event's distance sums the lines inside it.
        Assert.Equal({Day}, week.Days.Where(Function(d) Database.QueryStatistics(Machine, d).Result IsNot Nothing))
        Dim lines = Await Database.QueryValvobexLogLinesAsync(Machine, Day)
        Dim e = Database.QueryValvobexLogEvents(Machine, Day).Single
        Dim eventViewModel As New ValvobexLogDatabaseEventViewModel(e, ValvobexLogStatistics.ComputeTotalDistance(lines.Where(Function(l) e.TimeStamp < l.TimeStamp AndAlso l.TimeStamp < e.TimeStamp.AddHours(e.EventIntervalAsDecimalHours))), False)
        Assert.InRange(eventViewModel.Distance, 3000, 4000)
        Assert.Equal(ValvobexLogEventViewModel.ApprobationValues.Undefined, eventViewModel.Approbation)
    End Function

    <Fact>
    Public Async Function PaidUnpaidExcluded_SavedAsTheDataViewSavesThem() As Task
        Await ImportDayAsync((60, "1:10", Nothing))
        Dim stored = Function() New ValvobexLogDatabaseEventViewModel(Database.QueryValvobexLogEvents(Machine, Day).Single, 0, False)

        ' SetEventsExcluded, then SetEventsApprobation (which includes the event again): the day keeps its events, the events are saved.
        For Each edit In New Action(Of ValvobexLogDatabaseEventViewModel)() {Sub(v) v.ValvobexLogEvent.IsExcluded = True,
                          Sub(v)
                              v.ValvobexLogEvent.IsExcluded = False
                              v.IsApproved = False
                          End Sub}
            Dim eventViewModel = stored()
            edit(eventViewModel)
            Dim stats = Await Database.QueryStatistics(Machine, eventViewModel.Date)
            stats.KeepEvents = True
            Await Database.UpdateStatistics({stats}.ToList)
            Await Database.UpdateEvents({eventViewModel.ValvobexLogEvent}.ToList)
            Assert.Equal(eventViewModel.Approbation, stored().Approbation)
        Next
        Assert.Equal(ValvobexLogEventViewModel.ApprobationValues.Unpaid, stored().Approbation)
    End Function

    <Fact>
    Public Async Function SplitEvent_DividesTheTimedCommentsAtTheSplitTime() As Task
        Await ImportDayAsync((60, "1:10", "Loading"), (60, "1:10", "Unloading"))
        Dim first = Database.QueryValvobexLogEvents(Machine, Day).Single
        Dim endTime = first.TimeStamp.AddHours(first.EventIntervalAsDecimalHours)
        Dim splitTime = Day.AddHours(9)

        ' DataViewModel.SplitEvent: comments before the split stay, the others go to the new second half.
        Dim comments = first.GetCommentsByTime
        Dim newEvent As New ValvobexLogEvent(first.MachineName, first.MachineID, splitTime, "Culvert", "", first.Worksite, first.Operator, first.Client, (endTime - splitTime).TotalHours,
                                             first.IsApproved, String.Join(", ", comments.Where(Function(c) c.DecimalHour >= splitTime.ToDecimalHours).Select(Function(c) c.Comment)), first.IsExcluded, first.Metadata)
        first.Comment = String.Join(", ", comments.Where(Function(c) c.DecimalHour < splitTime.ToDecimalHours).Select(Function(c) c.Comment))
        first.EventIntervalAsDecimalHours = (splitTime - first.TimeStamp).TotalHours
        Await Database.UpdateEvents({first, newEvent}.ToList)

        Assert.Equal({"08:00 Work 60 08:00->Loading", "09:00 Culvert 59 09:00->Unloading"}, Describe(Database.QueryValvobexLogEvents(Machine, Day)))
    End Function

    <Fact>
    Public Async Function AutoSplit_PausesBecomeEventsToBeDeterminedAndShortDipsMergeAway() As Task
        ' Work, a 20-minute stop, work with a 1-minute dip, work; a pause event lasts from its first line to its last.
        Await ImportDayAsync((60, "1:10", Nothing), (20, "0:10", Nothing), (20, "1:10", Nothing), (1, "0:10", Nothing), (49, "1:10", Nothing))

        ' DataViewModel.AutoSplitInterval over the whole day, pauses under 10 % vibration, at least 0.1 h, paid/unpaid not set.
        Dim start = Day, [end] = Day.AddHours(24).AddMilliseconds(-1)
        Dim lines = Await Database.QueryValvobexLogLinesAsync(Machine, start, [end])
        Dim stat = Await Database.QueryStatistics(Machine, start.Date)
        lines = lines.Where(Function(l) l.TimeStamp >= stat.CalculatedStartTime.Value AndAlso l.TimeStamp <= stat.CalculatedEndTime.Value).ToList
        lines = ValvobexLogStatistics.FillGapsWithNoData(lines, stat.CalculatedStartTime.Value, stat.CalculatedEndTime.Value).ToList
        For Each line In lines.Where(Function(l) l.ShakePercent < 10)
            line.FinalWorkType = PAUSE
        Next
        ValvobexLogParser.MergeSmallGroups(lines, Function(s) s = PAUSE, 0.05)
        ValvobexLogParser.MergeSmallGroups(lines, Function(s) s <> PAUSE, 0.05)
        ValvobexLogParser.MergeSmallGroups(lines, Function(s) s = PAUSE, 0.1)
        Dim dayEvents = Database.QueryValvobexLogEvents(Machine, start.Date).ToList
        Dim pauseGroups = lines.GroupWhile(Function(l1, l2) l1.FinalWorkType = l2.FinalWorkType AndAlso l1.WorkSite = l2.WorkSite AndAlso l1.Operator = l2.Operator).Where(Function(g) g.First.FinalWorkType = PAUSE)
        For Each frame In pauseGroups.Where(Function(g) g.Any(Function(l) dayEvents.Any(Function(e) If(e.IsApproved, True) AndAlso e.IsLineInEvent(l)))).Select(Function(g) ValvobexLogStatistics.ComputeEvents(g.ToList, Nothing, Nothing).First).ToList
            If ValvobexLogEvent.FindEventWithSimilarTimeSlot(dayEvents, frame) Is Nothing Then
                frame.EventType = "To be determined"
                dayEvents = ValvobexLogEvent.InsertEvent(dayEvents, frame)
            End If
        Next
        Await Database.SetDayEvents(dayEvents)

        Assert.Equal({"08:00 Work 60", "09:00 To be determined 20", "09:19 Work 70"}, Describe(Database.QueryValvobexLogEvents(Machine, Day)))
    End Function

    <Fact>
    Public Sub InsertEvent_CutsTheEventsItOverlapsAndTheirTimedComments()
        Dim existing As New ValvobexLogEvent(Machine.Name, Machine.ID, Day.AddHours(8), "Work", "", "A", "Op1", Nothing, 4, True, "08:30->a, 11:00->b", False, Nothing)
        Dim NewPause = Function(startHour As Double, hours As Double) New ValvobexLogEvent(Machine.Name, Machine.ID, Day.AddHours(startHour), "Pause", "", "A", "Op1", Nothing, hours, False, Nothing, False, Nothing)

        ' Inside: three pieces. Over the start: the rest after it. Over the end: the part before it, the later comment moving to the pause.
        Assert.Equal({"08:00 Work 60 08:30->a", "09:00 Pause 60", "10:00 Work 120 11:00->b"}, Describe(ValvobexLogEvent.InsertEvent({existing}, NewPause(9, 1))))
        Assert.Equal({"07:00 Pause 120 08:30->a", "09:00 Work 180 11:00->b"}, Describe(ValvobexLogEvent.InsertEvent({existing}, NewPause(7, 2))))
        Assert.Equal({"08:00 Work 120 08:30->a", "10:00 Pause 180 11:00->b"}, Describe(ValvobexLogEvent.InsertEvent({existing}, NewPause(10, 3))))
        ' Covered whole: replaced. A pause within five minutes of an event's start and length is that event.
        Assert.Equal({"07:00 Pause 360"}, Describe(ValvobexLogEvent.InsertEvent({existing}, NewPause(7, 6))))
        Assert.Same(existing, ValvobexLogEvent.FindEventWithSimilarTimeSlot({NewPause(7, 1), existing}, NewPause(8.05, 3.99)))
        Assert.Null(ValvobexLogEvent.FindEventWithSimilarTimeSlot({existing}, NewPause(8, 3.5)))
    End Sub

    <Fact>
    Public Async Function EventStatistics_NoDataTimeIsTheSpanLessTheLoggedLines() As Task
        ' Work 8:00-9:00, nothing for 30 minutes, work 9:30-10:00.
        Await ImportDayAsync((60, "1:10", Nothing), (30, Nothing, Nothing), (30, "1:10", Nothing))

        ' WndValvobexLogEventStatistics from 8:00 to 10:00: the gap is filled with no-data lines, and the no-data time is what 12 s a line leaves.
        Dim startTime = Day.AddHours(8), endTime = Day.AddHours(10)
        Dim lines = ValvobexLogStatistics.FillGapsWithNoData(Await Database.QueryValvobexLogLinesAsync(Machine, startTime, endTime), startTime, endTime).ToList
        Dim noDataLines = lines.Where(Function(l) l.FinalWorkType = ValvobexLogStatistics.NO_DATA_WORK_TYPE).ToList
        Assert.InRange(noDataLines.Count, 14, 15)
        Assert.True(noDataLines.All(Function(l) l.TimeStamp > Day.AddHours(9) AndAlso l.TimeStamp < Day.AddHours(9.5)))
        Dim hoursData = (endTime - startTime).TotalHours - (Await Database.QueryValvobexLogLineCountAsync(Machine, startTime, endTime)) * 12 / 3600
        Assert.Equal(0.5, hoursData, 2)
    End Function

End Class
