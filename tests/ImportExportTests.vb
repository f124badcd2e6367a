Imports System.IO
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel
Imports EvneTia
Imports EvneTia.SQLite
Imports Ionic.Zip
Imports PrisaVio.FTP
Imports PrisaVio.Import
Imports Xunit
Imports Res = PrisaVio.My.Resources.Resources
Imports Settings = PrisaVio.My.MySettings

''' <summary>
''' The jobs that bring the logs in and send the data out. Their windows and ProcessingTasks do not load without WPF,
''' so these tests make the calls those make, in the same order, against a project made in a temp folder.
''' </summary>
<Collection("Database")>
Public Class ImportExportTests
    Inherits ProjectTests

    Private Shared ReadOnly Grader As New LogMachine("G12", "Grader 12")

    Public Overrides Sub Dispose()
        Settings.Default.Reload()
        MyBase.Dispose()
    End Sub

    ''' <summary>A log of the grader, an hour of "Road" then an hour of "Ditch" (operator Op2) each day, from 08:00 local.</summary>
    Private Function LogFile(ParamArray days As Date()) As String
        Dim rows = days.SelectMany(Function(d) TestLogFiles.Run(Grader.Name, Grader.ID, d.AddHours(13), 60, "Road").
                                       Concat(TestLogFiles.Run(Grader.Name, Grader.ID, d.AddHours(14), 60, "Ditch", [operator]:="Op2")))
        Return TestLogFiles.WriteGsflogdb(Path.Combine(_folder, $"{days.Last:yyyy_MM_dd}_{Grader.Name}_{Grader.ID}.gsflogdb"), rows)
    End Function

    Private Shared Async Function ImportAsync(file As String) As Task
        For Each parseResult In ValvobexLogParser.ParseLogDBFile(file, TestLogFiles.TimeZone, Await Database.QueryDbMachines())
            Await Database.ImportLogData(parseResult, True)
        Next
    End Function

    ''' <summary>
    ''' Jobs 16, 17 and 20: ImportValvobexLogTask takes a .logpkg's log database out of the zip and stores the days from
    ''' the latest one in the database on; the import window then finds the new machine; the debug menu finds the
    ''' package's gsflog.log.
    ''' </summary>
    <Fact>
    Public Async Function LogPackage_ImportsItsLogFromTheLatestDayOn_AndKeepsItsDebugLog() As Task
        Dim day1 As New Date(2024, 5, 13), day2 = day1.AddDays(1)
        Dim package = Path.Combine(_folder, $"{day2:yyyy_MM_dd}_{Grader.Name}_{Grader.ID}.logpkg")
        Using zip As New ZipFile()
            zip.AddFile(LogFile(day1, day2), "")
            zip.AddEntry("GSFLOG.LOG", "debug")
            zip.Save(package)
        End Using
        Dim machinesBefore = Await Database.QueryLogMachines()
        Dim latestDatabaseDay = day2, importEarlierDays = False

        Dim file = package
        Using archive = New ZipFile(file)
            Dim logEntry = archive.Entries.First(Function(entry) entry.FileName.ToLower.EndsWith(".gsflogdb"))
            Dim tempDirectory = TestLogFiles.NewTempFolder()
            logEntry.Extract(tempDirectory)
            file = Path.Combine(tempDirectory, logEntry.FileName)
        End Using
        For Each parseResult In ValvobexLogParser.ParseLogDBFile(file, TestLogFiles.TimeZone, Await Database.QueryDbMachines()).Where(Function(r) importEarlierDays OrElse r.Statistics.Date >= latestDatabaseDay)
            Await Database.ImportLogData(parseResult, True)
        Next

        Assert.Equal({day2}, Await Database.QueryDates(Grader))
        Assert.Equal({Grader}, (Await Database.QueryLogMachines()).Except(machinesBefore))
        Using archive = New ZipFile(package)
            Assert.NotNull(archive.Entries.FirstOrDefault(Function(entry) entry.FileName.ToLower() = "gsflog.log"))
        End Using
    End Function

    ''' <summary>
    ''' Job 18: the cloud window's tree, one folder per group (recent, waypoints, archive) whose check goes down to its
    ''' files and comes back up as mixed; the checked files are the ones downloaded.
    ''' </summary>
    <Fact>
    Public Sub CloudTree_GroupsTheFilesAndTheirChecksChooseTheDownloads()
        Dim recent = Date.Today.AddDays(-2)
        Dim names = {$"{recent:yyyy_MM_dd}_Grader 12_G12.gsflogdb", $"{recent.AddDays(-1):yyyy_MM_dd}_Grader 12_G12.gsflogdb",
                     $"{recent:yyyy_MM_dd}_Grader 12_G12_waypoint.geogsf", $"{recent.AddDays(-60):yyyy_MM_dd}_Grader 12_G12.gsflogdb", "notes.txt"}
        Dim entries = names.Select(Function(n) New ValvobexLogFtpEntry(n, "/" & n, 10, recent, False, New List(Of ValvobexLogFtpEntry)))

        Dim files = entries.Where(Function(f) ValvobexLogFileInfo.GSFLOG_FILE_EXTENSIONS.Contains(Path.GetExtension(f.FileName).ToLower) _
                                              OrElse f.FileName.ToLower.EndsWith(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX.ToLower))
        Dim groups = files.GroupBy(Function(f) f.GroupDisplayIndex) _
                          .OrderBy(Function(g) g.Key) _
                          .Select(Function(g) New ValvobexLogFtpEntry(g.First().Group, g.First().Group, 0, Date.MinValue, True, g.ToList())).ToList()

        Assert.Equal({Res.RecentFiles, Res.Waypoints, Res.ArchiveGroupLabel}, groups.Select(Function(g) g.FileName))
        groups(0).IsChecked = True
        groups(0).Entries(1).IsChecked = False
        groups(2).Entries(0).IsChecked = True
        Assert.Equal(New Boolean?() {Nothing, False, True}, groups.Select(Function(g) g.IsChecked))
        Assert.Equal({"/" & names(0), "/" & names(3)}, groups.SelectMany(Function(g) g.Entries).Where(Function(f) If(f.IsChecked, False)).Select(Function(f) f.FullPath))
    End Sub

    ''' <summary>
    ''' Job 19: an import's files as the history window shows them, by machine, then by week newest first, then by day;
    ''' the machine, week and day of a file imported into an approved week are flagged.
    ''' </summary>
    <Fact>
    Public Async Function ImportHistory_ShowsTheFilesByMachineWeekAndDay() As Task
        Settings.Default.FirstDayOfWeek = DayOfWeek.Sunday
        Settings.Default.WeekNumberAjustment = 0
        Dim approvedWeek = LogWeek.FromDate(New Date(2024, 5, 14), DayOfWeek.Sunday, 0)
        Database.UpdateDbWeek(New DbWeek(Grader, approvedWeek.Start.Year, approvedWeek.WeekNumber, False, DbWeekApprobation.Approved, "Sue", Nothing))
        Await PrisaVio.ImportHistory.Log({"2024_05_21_Grader 12_G12.gsflogdb", "2024_05_14_Grader 12_G12.gsflogdb", "2024_05_22_Grader 12_G12.gsflogdb", "2024_05_14_Truck 9_X9.gsflogdb"}.ToList)

        Dim entry = (Await Database.ImportHistory.Query()).Single
        Dim groupedFiles = entry.ImportedFiles _
            .GroupBy(Function(f) f.MachineName) _
            .OrderBy(Function(g) g.Key) _
            .Select(Function(g) New MachineFileGroup(g.Key, CreateWeekGroups(g.ToList), g.Any(Function(f) f.ImportedIntoApprovedWeek))).ToList()

        Assert.True(entry.ContainsDataImportedInApprovedWeek)
        Assert.Equal({"Grader 12 True 3", "Truck 9 False 1"}, groupedFiles.Select(Function(m) $"{m.MachineName} {m.ImportedIntoApprovedWeek} {m.TotalFileCount}"))
        Assert.Equal({"2024-05-22 2024-05-21 False", "2024-05-14 True"},
                     groupedFiles(0).WeekGroups.Select(Function(w) String.Join(" ", w.DateEntries.Select(Function(d) d.DisplayText)) & " " & w.ImportedIntoApprovedWeek))
        Assert.Equal(approvedWeek.Label, groupedFiles(0).WeekGroups(1).WeekLabel)
    End Function

    ''' <summary>WndImportHistory.CreateWeekGroups.</summary>
    Private Shared Function CreateWeekGroups(files As List(Of ImportedFileInfo)) As List(Of WeekFileGroup)
        Dim weekGroups As New List(Of WeekFileGroup)
        For Each week In (From f In files Select File = f, FileDate = ValvobexLogFileInfo.FromFileName(f.FileName)?.Date Where FileDate.HasValue Order By FileDate.Value Descending).ToList().GroupBy(Function(item) LogWeek.FromDate(item.FileDate.Value, Settings.Default.FirstDayOfWeek, Settings.Default.WeekNumberAjustment)).OrderByDescending(Function(g) g.Key.Start)
            weekGroups.Add(New WeekFileGroup(week.Key.Label, week.Select(Function(g) New DateFileEntry(g.FileDate.Value, g.File.ImportedIntoApprovedWeek)).ToList(), week.Any(Function(g) g.File.ImportedIntoApprovedWeek)))
        Next
        Return weekGroups
    End Function

    ''' <summary>
    ''' Job 37: the batch export sends every week that holds data, each with the approval the week view stored for it
    ''' (keyed by the week's start) and the events of its days.
    ''' </summary>
    <Fact>
    Public Async Function BatchExport_SendsEachWeekOfDataWithTheApprovalTheWeekViewStored() As Task
        Settings.Default.FirstDayOfWeek = DayOfWeek.Monday
        Settings.Default.WeekNumberAjustment = 2
        ' Thursday 2 January 2025 is in the week that starts on Monday 30 December 2024.
        Await ImportAsync(LogFile(New Date(2024, 12, 26), New Date(2025, 1, 2)))
        Dim viewWeek = LogWeek.FromDate(New Date(2025, 1, 2), DayOfWeek.Monday, 2)
        Database.UpdateDbWeek(New DbWeek(Grader, viewWeek.Start.Year, LogWeek.GetWeekNumberFromDate(viewWeek.Start, DayOfWeek.Monday, 0), False, DbWeekApprobation.Approved, "Sue", Nothing))

        Dim sent As New List(Of String)
        Dim machineWeeks As New List(Of (Machine As LogMachine, Week As LogWeek))
        For Each machine In Await Database.QueryLogMachines()
            Dim dates = Await Database.QueryDates(machine)
            machineWeeks.AddRange(dates.Select(Function(d) LogWeek.FromDate(d, Settings.Default.FirstDayOfWeek, Settings.Default.WeekNumberAjustment)).Distinct.Select(Function(w) (machine, w)))
        Next
        For Each machineWeek In machineWeeks
            Dim machine = machineWeek.Machine, week = machineWeek.Week
            Dim logEvents = week.Days.SelectMany(Function(day) Database.QueryValvobexLogEvents(machine, day)).Where(Function(e) Not e.IsExcluded).ToList
            Dim year = week.Start.Year
            Dim weekNumber = LogWeek.GetWeekNumberFromDate(week.Start, Settings.Default.FirstDayOfWeek, 0)
            Dim dbWeek = If(Await Database.QueryDbWeek(machine, year, weekNumber), New DbWeek(machine, year, weekNumber, False, DbWeekApprobation.NotApproved, Nothing, Nothing))
            sent.Add($"{week.Start:yyyy-MM-dd} {dbWeek.Approbation} {String.Join(",", logEvents.Select(Function(e) e.EventType))}")
        Next

        Assert.Equal({"2024-12-23 NotApproved Road,Ditch", "2024-12-30 Approved Road,Ditch"}, sent.OrderBy(Function(s) s))
    End Function

    ''' <summary>
    ''' Job 39: the report dialog's raw data, as ReportManager.ExportRawDataToExcel gathers it: the days the machine has
    ''' in the chosen week, each event with the week the week view stored, across the turn of the year.
    ''' </summary>
    <Fact>
    Public Async Function RawDataExport_GivesEachEventTheApprovalOfItsStoredWeek() As Task
        Settings.Default.FirstDayOfWeek = DayOfWeek.Monday
        Await ImportAsync(LogFile(New Date(2025, 1, 2)))
        Dim week = LogWeek.FromDate(New Date(2025, 1, 2), DayOfWeek.Monday, Settings.Default.WeekNumberAjustment)
        Database.UpdateDbWeek(New DbWeek(Grader, week.Start.Year, LogWeek.GetWeekNumberFromDate(week.Start, DayOfWeek.Monday, 0), False, DbWeekApprobation.Approved, "Sue", Nothing))
        Dim machineDates As New Dictionary(Of LogMachine, IEnumerable(Of Date)) From {{Grader, (Await Database.QueryDates(Grader)).Where(Function(d) week.Days.Contains(d))}}

        Dim eventDbWeek As New Dictionary(Of ValvobexLogEvent, DbWeek)
        Dim weeks = Database.QueryDbWeeks
        Dim stats As New List(Of ValvobexLogStatistics)
        For Each key In machineDates.Keys
            For Each d In machineDates(key)
                For Each evt In Database.QueryValvobexLogEvents(key, d).ToList
                    Dim eventWeekNumber = LogWeek.GetWeekNumberFromDate(evt.TimeStamp, Settings.Default.FirstDayOfWeek, 0)
                    Dim eventYear = LogWeek.GetYearFromDate(evt.TimeStamp, Settings.Default.FirstDayOfWeek, 0)
                    eventDbWeek.Add(evt, weeks.FirstOrDefault(Function(w) w.Machine.ID = evt.MachineID AndAlso w.Machine.Name = evt.MachineName AndAlso w.Year = eventYear AndAlso w.WeekNumber = eventWeekNumber))
                Next
                stats.Add(Await Database.QueryStatistics(key, d))
            Next
        Next
        Dim output = Path.Combine(_folder, "raw.xlsx")
        Excel.ExportRawData(output, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "template_DB.xlsx"), eventDbWeek, New Dictionary(Of ValvobexLogEventAdjustment, DbWeek),
                            Await Database.CustomColumns.Query, Await Database.QueryDbMachines, stats, Await Database.Worksites.Query, Settings.Default.FirstDayOfWeek, Settings.Default.WeekNumberAjustment)

        Using workbook As New XLWorkbook(output)
            Dim sheet = workbook.Worksheet("Data")
            Assert.Equal({"Road Approved Sue", "Ditch Approved Sue"}, {2, 3}.Select(Function(r) $"{sheet.Cell(r, 5).GetString} {sheet.Cell(r, 15).GetString} {sheet.Cell(r, 16).GetString}"))
        End Using
    End Function

    ''' <summary>
    ''' Job 40: the points of the chosen days, counted and read as both exporters get them, each carrying the event that
    ''' covers it (the exporters walk the events forward along the lines).
    ''' </summary>
    <Fact>
    Public Async Function Points_EachLocatedLineCarriesTheEventThatCoversIt() As Task
        Dim firstDay As New Date(2024, 5, 14), lastDay = firstDay.AddDays(1)
        Await ImportAsync(LogFile(firstDay))
        Dim lineCount = Database.QueryValvobexLogLineWithGeometryCount(Grader, firstDay, lastDay)
        Dim lines = Database.QueryValvobexLogLinesWithGeometry(Grader, firstDay, lastDay).ToList
        Dim events = Enumerable.Range(0, CInt((lastDay - firstDay).TotalDays) + 1).SelectMany(Function(i) Database.QueryValvobexLogEvents(Grader, firstDay.AddDays(i)))

        Dim eventTypes As New List(Of String)
        Dim rowEnumerator = events.GetEnumerator
        rowEnumerator.MoveNext()
        For Each line In lines.Where(Function(l) l.XCoord.HasValue AndAlso l.YCoord.HasValue)
            While rowEnumerator.Current IsNot Nothing AndAlso rowEnumerator.Current.IsLineAfterEvent(line)
                If Not rowEnumerator.MoveNext Then Exit While
            End While
            eventTypes.Add(If(rowEnumerator.Current IsNot Nothing AndAlso rowEnumerator.Current.IsLineInEvent(line), $"{rowEnumerator.Current.EventType} {rowEnumerator.Current.Operator}", ""))
        Next

        Assert.Equal(600, lineCount)
        Assert.Equal(lineCount, lines.Count)
        ' A line outside every event, as the first one before the day's first event starts, carries none.
        Assert.Equal({"", "Road Op1", "Ditch Op2"}, {eventTypes(0), eventTypes(1), eventTypes(301)})
    End Function

    ''' <summary>
    ''' The import and export windows bind by name: every name their XAML binds is a property of the window (its
    ''' DataContext) or of the items it lists.
    ''' </summary>
    <Fact>
    Public Sub ImportExportWindows_BindNamesTheirDataHas()
        Dim windows = {("Import/WndImportData", {GetType(String)}),
                       ("Import/WndImportCloud", {GetType(ValvobexLogFtpEntry)}),
                       ("Import/WndImportHistory", {GetType(ImportHistoryEntry), GetType(ImportedFileInfo), GetType(MachineFileGroup), GetType(WeekFileGroup), GetType(DateFileEntry)}),
                       ("Report/WndExportReport", {GetType(PrisaVio.WPF.CheckedItem(Of LogMachine)), GetType(LogWeek)}),
                       ("WndExportPoints", {GetType(PrisaVio.WPF.CheckedItem(Of LogMachine))}),
                       ("Management/WndExportProfiles", {GetType(PrisaVio.WPF.CheckedItem(Of ListProfile))})}
        For Each window In windows
            Dim xaml = SetupTests.SourceText(window.Item1 & ".xaml"), code = SetupTests.SourceText(window.Item1 & ".xaml.vb")
            Dim names = Regex.Matches(xaml, "(?:\{Binding (?:Path=)?|DisplayMemberPath="")(\w+)(?=[\s,.}""])").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct.ToList
            Assert.NotEmpty(names)
            Assert.All(names, Sub(name) Assert.True(Regex.IsMatch(code, $"Property {name}\b") OrElse window.Item2.Any(Function(t) t.GetProperty(name) IsNot Nothing), $"{window.Item1}: {name}"))
        Next
    End Sub

End Class
