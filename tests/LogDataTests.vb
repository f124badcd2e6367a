Imports System.Data.SQLite
Imports System.IO
Imports EvneTia
Imports EvneTia.SQLite
Imports Xunit

''' <summary>
''' The machines' log data in Database, fed with logs that EvneTia's parsers read from files made here.
''' </summary>
<Collection("Database")>
Public Class LogDataTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "LogDataTests_" & Guid.NewGuid.ToString("N"))
    Private Shared ReadOnly Day1 As New Date(2024, 5, 14)
    Private Shared ReadOnly Day2 As New Date(2024, 5, 15)
    Private Shared ReadOnly M1 As New LogMachine("11", "Grader 1")
    Private Shared ReadOnly M2 As New LogMachine("22", "Truck 2")

    Public Sub New()
        Directory.CreateDirectory(_folder)
        Database.DatabasePath = Path.Combine(_folder, "config.smfdata")
        Database.CreateNewDatabase(Database.DatabasePath, New List(Of String))
        Database.MachinesDatabasePath = _folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        Directory.Delete(_folder, True)
    End Sub

#Region "Log files"
    ''' <summary>
    ''' A .gsflogdb: a row every 12 s from 8:00 to 11:00 UTC, Op1 at site A until 9:30 then Op2 at site B; the last 50 rows have no position.
    ''' </summary>
    Private Function MakeLogFile(machine As LogMachine, day As Date) As String
        Dim filePath = Path.Combine(_folder, $"{day:yyyy_MM_dd}_{machine.Name}_{machine.ID}.gsflogdb")
        File.Delete(filePath)
        Dim rows = TestLogFiles.Run(machine.Name, machine.ID, day.AddHours(8), 90, "Work", workSite:="A").
            Concat(TestLogFiles.Run(machine.Name, machine.ID, day.AddHours(9.5), 90, "Work", workSite:="B", [operator]:="Op2")).ToList
        For Each row In rows.Skip(850)
            row.Longitude = Nothing
        Next
        Return TestLogFiles.WriteGsflogdb(filePath, rows)
    End Function

    Private Function ParseDay(machine As LogMachine, day As Date) As ValvobexLogParser.ParseResult
        Return ValvobexLogParser.ParseLogDBFile(MakeLogFile(machine, day), TimeZoneInfo.Utc, New List(Of DbMachine)).Single
    End Function

    Private Async Function ImportDayAsync(machine As LogMachine, day As Date) As Task(Of ValvobexLogParser.ParseResult)
        Dim result = ParseDay(machine, day)
        Await Database.ImportLogData(result, True)
        Return result
    End Function
