Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' The machines' log data: one SQLite database per machine in MachinesDatabasePath.
''' A machine is its name (LogMachine compares by name), so one file holds every ID the name was logged under.
''' </summary>
Partial Public Class Database

#Region "Exceptions"
    Public Class MachineDatabaseFolderNotSetException
        Inherits Exception
    End Class

    Public Class MachineDatabaseFolderMissingException
        Inherits Exception
    End Class
#End Region

    Public Shared Property MachinesDatabasePath As String

#Region "Schema"
    ''' <summary>
    ''' A machine database is "&lt;machine name&gt;.smfmachine", with the characters a file name cannot hold replaced by "_".
    ''' </summary>
    Public Const MACHINE_DATABASE_EXTENSION As String = ".smfmachine"

    ''' <summary>
    ''' The log tables of a machine database. Before the migration the same tables sat in the project database for every machine.
    ''' Times are local except TimeStampUTC; a day is queried as the range [day, day + 1).
    ''' </summary>
    Private Shared ReadOnly LOG_TABLE_NAMES As String() = {"LogLines", "LogEvents", "EventAdjustments", "DayStatistics", "Waypoints", "Weeks"}
    Private Const LOG_TABLES_SQL As String = "
        CREATE TABLE IF NOT EXISTS LogLines (MachineID TEXT, MachineName TEXT, TimeStamp DATETIME, TimeStampUTC DATETIME, TimeStampAsDecimalHour REAL, XCoord REAL, YCoord REAL,
            ShakeString TEXT, ShakePercent INTEGER, MachineType TEXT, WorkType TEXT, WorkDescription TEXT, FinalWorkType TEXT, WorkSite TEXT, Operator TEXT, BatteryLevel INTEGER, IsPluggedIn BOOLEAN, Pdop REAL);
        CREATE INDEX IF NOT EXISTS LogLinesTimeStamp ON LogLines (TimeStamp);
        CREATE TABLE IF NOT EXISTS LogEvents (MachineID TEXT, MachineName TEXT, TimeStamp DATETIME, EventType TEXT, EventDescription TEXT, Worksite TEXT, Operator TEXT, Client TEXT,
            EventIntervalAsDecimalHours REAL, IsApproved BOOLEAN, Comment TEXT, IsExcluded BOOLEAN, Metadata TEXT, PRIMARY KEY (MachineID, TimeStamp));
        CREATE TABLE IF NOT EXISTS EventAdjustments (ID INTEGER PRIMARY KEY AUTOINCREMENT, MachineID TEXT, MachineName TEXT, Date DATETIME, EventIntervalAsDecimalHours REAL,
            EventType TEXT, Worksite TEXT, Operator TEXT, Client TEXT, Comment TEXT, Metadata TEXT);
        CREATE TABLE IF NOT EXISTS DayStatistics (MachineID TEXT, MachineName TEXT, Date DATETIME PRIMARY KEY, CalculatedStartTimeAsDecimalHours REAL, CalculatedEndTimeAsDecimalHours REAL,
            AdditionalTime REAL, AdditionalTimeComment TEXT, Comment TEXT, ApprovedBy TEXT, KeepEvents BOOLEAN);
        CREATE TABLE IF NOT EXISTS Waypoints (MachineID TEXT, MachineName TEXT, TimeStamp DATETIME, XCoord REAL, YCoord REAL, Label TEXT, Color TEXT);
        CREATE TABLE IF NOT EXISTS Weeks (MachineID TEXT, MachineName TEXT, Year INTEGER, WeekNumber INTEGER, IsArchived BOOLEAN, Approbation INTEGER, ApprovedBy TEXT, Comment TEXT,
            PRIMARY KEY (Year, WeekNumber));"

    Private Const LINE_COLUMNS As String = "MachineID,MachineName,TimeStamp,TimeStampUTC,TimeStampAsDecimalHour,XCoord,YCoord,ShakeString,ShakePercent,MachineType,WorkType,WorkDescription,FinalWorkType,WorkSite,Operator,BatteryLevel,IsPluggedIn,Pdop"
    Private Const EVENT_COLUMNS As String = "MachineID,MachineName,TimeStamp,EventType,EventDescription,Worksite,Operator,Client,EventIntervalAsDecimalHours,IsApproved,Comment,IsExcluded,Metadata"
    Private Const ADJUSTMENT_COLUMNS As String = "MachineID,MachineName,Date,EventIntervalAsDecimalHours,EventType,Worksite,Operator,Client,Comment,Metadata"
    Private Const STATISTICS_COLUMNS As String = "MachineID,MachineName,Date,CalculatedStartTimeAsDecimalHours,CalculatedEndTimeAsDecimalHours,AdditionalTime,AdditionalTimeComment,Comment,ApprovedBy,KeepEvents"
    Private Const WAYPOINT_COLUMNS As String = "MachineID,MachineName,TimeStamp,XCoord,YCoord,Label,Color"
    Private Const WEEK_COLUMNS As String = "MachineID,MachineName,Year,WeekNumber,IsArchived,Approbation,ApprovedBy,Comment"

    ''' <summary>
    ''' The machines' settings stay in the project database (WndConfig lists "Machines" among its tables).
    ''' </summary>
    Private Const MACHINES_TABLE_SQL As String = "CREATE TABLE IF NOT EXISTS Machines (Name TEXT PRIMARY KEY, Type TEXT, WeeklyHours REAL, ""24Hour"" BOOLEAN, ContractorID INTEGER, SupervisorID INTEGER, Hidden BOOLEAN);"
