Imports System.IO
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Config
Imports Xunit
Imports Settings = PrisaVio.My.MySettings

''' <summary>
''' PrisaVio's import, settings, time-zone and update jobs. The import is a ProcessingTask, whose type does not load
''' without WPF, so its tests make the calls that task makes.
''' </summary>
<Collection("Database")>
Public Class TasksTests
    Inherits ProjectTests

    Private Shared ReadOnly Day1 As New Date(2024, 5, 13)
    Private Shared ReadOnly Machine As New LogMachine("G12", "Grader 12")

    ''' <summary>
    ''' Settings.Default.Reload drops the in-memory values these tests set (UpdateLocation and the
    ''' values loaded from the database) before the base class deletes the project folder. Otherwise
    ''' a later test in the collection would start with them.
    ''' </summary>
    Public Overrides Sub Dispose()
        Settings.Default.Reload()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' The runs are concatenated in the order given into one Shakes table, so a file can hold
    ''' several days. The file is written inside the project folder, and its path is returned for
    ''' the import loop.
    ''' </summary>
    Private Function LogFile(fileName As String, ParamArray runs As List(Of TestLogFiles.ShakeRow)()) As String
        Return TestLogFiles.WriteGsflogdb(Path.Combine(_folder, fileName), runs.SelectMany(Function(r) r))
    End Function

    ''' <summary>
    ''' ImportValvobexLogTask's loop: waypoint files by their suffix, logs parsed and stored day by day keeping the user's
    ''' entries, and a file that fails kept with its error while the files after it go on.
    ''' </summary>
    <Fact>
    Public Async Function Import_StoresLogsAndWaypoints_ABadFileBesideThemIsKeptAsAnError() As Task
        ' The test zone is UTC−5, so 05:00 UTC on Day1 is local midnight. The first run then
        ' starts at 13:00 UTC, which is 08:00 local on Day1. The second starts at 08:00 local on
        ' the next day, giving the two dates asserted below.
        Dim utc = Day1.AddHours(5)
        ' The name follows the date_name_id pattern of a real log, but the content is plain text
        ' rather than SQLite, so parsing this file throws.
        Dim bad = Path.Combine(_folder, "2024_05_12_Grader 12_G12.gsflogdb")
        File.WriteAllText(bad, "not a log database")
        Dim files = {bad,
                     LogFile("2024_05_14_Grader 12_G12.gsflogdb", TestLogFiles.Run("Grader 12", "G12", utc.AddHours(8), 60, "Road"), TestLogFiles.Run("Grader 12", "G12", utc.AddDays(1).AddHours(8), 30, "Ditch")),
                     TestLogFiles.WriteWaypoints(Path.Combine(_folder, "2024_05_14_Grader 12_G12_waypoint.geogsf"), {("G12", "Grader 12", utc.AddHours(9), -71.2, 46.8, "Culvert", "red")})}

        ' Errors are keyed by file path, so each failing file is recorded once, with its last
        ' exception.
        Dim importErrors As New Dictionary(Of String, Exception)
        Dim dbMachines = Await Database.QueryDbMachines()
        For Each file In files
            Try
                ' Both sides are lowercased, so a waypoint suffix in any letter case is routed to
                ' the waypoint parser instead of the log parser.
                If file.ToLower.EndsWith(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX.ToLower) Then
                    Await Database.ImportWaypoints(ValvobexLogWaypointParser.ParseValvobexLogWaypointFile(file, TestLogFiles.TimeZone))
                Else
                    ' The parser yields one result per day found in the file, so the two-day log
                    ' is stored as two separate imports.
                    For Each parseResult In ValvobexLogParser.ParseLogDBFile(file, TestLogFiles.TimeZone, dbMachines)
                        Await Database.ImportLogData(parseResult, True)
                    Next
                End If
            Catch ex As Exception
                ' The exception is recorded and the loop moves on, so the valid log and the
                ' waypoint file that follow the bad file are still imported.
                importErrors(file) = ex
            End Try
        Next

        Assert.Equal({bad}, importErrors.Keys)
        Assert.Equal({Day1, Day1.AddDays(1)}, Await Database.QueryDates(Machine))
        Assert.Equal({"Ditch"}, Database.QueryValvobexLogEvents(Machine, Day1.AddDays(1)).Select(Function(e) e.EventType).Distinct)
        Assert.Equal("Culvert", Database.QueryValvobexLogWaypoints(Machine, Day1).Single.Label)
    End Function

    <Fact>
    Public Async Function LoadFromDatabaseSettings_PutsTheProjectSettingsBackIntoMySettings() As Task
        ' Each value is stored in the project database under the same name as its My.Settings
        ' property, since LoadFromDatabaseSettings matches them by name.
        Await DatabaseSettings.SetAsync(Database.DatabasePath, "FirstDayOfWeek", DayOfWeek.Monday)
        Await DatabaseSettings.SetAsync(Database.DatabasePath, "WeekNumberAjustment", 2)
        Await DatabaseSettings.SetAsync(Database.DatabasePath, "AutoSplitDayOnImport", True)
        Await DatabaseSettings.SetAsync(Database.DatabasePath, "MinimumPauseLengthAsDecimalHours", 0.5)
        ' The time zone is stored in the same settings store, so the loader must skip a key that
        ' has no matching property.
        Await Database.SetTimeZoneAsync(TimeZoneInfo.Utc)

        ConfigManager.LoadFromDatabaseSettings(Await Database.GetAllSettingsAsync())

        ' The time zone key is not a setting, and a setting the database lacks keeps its value.
        With Settings.Default
            Assert.Equal({DayOfWeek.Monday, 2, True, 0.5, 15}, { .FirstDayOfWeek, .WeekNumberAjustment, .AutoSplitDayOnImport, .MinimumPauseLengthAsDecimalHours, .MaximumPauseShakeThreshold})
        End With
    End Function

    <Fact>
    Public Sub CanadaTimeZones_FromNewfoundlandToThePacific()
        ' The offsets run from east to west. Two zones share −6 and two share −7, so there are
        ' eight entries for six distinct offsets.
        Assert.Equal({-3.5, -4, -5, -6, -6, -7, -7, -8}, PrisaVio.TimeZoneManager.CanadaTimeZones.Select(Function(tz) tz.BaseUtcOffset.TotalHours))
    End Sub

    ''' <summary>
    ''' version.txt holds the version on its first line and the installer file name on its second.
    ''' UpdateLocation points the update check at this folder.
    ''' </summary>
    Private Sub PublishUpdate(version As String)
        File.WriteAllText(Path.Combine(_folder, "version.txt"), version & vbCrLf & "setup.exe" & vbCrLf)
        Settings.Default.UpdateLocation = _folder
    End Sub

    <Fact>
    Public Async Function GetAvailableUpdate_ANewerVersionAndItsInstallerBesideIt() As Task
        PublishUpdate("99.1.0.0")

        Dim update = Await PrisaVio.UpdateManager.GetAvailableUpdate()

        Assert.Equal(New Version(99, 1, 0, 0), update.Value.Version)
        ' The installer path is resolved relative to UpdateLocation, the same folder that holds
        ' version.txt.
        Assert.Equal(Path.Combine(_folder, "setup.exe"), update.Value.Installer.LocalPath)
    End Function

    <Fact>
    Public Async Function GetAvailableUpdate_NoneForTheRunningVersionOrWithoutALocation() As Task
        ' A published version equal to the running assembly's version yields no update.
        PublishUpdate(GetType(PrisaVio.UpdateManager).Assembly.GetName().Version.ToString)
        Assert.False((Await PrisaVio.UpdateManager.GetAvailableUpdate()).HasValue)

        ' With an empty location, the check returns no value instead of looking for a file.
        Settings.Default.UpdateLocation = ""
        Assert.False((Await PrisaVio.UpdateManager.GetAvailableUpdate()).HasValue)
    End Function

End Class