#End Region

    <Fact>
    Public Async Function ImportedDays_ReadBackPerMachine() As Task
        Dim parsed = Await ImportDayAsync(M1, Day1)
        Await ImportDayAsync(M1, Day2)
        Await ImportDayAsync(M2, Day1)
        Await Database.ImportWaypoints(ValvobexLogWaypointParser.ParseValvobexLogWaypointFile(
            TestLogFiles.WriteWaypoints(Path.Combine(_folder, "waypoint.geogsf"), {(M1.ID, M1.Name, Day1.AddHours(9), -71.2, 46.8, "Culvert 3", "red")}), TimeZoneInfo.Utc))

        Assert.Equal({"11 Grader 1", "22 Truck 2"}, (Await Database.QueryLogMachines).Select(Function(m) $"{m.ID} {m.Name}").OrderBy(Function(s) s))
        Assert.Equal({Day1, Day2}, Await Database.QueryDates(M1))

        Dim lines = Database.QueryValvobexLogLines(M1, Day1).ToList
        Assert.Equal(900, lines.Count)
        Assert.Equal(parsed.Lines.Select(Function(l) $"{l} {l.XCoord} {l.Operator} {l.BatteryLevel}"), lines.Select(Function(l) $"{l} {l.XCoord} {l.Operator} {l.BatteryLevel}"))
        Assert.Equal(DateTimeKind.Utc, lines.First.TimeStampUTC.Kind)
        Assert.Equal(Day1.AddHours(8), lines.First.TimeStampUTC)
        Assert.Equal(900, (Await Database.QueryValvobexLogLinesAsync(M1, Day1)).Count)
        ' Both ends of a time range are included: 8:00 to 9:00 holds 301 lines.
        Assert.Equal(301, (Await Database.QueryValvobexLogLinesAsync(M1, Day1.AddHours(8), Day1.AddHours(9))).Count)
        Assert.Equal(301, Await Database.QueryValvobexLogLineCountAsync(M1, Day1.AddHours(8), Day1.AddHours(9)))
        Assert.Equal(1700, Database.QueryValvobexLogLineWithGeometryCount(M1, Day1, Day2))
        Assert.Equal(850, Database.QueryValvobexLogLinesWithGeometry(M1, Day1, Day1).Count)

        Assert.Equal(parsed.Events.Select(Function(e) $"{e} {e.Operator} {e.Worksite}"), Database.QueryValvobexLogEvents(M1, Day1).Select(Function(e) $"{e} {e.Operator} {e.Worksite}"))
        Assert.Equal(2 * parsed.Events.Count, Database.QueryValvobexLogEvents(M1).Count)
        Assert.Empty(Database.QueryValvobexLogEvents(M2, Day2))
        Assert.Equal({"Op1", "Op2"}, Await Database.QueryValvobexLogEventOperators(M1))
        Assert.Equal({"A", "B"}, Await Database.QueryValvobexLogEventWorksites(M1))
        Assert.Equal({"Work"}, Await Database.QueryValvobexLogEventTypes(M1))

        Assert.Equal(parsed.Statistics.CalculatedStartTimeAsDecimalHours, (Await Database.QueryStatistics(M1, Day1)).CalculatedStartTimeAsDecimalHours)
        Assert.Null(Await Database.QueryStatistics(M1, Day1.AddDays(5)))

        Dim waypoint = Database.QueryValvobexLogWaypoints(M1, Day1).Single
        Assert.Equal({"Culvert 3", "red", "11"}, {waypoint.Label, waypoint.Color, waypoint.MachineID})
        Assert.Equal(Day1.AddHours(9), waypoint.TimeStamp)
        Assert.Empty(Database.QueryValvobexLogWaypoints(M2, Day1))
    End Function

    <Fact>
    Public Async Function Reimport_KeepsEditedEventsAndUserStatisticsOnlyWhenAsked() As Task
        Dim parsed = Await ImportDayAsync(M1, Day1)
        Dim edited = Database.QueryValvobexLogEvents(M1, Day1).First
        edited.Comment = "edited"
        Await Database.UpdateEvents({edited}.ToList)
        Dim stats = Await Database.QueryStatistics(M1, Day1)
        stats.KeepEvents = True
        stats.AdditionalTime = 1.5
        Await Database.UpdateStatistics({stats}.ToList)

        ' A new import of the day replaces its lines but keeps the edited events and what the user entered.
        Await Database.ImportLogData(ParseDay(M1, Day1), True)
        Assert.Equal(900, Database.QueryValvobexLogLines(M1, Day1).Count)
        Assert.Equal("edited", Database.QueryValvobexLogEvents(M1, Day1).First.Comment)
        stats = Await Database.QueryStatistics(M1, Day1)
        Assert.True(stats.KeepEvents)
        Assert.Equal(1.5, stats.AdditionalTime)

        ' As ResetDay does it: KeepEvents cleared, the stored lines parsed again and imported as they are.
        stats.KeepEvents = False
        Await Database.UpdateStatistics({stats}.ToList)
        Await Database.ImportLogData(ValvobexLogParser.ParseLogLines(Await Database.QueryValvobexLogLinesAsync(M1, Day1), Nothing), False)
        Assert.Equal(parsed.Events.Select(Function(e) $"{e} {e.Comment}"), Database.QueryValvobexLogEvents(M1, Day1).Select(Function(e) $"{e} {e.Comment}"))
        Assert.Null((Await Database.QueryStatistics(M1, Day1)).AdditionalTime)
    End Function

    <Fact>
    Public Async Function Events_EditSplitMergeAndSetDay() As Task
        Await ImportDayAsync(M1, Day1)
        Await ImportDayAsync(M1, Day2)
        Dim first = Database.QueryValvobexLogEvents(M1, Day1).First
        Dim dayCount = Database.QueryValvobexLogEvents(M1, Day1).Count

        ' Split: the first half is shortened, the new half is inserted.
        Dim newHalf As New ValvobexLogEvent(first.MachineName, first.MachineID, first.TimeStamp.AddHours(0.5), "Culvert", "", first.Worksite, first.Operator, "Client 1",
                                            first.EventIntervalAsDecimalHours - 0.5, True, "second half", False, New Dictionary(Of String, Object) From {{"Load", "gravel"}})
        first.EventIntervalAsDecimalHours = 0.5
        Await Database.UpdateEvents({first, newHalf}.ToList)
        Dim events = Database.QueryValvobexLogEvents(M1, Day1).ToList
        Assert.Equal(dayCount + 1, events.Count)
        Assert.Equal(0.5, events(0).EventIntervalAsDecimalHours)
        Assert.Equal({"Culvert", "Client 1", "True", "second half", "gravel"}, {events(1).EventType, events(1).Client, CStr(events(1).IsApproved), events(1).Comment, CStr(events(1).Metadata("Load"))})
        Assert.Equal({"Client 1"}, Await Database.QueryValvobexLogEventClients(M1))

        ' Merge: the first event takes the second's time, the second is deleted.
        events(0).EventIntervalAsDecimalHours += events(1).EventIntervalAsDecimalHours
        Await Database.UpdateEvents({events(0)}.ToList, {events(1)}.ToList)
        Assert.Equal({events(0).ToString}.Concat(events.Skip(2).Select(Function(e) e.ToString)), Database.QueryValvobexLogEvents(M1, Day1).Select(Function(e) e.ToString))

        ' A day's events replaced as a whole; the other day is untouched.
        Dim day2Count = Database.QueryValvobexLogEvents(M1, Day2).Count
        Dim onlyEvent As New ValvobexLogEvent(M1.Name, M1.ID, Day1.AddHours(12), "Road", "", "A", "Op1", Nothing, 1, Nothing, Nothing, False, Nothing)
        Await Database.SetDayEvents({onlyEvent}.ToList)
        Assert.Equal({onlyEvent.ToString}, Database.QueryValvobexLogEvents(M1, Day1).Select(Function(e) e.ToString))
        Assert.Equal(day2Count, Database.QueryValvobexLogEvents(M1, Day2).Count)
    End Function

    <Fact>
    Public Async Function Adjustments_AddedGetIDs_UpdatedAndDeleted() As Task
        Dim adjustments = {New ValvobexLogEventAdjustment(-1, M1.ID, M1.Name, Day1, 1.5, "Adjustment", Nothing, Nothing, Nothing, "rain", New Dictionary(Of String, Object) From {{"Paid", True}}),
                           New ValvobexLogEventAdjustment(-1, M1.ID, M1.Name, Day1, 0.25, "Adjustment", "A", "Op1", Nothing, Nothing, Nothing)}.ToList
        Await Database.AddEventAdjustments(adjustments)
        Assert.True(adjustments.All(Function(a) a.ID > 0))
        Assert.NotEqual(adjustments(0).ID, adjustments(1).ID)
        Dim stored = Database.QueryValvobexLogEventAdjustments(M1, Day1).ToList
        Assert.Equal(adjustments.Select(Function(a) $"{a.ID} {a}"), stored.Select(Function(a) $"{a.ID} {a}"))
        Assert.Equal({"rain", "True"}, {stored(0).Comment, CStr(stored(0).Metadata("Paid"))})

        stored(0).EventIntervalAsDecimalHours = 2.5
        Await Database.UpdateEventAdjustments({stored(0)}.ToList)
        Await Database.DeleteEventAdjustments({stored(1)}.ToList)
        Assert.Equal({2.5}, Database.QueryValvobexLogEventAdjustments(M1, Day1).Select(Function(a) a.EventIntervalAsDecimalHours))
        Assert.Empty(Database.QueryValvobexLogEventAdjustments(M1, Day2))
    End Function

    <Fact>
    Public Async Function StatisticsAndWeeks_UpdatedAndRead() As Task
        Await Database.UpdateStatistics({New ValvobexLogStatistics(M1.ID, M1.Name, Day2, 7.5, 16, 0.5, "travel", "day comment", "Boss", True)}.ToList)
        Dim stats = Await Database.QueryStatistics(M1, Day2)
        Assert.Equal({"7.5", "16", "0.5", "travel", "day comment", "Boss", "True"},
                     {CStr(stats.CalculatedStartTimeAsDecimalHours), CStr(stats.CalculatedEndTimeAsDecimalHours), CStr(stats.AdditionalTime), stats.AdditionalTimeComment, stats.Comment, stats.ApprovedBy, CStr(stats.KeepEvents)})

        Database.UpdateDbWeek(New DbWeek(M1, 2024, 20, False, DbWeekApprobation.ApprovalPending, Nothing, "first"))
        Database.UpdateDbWeek(New DbWeek(M1, 2024, 20, True, DbWeekApprobation.Approved, "Boss", "second"))
        Database.UpdateDbWeek(New DbWeek(M2, 2024, 20, False, DbWeekApprobation.NotApproved, Nothing, Nothing))
        Dim week = Await Database.QueryDbWeek(M1, 2024, 20)
        Assert.Equal({"11", "Grader 1", "True", "Approved", "Boss", "second"}, {week.Machine.ID, week.Machine.Name, CStr(week.IsArchived), week.Approbation.ToString, week.ApprovedBy, week.Comment})
        Assert.Null(Await Database.QueryDbWeek(M1, 2024, 21))
        Assert.Equal({"Grader 1 20", "Truck 2 20"}, Database.QueryDbWeeks.Select(Function(w) $"{w.Machine.Name} {w.WeekNumber}").OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Async Function DbMachines_RoundTripThroughTheDataTable() As Task
        Await Database.Contractors.Add(New Contractor(1, "Forest Co", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Dim contractor = (Await Database.Contractors.Query).Single

        ' As WndMachines edits it: an extra ID column, a new row.
        Dim table = Await Database.QueryDbMachinesAsDataTable()
        table.Columns.Add("ID", GetType(String))
        Dim row = table.NewRow
        row("Name") = "Grader 1"
        row("Type") = "Grader"
        row("WeeklyHours") = 40.0
        row("24Hour") = True
        row("ContractorID") = contractor.ID
        row("Hidden") = False
        row("ID") = "11"
        table.Rows.Add(row)
        table.AcceptChanges()
        Await Database.UpdateDbMachines(table)

        Dim machine = (Await Database.QueryDbMachines).Single
        Assert.Equal({"Grader 1", "Grader", "40", "True", "Forest Co"}, {machine.Name, machine.Type, CStr(machine.WeeklyHours), CStr(machine.Is24Hour), machine.Contractor.Name})
        Assert.Null(machine.Supervisor)
        Dim reread = (Await Database.QueryDbMachinesAsDataTable()).Rows.Cast(Of DataRow).Single
        Assert.Equal({"Grader 1", "False"}, {CStr(reread("Name")), CStr(reread("Hidden"))})
    End Function

    <Fact>
    Public Async Function Migration_MovesLogDataOutOfTheProjectDatabase() As Task
        Await ImportDayAsync(M1, Day1)
        Await ImportDayAsync(M2, Day1)
        Database.UpdateDbWeek(New DbWeek(M2, 2024, 20, False, DbWeekApprobation.Final, "Boss", Nothing))
        Assert.False(Await Database.IsMigrationToSeparateDatabasesPerMachineNeeded())

        ' The former layout: the same log tables, holding every machine, in the project database.
        Using conn As New SQLiteConnection("Data Source=" & Database.DatabasePath)
            conn.Open()
            For Each machineFile In Directory.GetFiles(_folder, "*" & Database.MACHINE_DATABASE_EXTENSION)
                Using attach As New SQLiteCommand("ATTACH DATABASE @file AS m;", conn)
                    attach.Parameters.AddWithValue("@file", machineFile)
                    attach.ExecuteNonQuery()
                End Using
                For Each tableName In {"LogLines", "LogEvents", "EventAdjustments", "DayStatistics", "Waypoints", "Weeks"}
                    Call New SQLiteCommand($"CREATE TABLE IF NOT EXISTS {tableName} AS SELECT * FROM m.{tableName} WHERE 0; INSERT INTO {tableName} SELECT * FROM m.{tableName};", conn).ExecuteNonQuery()
                Next
                Call New SQLiteCommand("DETACH DATABASE m;", conn).ExecuteNonQuery()
            Next
        End Using
        SQLiteConnection.ClearAllPools()
        For Each machineFile In Directory.GetFiles(_folder, "*" & Database.MACHINE_DATABASE_EXTENSION)
            File.Delete(machineFile)
        Next
        Assert.True(Await Database.IsMigrationToSeparateDatabasesPerMachineNeeded())

        Dim progress As New List(Of Integer), subProgress As New List(Of Integer)
        Await Database.MigrateDataToSeparateDatabasesPerMachine(Sub(p) progress.Add(p), Sub(p) subProgress.Add(p))
        Assert.Equal({50, 100}, progress)
        Assert.Equal(100, subProgress.Last)
        Assert.False(Await Database.IsMigrationToSeparateDatabasesPerMachineNeeded())
        Assert.Equal(2, (Await Database.QueryLogMachines).Count)
        Assert.Equal(900, Database.QueryValvobexLogLines(M1, Day1).Count)
        Assert.Equal(900, Database.QueryValvobexLogLines(M2, Day1).Count)
        Assert.Equal(DbWeekApprobation.Final, (Await Database.QueryDbWeek(M2, 2024, 20)).Approbation)
        Assert.Null(Await Database.QueryDbWeek(M1, 2024, 20))
    End Function

    <Fact>
    Public Sub MachineFolder_NotSetOrMissing_Throws()
        Database.MachinesDatabasePath = Nothing
        Assert.Throws(Of Database.MachineDatabaseFolderNotSetException)(Function() Database.QueryValvobexLogEvents(M1, Day1))
        Database.MachinesDatabasePath = Path.Combine(_folder, "missing")
        Assert.Throws(Of Database.MachineDatabaseFolderMissingException)(Function() Database.QueryDbWeeks())
    End Sub

End Class