#End Region

#Region "Log machines"
    Public Shared Function QueryLogMachines() As Task(Of List(Of LogMachine))
        Return Task.Run(Function() Directory.GetFiles(GetMachinesFolder(), "*" & MACHINE_DATABASE_EXTENSION).
                            SelectMany(Function(f) QueryFile(f, "SELECT DISTINCT MachineID, MachineName FROM DayStatistics;", Function(r) New LogMachine(r("MachineID"), r("MachineName")))).ToList)
    End Function

    ''' <summary>
    ''' The days that were imported, in order.
    ''' </summary>
    Public Shared Function QueryDates(machine As LogMachine) As Task(Of List(Of Date))
        Return Task.Run(Function() QueryMachine(machine, "SELECT Date FROM DayStatistics ORDER BY Date;", Function(r) CDate(r("Date"))))
    End Function
#End Region

#Region "Log lines"
    Public Shared Function QueryValvobexLogLines(machine As LogMachine, day As Date) As IEnumerable(Of ValvobexLogLine)
        Return QueryMachine(machine, "SELECT * FROM LogLines WHERE TimeStamp >= @p0 AND TimeStamp < @p1 ORDER BY TimeStamp, rowid;", AddressOf ReadLine, day.Date, day.Date.AddDays(1))
    End Function

    Public Shared Function QueryValvobexLogLinesAsync(machine As LogMachine, day As Date) As Task(Of List(Of ValvobexLogLine))
        Return Task.Run(Function() QueryValvobexLogLines(machine, day).ToList)
    End Function

    ''' <summary>
    ''' The lines from start to end, both included.
    ''' </summary>
    Public Shared Function QueryValvobexLogLinesAsync(machine As LogMachine, start As Date, [end] As Date) As Task(Of List(Of ValvobexLogLine))
        Return Task.Run(Function() QueryMachine(machine, "SELECT * FROM LogLines WHERE TimeStamp >= @p0 AND TimeStamp <= @p1 ORDER BY TimeStamp, rowid;", AddressOf ReadLine, start, [end]))
    End Function

    Public Shared Function QueryValvobexLogLineCountAsync(machine As LogMachine, start As Date, [end] As Date) As Task(Of Integer)
        Return Task.Run(Function() QueryMachine(machine, "SELECT COUNT(*) FROM LogLines WHERE TimeStamp >= @p0 AND TimeStamp <= @p1;", Function(r) CInt(r(0)), start, [end]).DefaultIfEmpty(0).Single)
    End Function

    ''' <summary>
    ''' The lines with both coordinates, from the first day to the end of the last one.
    ''' </summary>
    Public Shared Function QueryValvobexLogLinesWithGeometry(machine As LogMachine, firstDay As Date, lastDay As Date) As IEnumerable(Of ValvobexLogLine)
        Return QueryMachine(machine, "SELECT * FROM LogLines WHERE XCoord IS NOT NULL AND YCoord IS NOT NULL AND TimeStamp >= @p0 AND TimeStamp < @p1 ORDER BY TimeStamp, rowid;", AddressOf ReadLine, firstDay.Date, lastDay.Date.AddDays(1))
    End Function

    Public Shared Function QueryValvobexLogLineWithGeometryCount(machine As LogMachine, firstDay As Date, lastDay As Date) As Integer
        Return QueryMachine(machine, "SELECT COUNT(*) FROM LogLines WHERE XCoord IS NOT NULL AND YCoord IS NOT NULL AND TimeStamp >= @p0 AND TimeStamp < @p1;", Function(r) CInt(r(0)), firstDay.Date, lastDay.Date.AddDays(1)).DefaultIfEmpty(0).Single
    End Function

    ''' <summary>
    ''' Stores one parsed day, replacing that day's lines, events and statistics. A day whose stored statistics say KeepEvents keeps its
    ''' stored (edited) events. With keepUserStatistics, the fields the user enters (additional time and its comment, approver, the comment
    ''' unless none is stored, KeepEvents) are taken from the stored statistics; without it (ResetDay) the statistics are stored as given.
    ''' </summary>
    Public Shared Function ImportLogData(parseResult As ValvobexLogParser.ParseResult, keepUserStatistics As Boolean) As Task
        Dim statistics = parseResult.Statistics
        Return WriteMachines({statistics}, Function(s) s.MachineName,
            Sub(transaction, items)
                Dim day = statistics.Date.Date
                Dim stored = Query(transaction.Connection, "SELECT * FROM DayStatistics WHERE Date >= @p0 AND Date < @p1;", AddressOf ReadStatistics, day, day.AddDays(1)).FirstOrDefault
                DeleteDay(transaction, "LogLines", day)
                Insert(transaction, "LogLines", LINE_COLUMNS, parseResult.Lines, AddressOf LineValues)
                If stored Is Nothing OrElse Not stored.KeepEvents Then
                    DeleteDay(transaction, "LogEvents", day)
                    Insert(transaction, "LogEvents", EVENT_COLUMNS, parseResult.Events, AddressOf EventValues)
                End If
                If keepUserStatistics AndAlso stored IsNot Nothing Then
                    statistics.AdditionalTime = stored.AdditionalTime
                    statistics.AdditionalTimeComment = stored.AdditionalTimeComment
                    statistics.Comment = If(stored.Comment, statistics.Comment)
                    statistics.ApprovedBy = stored.ApprovedBy
                    statistics.KeepEvents = stored.KeepEvents
                End If
                DeleteDay(transaction, "DayStatistics", day, "Date")
                Insert(transaction, "DayStatistics", STATISTICS_COLUMNS, items, AddressOf StatisticsValues)
            End Sub)
    End Function
#End Region

#Region "Events"
    Public Shared Function QueryValvobexLogEvents(machine As LogMachine) As IEnumerable(Of ValvobexLogEvent)
        Return QueryMachine(machine, "SELECT * FROM LogEvents ORDER BY TimeStamp;", AddressOf ReadEvent)
    End Function

    Public Shared Function QueryValvobexLogEvents(machine As LogMachine, day As Date) As IEnumerable(Of ValvobexLogEvent)
        Return QueryMachine(machine, "SELECT * FROM LogEvents WHERE TimeStamp >= @p0 AND TimeStamp < @p1 ORDER BY TimeStamp;", AddressOf ReadEvent, day.Date, day.Date.AddDays(1))
    End Function

    Public Shared Function QueryValvobexLogEventTypes(machine As LogMachine) As Task(Of List(Of String))
        Return QueryEventValuesAsync(machine, "EventType")
    End Function

    Public Shared Function QueryValvobexLogEventWorksites(machine As LogMachine) As Task(Of List(Of String))
        Return QueryEventValuesAsync(machine, "Worksite")
    End Function

    Public Shared Function QueryValvobexLogEventOperators(machine As LogMachine) As Task(Of List(Of String))
        Return QueryEventValuesAsync(machine, "Operator")
    End Function

    Public Shared Function QueryValvobexLogEventClients(machine As LogMachine) As Task(Of List(Of String))
        Return QueryEventValuesAsync(machine, "Client")
    End Function

    Private Shared Function QueryEventValuesAsync(machine As LogMachine, columnName As String) As Task(Of List(Of String))
        Return Task.Run(Function() QueryMachine(machine, $"SELECT DISTINCT {columnName} FROM LogEvents WHERE {columnName} IS NOT NULL ORDER BY {columnName};", Function(r) CStr(r(0))))
    End Function

    ''' <summary>
    ''' Events have no ID: they are stored by machine ID and start time, so an event not stored yet (a split's new half) is inserted.
    ''' </summary>
    Public Shared Function UpdateEvents(events As List(Of ValvobexLogEvent)) As Task
        Return UpdateEvents(events, New List(Of ValvobexLogEvent))
    End Function

    ''' <summary>
    ''' Stores toUpdate and removes toDelete (the events merged away).
    ''' </summary>
    Public Shared Function UpdateEvents(toUpdate As List(Of ValvobexLogEvent), toDelete As List(Of ValvobexLogEvent)) As Task
        Return WriteMachines(toDelete.Concat(toUpdate), Function(e) e.MachineName,
            Sub(transaction, items)
                For Each e In items.Intersect(toDelete)
                    Execute(transaction, "DELETE FROM LogEvents WHERE MachineID = @p0 AND TimeStamp = @p1;", e.MachineID, e.TimeStamp)
                Next
                Insert(transaction, "LogEvents", EVENT_COLUMNS, items.Intersect(toUpdate), AddressOf EventValues)
            End Sub)
    End Function

    ''' <summary>
    ''' Replaces all the events of the days the given events fall on.
    ''' </summary>
    Public Shared Function SetDayEvents(events As List(Of ValvobexLogEvent)) As Task
        Return WriteMachines(events, Function(e) e.MachineName,
            Sub(transaction, items)
                For Each day As Date In items.Select(Function(e) e.TimeStamp.Date).Distinct
                    DeleteDay(transaction, "LogEvents", day)
                Next
                Insert(transaction, "LogEvents", EVENT_COLUMNS, items, AddressOf EventValues)
            End Sub)
    End Function
#End Region

#Region "Adjustments"
    Public Shared Function QueryValvobexLogEventAdjustments(machine As LogMachine, day As Date) As IEnumerable(Of ValvobexLogEventAdjustment)
        Return QueryMachine(machine, "SELECT * FROM EventAdjustments WHERE Date >= @p0 AND Date < @p1 ORDER BY ID;", AddressOf ReadAdjustment, day.Date, day.Date.AddDays(1))
    End Function

    ''' <summary>
    ''' New adjustments come with ID -1; each gets the ID the database gives it.
    ''' </summary>
    Public Shared Function AddEventAdjustments(adjustments As List(Of ValvobexLogEventAdjustment)) As Task
        Return WriteMachines(adjustments, Function(a) a.MachineName,
            Sub(transaction, items)
                For Each adjustment In items
                    Insert(transaction, "EventAdjustments", ADJUSTMENT_COLUMNS, {adjustment}, AddressOf AdjustmentValues)
                    adjustment.ID = transaction.Connection.LastInsertRowId
                Next
            End Sub)
    End Function

    Public Shared Function UpdateEventAdjustments(adjustments As List(Of ValvobexLogEventAdjustment)) As Task
        Return WriteMachines(adjustments, Function(a) a.MachineName,
            Sub(transaction, items) Insert(transaction, "EventAdjustments", "ID," & ADJUSTMENT_COLUMNS, items, Function(a) {CObj(a.ID)}.Concat(AdjustmentValues(a)).ToArray))
    End Function

    Public Shared Function DeleteEventAdjustments(adjustments As List(Of ValvobexLogEventAdjustment)) As Task
        Return WriteMachines(adjustments, Function(a) a.MachineName,
            Sub(transaction, items)
                For Each adjustment In items
                    Execute(transaction, "DELETE FROM EventAdjustments WHERE ID = @p0;", adjustment.ID)
                Next
            End Sub)
    End Function
#End Region

#Region "Statistics"
    ''' <summary>
    ''' Nothing when the day has no statistics.
    ''' </summary>
    Public Shared Function QueryStatistics(machine As LogMachine, day As Date) As Task(Of ValvobexLogStatistics)
        Return Task.Run(Function() QueryMachine(machine, "SELECT * FROM DayStatistics WHERE Date >= @p0 AND Date < @p1;", AddressOf ReadStatistics, day.Date, day.Date.AddDays(1)).FirstOrDefault)
    End Function

    Public Shared Function UpdateStatistics(statistics As List(Of ValvobexLogStatistics)) As Task
        Return WriteMachines(statistics, Function(s) s.MachineName,
            Sub(transaction, items) Insert(transaction, "DayStatistics", STATISTICS_COLUMNS, items, AddressOf StatisticsValues))
    End Function
#End Region

#Region "Waypoints"
    Public Shared Function QueryValvobexLogWaypoints(machine As LogMachine, day As Date) As IEnumerable(Of ValvobexLogWaypoint)
        Return QueryMachine(machine, "SELECT * FROM Waypoints WHERE TimeStamp >= @p0 AND TimeStamp < @p1 ORDER BY TimeStamp;", AddressOf ReadWaypoint, day.Date, day.Date.AddDays(1))
    End Function

    ''' <summary>
    ''' Stores the waypoints read from a waypoint file, replacing those of the days they fall on.
    ''' </summary>
    Public Shared Function ImportWaypoints(waypoints As List(Of ValvobexLogWaypoint)) As Task
        Return WriteMachines(waypoints, Function(w) w.MachineName,
            Sub(transaction, items)
                For Each day As Date In items.Select(Function(w) w.TimeStamp.Date).Distinct
                    DeleteDay(transaction, "Waypoints", day)
                Next
                Insert(transaction, "Waypoints", WAYPOINT_COLUMNS, items, Function(w) {w.MachineID, w.MachineName, w.TimeStamp, w.XCoord, w.YCoord, w.Label, w.Color})
            End Sub)
    End Function
#End Region

#Region "Weeks"
    Public Shared Function QueryDbWeek(machine As LogMachine, year As Integer, weekNumber As Integer) As Task(Of DbWeek)
        Return Task.Run(Function() QueryMachine(machine, "SELECT * FROM Weeks WHERE Year = @p0 AND WeekNumber = @p1;", AddressOf ReadWeek, year, weekNumber).FirstOrDefault)
    End Function

    ''' <summary>
    ''' The stored weeks of every machine.
    ''' </summary>
    Public Shared Function QueryDbWeeks() As List(Of DbWeek)
        Return Directory.GetFiles(GetMachinesFolder(), "*" & MACHINE_DATABASE_EXTENSION).SelectMany(Function(f) QueryFile(f, "SELECT * FROM Weeks;", AddressOf ReadWeek)).ToList
    End Function

    Public Shared Sub UpdateDbWeek(week As DbWeek)
        WriteMachines({week}, Function(w) w.Machine.Name,
            Sub(transaction, items) Insert(transaction, "Weeks", WEEK_COLUMNS, items, Function(w) {w.Machine.ID, w.Machine.Name, w.Year, w.WeekNumber, w.IsArchived, CInt(w.Approbation), w.ApprovedBy, w.Comment})).GetAwaiter.GetResult()
    End Sub
#End Region

#Region "Machines"
    Public Shared Async Function QueryDbMachines() As Task(Of List(Of DbMachine))
        Dim table = Await QueryDbMachinesAsDataTable()
        Dim contractorList As List(Of Contractor) = Await Contractors.Query
        Dim supervisorList As List(Of Supervisor) = Await Supervisors.Query
        Dim machines As New List(Of DbMachine)
        For Each row As DataRow In table.Rows
            Dim contractorID As Long? = row.ItemNoDbNull("ContractorID")
            Dim supervisorID As Long? = row.ItemNoDbNull("SupervisorID")
            machines.Add(New DbMachine(row("Name"), row.ItemNoDbNull("Type"), row.ItemNoDbNull("WeeklyHours"), row.ItemNoDbNull("24Hour", False),
                                       contractorList.FirstOrDefault(Function(c) c.ID.Equals(contractorID)), supervisorList.FirstOrDefault(Function(s) s.ID.Equals(supervisorID))))
        Next
        Return machines
    End Function

    ''' <summary>
    ''' Columns Name, Type, WeeklyHours, 24Hour, ContractorID, SupervisorID and Hidden, as WndMachines binds them.
    ''' </summary>
    Public Shared Async Function QueryDbMachinesAsDataTable() As Task(Of DataTable)
        Using conn = Await OpenMachinesTableAsync()
        End Using
        Return Await QueryDataTableAsync("Machines", "Name")
    End Function

    ''' <summary>
    ''' Replaces the machines with the table's rows; other columns of the table (WndMachines' ID) are left out.
    ''' </summary>
    Public Shared Async Function UpdateDbMachines(table As DataTable) As Task
        Using conn = Await OpenMachinesTableAsync(), transaction = conn.BeginTransaction
            Execute(transaction, "DELETE FROM Machines;")
            For Each row In table.Rows.OfType(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted)
                Execute(transaction, "INSERT INTO Machines (Name, Type, WeeklyHours, ""24Hour"", ContractorID, SupervisorID, Hidden) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6);",
                        row("Name"), row("Type"), row("WeeklyHours"), row("24Hour"), row("ContractorID"), row("SupervisorID"), row("Hidden"))
            Next
            transaction.Commit()
        End Using
    End Function

    Private Shared Async Function OpenMachinesTableAsync() As Task(Of SQLiteConnection)
        Dim conn = Await OpenSQLiteConnectionAsync()
        Using cmd As New SQLiteCommand(MACHINES_TABLE_SQL, conn)
            cmd.ExecuteNonQuery()
        End Using
        Return conn
    End Function
#End Region

#Region "Migration"
    ''' <summary>
    ''' True while the project database still holds log tables (the layout before one database per machine).
    ''' </summary>
    Public Shared Async Function IsMigrationToSeparateDatabasesPerMachineNeeded() As Task(Of Boolean)
        GetMachinesFolder()
        Using conn = Await OpenSQLiteConnectionAsync()
            Return GetLogTableNames(conn).Any
        End Using
    End Function

    ''' <summary>
    ''' Moves each machine's rows from the project database into its own database, then drops the log tables from the project database.
    ''' progress goes over the machines and subProgress over the tables of one machine, both from 0 to 100.
    ''' </summary>
    Public Shared Async Function MigrateDataToSeparateDatabasesPerMachine(progress As Action(Of Integer), subProgress As Action(Of Integer)) As Task
        Using conn = Await OpenSQLiteConnectionAsync()
            Dim tableNames = GetLogTableNames(conn)
            If Not tableNames.Any Then Return
            Dim machineNames = Query(conn, String.Join(" UNION ", tableNames.Select(Function(t) $"SELECT MachineName FROM {t} WHERE MachineName IS NOT NULL")) & ";", Function(r) CStr(r(0)))
            For i = 0 To machineNames.Count - 1
                subProgress(0)
                Using machineConn = OpenMachineConnection(GetMachineDatabasePath(machineNames(i)))
                    Execute(machineConn, "ATTACH DATABASE @p0 AS project;", DatabasePath)
                    Using transaction = machineConn.BeginTransaction
                        For j = 0 To tableNames.Count - 1
                            Execute(transaction, $"INSERT OR REPLACE INTO {tableNames(j)} SELECT * FROM project.{tableNames(j)} WHERE MachineName = @p0;", machineNames(i))
                            subProgress((j + 1) * 100 \ tableNames.Count)
                        Next
                        transaction.Commit()
                    End Using
                    Execute(machineConn, "DETACH DATABASE project;")
                End Using
                progress((i + 1) * 100 \ machineNames.Count)
            Next
            For Each tableName In tableNames
                Execute(conn, $"DROP TABLE {tableName};")
            Next
        End Using
    End Function

    Private Shared Function GetLogTableNames(conn As SQLiteConnection) As List(Of String)
        Return Query(conn, "SELECT name FROM sqlite_master WHERE type = 'table';", Function(r) CStr(r(0))).Intersect(LOG_TABLE_NAMES).ToList
    End Function
#End Region

#Region "Connections and commands"
    Private Shared Function GetMachinesFolder() As String
        If String.IsNullOrEmpty(MachinesDatabasePath) Then Throw New MachineDatabaseFolderNotSetException
        If Not Directory.Exists(MachinesDatabasePath) Then Throw New MachineDatabaseFolderMissingException
        Return MachinesDatabasePath
    End Function

    Private Shared Function GetMachineDatabasePath(machineName As String) As String
        Dim invalidChars = Path.GetInvalidFileNameChars
        Return Path.Combine(GetMachinesFolder(), String.Concat(machineName.Select(Function(c) If(invalidChars.Contains(c), "_"c, c))) & MACHINE_DATABASE_EXTENSION)
    End Function

    ''' <summary>
    ''' Opens a machine database, creating the file and its tables when needed; the caller disposes it.
    ''' </summary>
    Private Shared Function OpenMachineConnection(filePath As String) As SQLiteConnection
        Dim conn As New SQLiteConnection(New SQLiteConnectionStringBuilder With {.ReadOnly = False, .DataSource = SQLiteHelper.GetNetworkPathCompatibleDataSource(filePath)}.ConnectionString)
        conn.Open()
        Execute(conn, LOG_TABLES_SQL)
        Return conn
    End Function

    ''' <summary>
    ''' Reads a machine's rows; a machine without a database has none (no file is created).
    ''' </summary>
    Private Shared Function QueryMachine(Of T)(machine As LogMachine, sql As String, read As Func(Of DbDataReader, T), ParamArray values As Object()) As List(Of T)
        Return QueryFile(GetMachineDatabasePath(machine.Name), sql, read, values)
    End Function

    Private Shared Function QueryFile(Of T)(filePath As String, sql As String, read As Func(Of DbDataReader, T), ParamArray values As Object()) As List(Of T)
        If Not File.Exists(filePath) Then Return New List(Of T)
        Using conn = OpenMachineConnection(filePath)
            Return Query(conn, sql, read, values)
        End Using
    End Function

    Private Shared Function Query(Of T)(conn As SQLiteConnection, sql As String, read As Func(Of DbDataReader, T), ParamArray values As Object()) As List(Of T)
        Dim results As New List(Of T)
        Using cmd = CreateCommand(conn, Nothing, sql, values), reader = cmd.ExecuteReader
            While reader.Read
                results.Add(read(reader))
            End While
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Writes the items of each machine in one transaction of that machine's database.
    ''' </summary>
    Private Shared Function WriteMachines(Of T)(items As IEnumerable(Of T), machineName As Func(Of T, String), write As Action(Of SQLiteTransaction, List(Of T))) As Task
        Return Task.Run(Sub()
                            For Each machineItems In items.GroupBy(machineName)
                                Using conn = OpenMachineConnection(GetMachineDatabasePath(machineItems.Key)), transaction = conn.BeginTransaction
                                    write(transaction, machineItems.ToList)
                                    transaction.Commit()
                                End Using
                            Next
                        End Sub)
    End Function

    ''' <summary>
    ''' Inserts or replaces one row per item; values gives the item's values in the order of columns.
    ''' </summary>
    Private Shared Sub Insert(Of T)(transaction As SQLiteTransaction, tableName As String, columns As String, items As IEnumerable(Of T), values As Func(Of T, Object()))
        Dim parameters = String.Join(",", columns.Split(","c).Select(Function(c, i) $"@p{i}"))
        For Each item In items
            Execute(transaction, $"INSERT OR REPLACE INTO {tableName} ({columns}) VALUES ({parameters});", values(item))
        Next
    End Sub

    Private Shared Sub DeleteDay(transaction As SQLiteTransaction, tableName As String, day As Date, Optional timeColumnName As String = "TimeStamp")
        Execute(transaction, $"DELETE FROM {tableName} WHERE {timeColumnName} >= @p0 AND {timeColumnName} < @p1;", day.Date, day.Date.AddDays(1))
    End Sub

    Private Shared Sub Execute(transaction As SQLiteTransaction, sql As String, ParamArray values As Object())
        Using cmd = CreateCommand(transaction.Connection, transaction, sql, values)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub Execute(conn As SQLiteConnection, sql As String, ParamArray values As Object())
        Using cmd = CreateCommand(conn, Nothing, sql, values)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The values become the parameters @p0, @p1, …; Nothing is stored as NULL. Times are stored without their Kind (a UTC time
    ''' would get a "Z" that breaks the text comparisons of the day ranges).
    ''' </summary>
    Private Shared Function CreateCommand(conn As SQLiteConnection, transaction As SQLiteTransaction, sql As String, values As Object()) As SQLiteCommand
        Dim cmd As New SQLiteCommand(sql, conn, transaction)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue($"@p{i}", If(TypeOf values(i) Is Date, DateTime.SpecifyKind(values(i), DateTimeKind.Unspecified), If(values(i), DBNull.Value)))
        Next
        Return cmd
    End Function
#End Region

#Region "Records"
    Private Shared Function LineValues(l As ValvobexLogLine) As Object()
        Return {l.MachineID, l.MachineName, l.TimeStamp, l.TimeStampUTC, l.TimeStampAsDecimalHour, l.XCoord, l.YCoord, l.ShakeString, l.ShakePercent, l.MachineType,
                l.WorkType, l.WorkDescription, l.FinalWorkType, l.WorkSite, l.Operator, l.BatteryLevel, l.IsPluggedIn, l.Pdop}
    End Function

    Private Shared Function ReadLine(r As DbDataReader) As ValvobexLogLine
        Return New ValvobexLogLine(r.ItemNoDbNull("XCoord"), r.ItemNoDbNull("YCoord"), r("TimeStamp"), DateTime.SpecifyKind(r("TimeStampUTC"), DateTimeKind.Utc), r("TimeStampAsDecimalHour"),
                                   r("MachineName"), r.ItemNoDbNull("ShakeString"), r("ShakePercent"), r.ItemNoDbNull("MachineType"), r("MachineID"), r.ItemNoDbNull("WorkType"),
                                   r.ItemNoDbNull("WorkDescription"), r.ItemNoDbNull("FinalWorkType"), r.ItemNoDbNull("WorkSite"), r.ItemNoDbNull("Operator"), r("BatteryLevel"), r("IsPluggedIn"), r("Pdop"))
    End Function

    ''' <summary>
    ''' Metadata is stored as JSON.
    ''' </summary>
    Private Shared Function EventValues(e As ValvobexLogEvent) As Object()
        Return {e.MachineID, e.MachineName, e.TimeStamp, e.EventType, e.EventDescription, e.Worksite, e.Operator, e.Client, e.EventIntervalAsDecimalHours, e.IsApproved,
                e.Comment, e.IsExcluded, JsonConvert.SerializeObject(e.Metadata)}
    End Function

    Private Shared Function ReadEvent(r As DbDataReader) As ValvobexLogEvent
        Return New ValvobexLogEvent(r("MachineName"), r("MachineID"), r("TimeStamp"), r.ItemNoDbNull("EventType"), r.ItemNoDbNull("EventDescription"), r.ItemNoDbNull("Worksite"),
                                    r.ItemNoDbNull("Operator"), r.ItemNoDbNull("Client"), r("EventIntervalAsDecimalHours"), r.ItemNoDbNull("IsApproved"), r.ItemNoDbNull("Comment"),
                                    r("IsExcluded"), JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(r.ItemNoDbNull("Metadata", "null")))
    End Function

    Private Shared Function AdjustmentValues(a As ValvobexLogEventAdjustment) As Object()
        Return {a.MachineID, a.MachineName, a.Date, a.EventIntervalAsDecimalHours, a.EventType, a.Worksite, a.Operator, a.Client, a.Comment, JsonConvert.SerializeObject(a.Metadata)}
    End Function

    Private Shared Function ReadAdjustment(r As DbDataReader) As ValvobexLogEventAdjustment
        Return New ValvobexLogEventAdjustment(r("ID"), r("MachineID"), r("MachineName"), r("Date"), r("EventIntervalAsDecimalHours"), r.ItemNoDbNull("EventType"), r.ItemNoDbNull("Worksite"),
                                              r.ItemNoDbNull("Operator"), r.ItemNoDbNull("Client"), r.ItemNoDbNull("Comment"),
                                              JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(r.ItemNoDbNull("Metadata", "null")))
    End Function

    Private Shared Function StatisticsValues(s As ValvobexLogStatistics) As Object()
        Return {s.MachineID, s.MachineName, s.Date.Date, s.CalculatedStartTimeAsDecimalHours, s.CalculatedEndTimeAsDecimalHours, s.AdditionalTime, s.AdditionalTimeComment, s.Comment,
                s.ApprovedBy, s.KeepEvents}
    End Function

    Private Shared Function ReadStatistics(r As DbDataReader) As ValvobexLogStatistics
        Return New ValvobexLogStatistics(r("MachineID"), r("MachineName"), r("Date"), r.ItemNoDbNull("CalculatedStartTimeAsDecimalHours"), r.ItemNoDbNull("CalculatedEndTimeAsDecimalHours"),
                                         r.ItemNoDbNull("AdditionalTime"), r.ItemNoDbNull("AdditionalTimeComment"), r.ItemNoDbNull("Comment"), r.ItemNoDbNull("ApprovedBy"), r("KeepEvents"))
    End Function

    Private Shared Function ReadWaypoint(r As DbDataReader) As ValvobexLogWaypoint
        Return New ValvobexLogWaypoint(r("MachineID"), r("MachineName"), r("TimeStamp"), r("XCoord"), r("YCoord"), r.ItemNoDbNull("Label"), r.ItemNoDbNull("Color"))
    End Function

    Private Shared Function ReadWeek(r As DbDataReader) As DbWeek
        Return New DbWeek(New LogMachine(r("MachineID"), r("MachineName")), r("Year"), r("WeekNumber"), r("IsArchived"), CType(CInt(r("Approbation")), DbWeekApprobation), r.ItemNoDbNull("ApprovedBy"), r.ItemNoDbNull("Comment"))
    End Function
#End Region

End Class
