Imports System.IO
Imports EvneTia
Imports Xunit

Public Class ParserTests

    ''' <summary>
    ''' 13 May 2024, a Monday, as the week test's Monday start also shows. It is the local day the
    ''' parser should report.
    ''' </summary>
    Private Shared ReadOnly Day1 As New Date(2024, 5, 13)

    ''' <summary>
    ''' Day 1 (local, UTC-5): Culvert 08:00-10:00, a pause 10:00-10:30, Road 10:30-12:00, no data 12:00-12:30,
    ''' Road 12:30-14:00, one late line at 20:00 (01:00 UTC the next day). Day 2: Ditch 07:00-07:30. Three rows lack
    ''' the machine ID, the machine name or the time stamp.
    ''' </summary>
    Private Shared Function MakeTwoDayLog(folder As String) As String
        ' The log time zone is UTC−5, so local midnight of Day1 is 05:00 UTC, and utc.AddHours(h)
        ' is local hour h.
        Dim utc = Day1.AddHours(5)
        Dim rows As New List(Of TestLogFiles.ShakeRow)
        ' 120 minutes at a row every 12 s gives 600 lines, from local 08:00 to 10:00.
        rows.AddRange(TestLogFiles.Run("Grader 12", "G12", utc.AddHours(8), 120, "Culvert", workDescription:="Loading"))
        ' The 30-minute pause gives 150 lines, starting at index 600 of the day.
        rows.AddRange(TestLogFiles.Run("Grader 12", "G12", utc.AddHours(10), 30, "VALVOBEX_PAUSE", shakeString:="0:10"))
        rows.AddRange(TestLogFiles.Run("Grader 12", "G12", utc.AddHours(10.5), 90, "Road"))
        ' Starting at 12:30 instead of 12:00 leaves the half-hour gap that becomes the no-data
        ' event.
        rows.AddRange(TestLogFiles.Run("Grader 12", "G12", utc.AddHours(12.5), 90, "Road"))
        ' Only the run's first row is kept: one line at local 20:00, which is 01:00 UTC on the
        ' next day.
        rows.AddRange(TestLogFiles.Run("Grader 12", "G12", utc.AddHours(20), 1, "Road").Take(1))
        rows.AddRange(TestLogFiles.Run("Grader 12", "G12", utc.AddDays(1).AddHours(7), 30, "Ditch"))
        ' Each of these three rows lacks exactly one of name, ID or time stamp. All are dropped,
        ' so none counts toward the day.
        rows.Add(New TestLogFiles.ShakeRow With {.MachineName = "Grader 12", .TimeStampUtc = utc.AddHours(9), .ShakeString = "1:1"})
        rows.Add(New TestLogFiles.ShakeRow With {.MachineID = "G12", .TimeStampUtc = utc.AddHours(9), .ShakeString = "1:1"})
        rows.Add(New TestLogFiles.ShakeRow With {.MachineID = "G12", .MachineName = "Grader 12", .ShakeString = "1:1"})
        ' The file's comment, including an accented character, becomes the Statistics comment of
        ' every day in the file.
        Return TestLogFiles.WriteGsflogdb(Path.Combine(folder, "2024_05_13_Grader 12_G12.gsflogdb"), rows, "Bonne journée")
    End Function

    <Fact>
    Public Sub ParseLogDBFile_GivesLinesEventsAndStatisticsPerLocalDay()
        Dim file = MakeTwoDayLog(TestLogFiles.NewTempFolder())

        ' An empty machine list, so the machine is not treated as running 24 hours.
        Dim results = ValvobexLogParser.ParseLogDBFile(file, TestLogFiles.TimeZone, New List(Of DbMachine))

        ' One result per local day, in date order.
        Assert.Equal({Day1, Day1.AddDays(1)}, results.Select(Function(r) r.Statistics.Date))
        Dim day = results(0)
        ' The rows without machine ID, name or time stamp are left out; the 20:00 line is on the local day.
        Assert.Equal(600 + 150 + 450 + 450 + 1, day.Lines.Count)
        Assert.Equal(Day1.AddHours(20), day.Lines.Last.TimeStamp)
        Dim first = day.Lines.First
        ' The first line's values come from the row defaults that TestLogFiles.Run writes.
        Assert.Equal(100, first.ShakePercent)
        Assert.Equal(85, first.BatteryLevel)
        Assert.False(first.IsPluggedIn)
        ' A pause row takes the machine type as its work type.
        Assert.Equal("Grader", day.Lines(600).FinalWorkType)
        Assert.Equal(0, day.Lines(600).ShakePercent)

        ' The day ends at 14:00 even though a line exists at 20:00, so that lone late line does
        ' not stretch the computed end.
        Assert.Equal(8.0, day.Statistics.CalculatedStartTimeAsDecimalHours.Value, 1)
        Assert.Equal(14.0, day.Statistics.CalculatedEndTimeAsDecimalHours.Value, 1)
        Assert.Equal("Bonne journée", day.Statistics.Comment)
        ' The two Road runs stay separate events around the no-data gap, and the single 20:00 line
        ' adds no event.
        Assert.Equal({"Culvert", "Grader", "Road", ValvobexLogStatistics.NO_DATA_WORK_TYPE, "Road"}, day.Events.Select(Function(e) e.EventType))
        Dim culvert = day.Events.First
        Assert.Equal(2.0, culvert.EventIntervalAsDecimalHours, 1)
        ' The work description is recorded in the event comment, prefixed with its local start
        ' time.
        Assert.Equal("08:00->Loading", culvert.Comment)
        ' The no-data event covers the 12:00–12:30 gap.
        Assert.Equal(0.5, day.Events(3).EventIntervalAsDecimalHours, 1)

        Assert.Equal({"Ditch"}, results(1).Events.Select(Function(e) e.EventType))
        Assert.Equal("Bonne journée", results(1).Statistics.Comment)
    End Sub

    <Fact>
    Public Sub ParseLogDBFile_ForA24HourMachineSpansTheWholeDay()
        Dim file = MakeTwoDayLog(TestLogFiles.NewTempFolder())
        ' The same log, but the machine is marked as running 24 hours.
        Dim machines As New List(Of DbMachine) From {New DbMachine("Grader 12", "Grader", 40, True)}

        Dim statistics = ValvobexLogParser.ParseLogDBFile(file, TestLogFiles.TimeZone, machines)(0).Statistics

        ' For a 24-hour machine the day spans 0.0 to 23.99, whatever the logged times.
        Assert.Equal(0.0, statistics.CalculatedStartTimeAsDecimalHours)
        Assert.Equal(23.99, statistics.CalculatedEndTimeAsDecimalHours)
    End Sub

    <Fact>
    Public Sub ParseLogDBFile_ErrorPaths()
        Dim folder = TestLogFiles.NewTempFolder()
        ' Only rows without a time stamp: no lines, so no result.
        Dim noTimes = TestLogFiles.WriteGsflogdb(Path.Combine(folder, "a.gsflogdb"),
                                                 {New TestLogFiles.ShakeRow With {.MachineID = "G12", .MachineName = "Grader 12", .ShakeString = "1:1"}})
        ' With no usable line the parser gives Nothing, not an empty list.
        Assert.Null(ValvobexLogParser.ParseLogDBFile(noTimes, TestLogFiles.TimeZone, New List(Of DbMachine)))
        ' That file was written without a comment.
        Assert.Null(ValvobexLogDBParser.GetCommentIfExists(noTimes))

        ' A row without a shake string is read without shakes; one with the time of the row before adds no speed.
        Dim rows = TestLogFiles.Run("Grader 12", "G12", Day1.AddHours(13), 1, "Road")
        rows(0).ShakeString = Nothing
        rows(1).TimeStampUtc = rows(0).TimeStampUtc
        Dim lines = ValvobexLogParser.ParseLogDBFile(TestLogFiles.WriteGsflogdb(Path.Combine(folder, "c.gsflogdb"), rows), TestLogFiles.TimeZone, New List(Of DbMachine)).Single.Lines
        ' Sorted, the row without a shake string reads as 0 %, and the other four read as 100 %.
        Assert.Equal({0, 100, 100, 100, 100}, lines.Select(Function(l) l.ShakePercent).OrderBy(Function(p) p))
        Assert.Equal(0.0, ValvobexLogStatistics.ComputeAverageSpeed(lines))

        ' A waypoint file given a log extension lacks the rows the log parser reads, so parsing
        ' throws.
        Dim noShakes = TestLogFiles.WriteWaypoints(Path.Combine(folder, "b.gsflogdb"), {})
        Assert.ThrowsAny(Of Exception)(Sub() ValvobexLogParser.ParseLogDBFile(noShakes, TestLogFiles.TimeZone, New List(Of DbMachine)))
    End Sub

    <Fact>
    Public Sub ParseValvobexLogWaypointFile_ReadsTheWaypointLayerInLocalTime()
        Dim file = TestLogFiles.WriteWaypoints(Path.Combine(TestLogFiles.NewTempFolder(), "2024_05_13_Grader 12_G12_waypoint.geogsf"),
                                               {("G12", "Grader 12", Day1.AddHours(15), -71.25, 46.81, "Culvert 3", "#FF0000"),
                                                ("G12", "Grader 12", Day1.AddHours(16), -71.26, 46.82, "Bridge", "#00FF00")})

        Dim waypoints = ValvobexLogWaypointParser.ParseValvobexLogWaypointFile(file, TestLogFiles.TimeZone)

        Assert.Equal(2, waypoints.Count)
        ' The waypoint was stamped 15:00 UTC, which reads back as local 10:00 at UTC−5.
        Assert.Equal(Day1.AddHours(10), waypoints(0).TimeStamp)
        Assert.Equal(-71.25, waypoints(0).XCoord)
        Assert.Equal(46.81, waypoints(0).YCoord)
        Assert.Equal("Culvert 3", waypoints(0).Label)
        Assert.Equal("#00FF00", waypoints(1).Color)
    End Sub

    <Fact>
    Public Sub FromFileName_ReadsDateAndMachineOrGivesNothing()
        Dim log = ValvobexLogFileInfo.FromFileName("2024_05_13_Grader 12_G12.gsflogdb")
        ' The date, machine name and machine ID all come from the file name.
        Assert.Equal(Day1, log.Date)
        Assert.Equal("Grader 12", log.Machine.Name)
        Assert.Equal("G12", log.Machine.ID)

        ' The _waypoint suffix is not taken as part of the machine ID.
        Dim waypoints = ValvobexLogFileInfo.FromFileName("2024_05_13_Grader 12_G12_waypoint.geogsf")
        Assert.Equal(Day1, waypoints.Date)
        Assert.Equal("G12", waypoints.Machine.ID)

        Assert.Equal("G12", ValvobexLogFileInfo.FromFileName("2024_05_13_Grader 12_G12.logpkg").Machine.ID)

        ' A name without a date gives Nothing, and so does an impossible date such as month 13.
        Assert.Null(ValvobexLogFileInfo.FromFileName("notes.txt"))
        Assert.Null(ValvobexLogFileInfo.FromFileName("2024_13_40_Grader_G12.gsflogdb"))
    End Sub

    <Fact>
    Public Sub LogWeek_FollowsTheFirstDayOfWeekAndTheAdjustment()
        ' With Sunday starts, Wednesday 15 May falls in the week of Sunday 12 to Saturday 18. The
        ' first full such week of 2024 starts 7 January, and 126 days later gives week 1 + 18 =
        ' 19.
        Dim week = LogWeek.FromDate(New Date(2024, 5, 15), DayOfWeek.Sunday, 0)
        Assert.Equal(New Date(2024, 5, 12), week.Start)
        Assert.Equal(New Date(2024, 5, 18), week.End)
        Assert.Equal(19, week.WeekNumber)
        Assert.Equal(7, week.Days.Count)
        Assert.Equal("Year 2024-05-12 Week 19", week.Label)

        ' The adjustment leaves the week's dates unchanged and subtracts from its number: 19 − 1 =
        ' 18.
        Dim adjusted = LogWeek.FromDate(New Date(2024, 5, 15), DayOfWeek.Sunday, 1)
        Assert.Equal(New Date(2024, 5, 12), adjusted.Start)
        Assert.Equal(18, adjusted.WeekNumber)

        ' Before the first full week, a date belongs to the last week of the year before.
        Dim yearEnd = LogWeek.FromDate(New Date(2024, 1, 2), DayOfWeek.Sunday, 0)
        ' In 2023 the first Sunday-started week begins 1 January. Sunday 31 December is 364 days
        ' later, which makes it week 53.
        Assert.Equal((2023, 53), (yearEnd.Year, yearEnd.WeekNumber))
        Assert.Equal(New Date(2023, 12, 31), yearEnd.Start)
        ' FromYearWeek gives back the same week that FromDate found.
        Assert.Equal(yearEnd, LogWeek.FromYearWeek(2023, 53, DayOfWeek.Sunday, 0))

        Dim monday = LogWeek.FromDate(New Date(2024, 5, 15), DayOfWeek.Monday, 0)
        ' With Monday starts, 15 May falls in the week that begins Monday 13 May.
        Assert.Equal(New Date(2024, 5, 13), monday.Start)
    End Sub

End Class
