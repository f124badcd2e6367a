Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' Makes machine log files as the machines write them: a .gsflogdb (SQLite, table Shakes, version 3
''' columns, optional Comment table) and a waypoint .geogsf (SQLite, table features).
''' </summary>
Friend Class TestLogFiles

    ''' <summary>One row of the Shakes table; Nothing values are stored as NULL.</summary>
    Friend Class ShakeRow
        ''' <summary>
        ''' The field order matches the Shakes column order, because WriteGsflogdb inserts
        ''' positionally without a column list.
        ''' </summary>
        Public MachineID As String
        Public MachineName As String
        Public TimeStampUtc As Date?
        Public Longitude As Double?
        Public Latitude As Double?
        Public ShakeString As String
        Public TypeMachine As String
        Public WorkType As String
        Public WorkDescription As String
        Public WorkSite As String
        Public [Operator] As String
        Public Battery As String
        Public Pdop As Double?
    End Class

    ''' <summary>
    ''' The custom zone has no adjustment rules, so local time is always UTC minus five hours. This
    ''' makes day boundaries in the tests fixed and predictable.
    ''' </summary>
    Friend Shared ReadOnly Property TimeZone As TimeZoneInfo = TimeZoneInfo.CreateCustomTimeZone("Test-05", TimeSpan.FromHours(-5), "Test-05", "Test-05")

    Friend Shared Function NewTempFolder() As String
        ' A GUID in the name gives each test its own folder, so parallel or leftover folders never
        ' collide.
        Dim folder = Path.Combine(Path.GetTempPath(), "prisavio-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Rows every 12 seconds from startUtc for the given minutes, the machine moving north-east a little each row.
    ''' </summary>
    Friend Shared Function Run(machineName As String, machineID As String, startUtc As Date, minutes As Integer, workType As String,
                               Optional shakeString As String = "1:10", Optional workSite As String = "WS1", Optional [operator] As String = "Op1",
                               Optional typeMachine As String = "Grader", Optional workDescription As String = Nothing) As List(Of ShakeRow)
        Dim rows As New List(Of ShakeRow)
        ' There are five rows per minute, because 60 s / 12 s = 5. For example, 60 minutes gives
        ' 300 rows, the last at 59:48 after the start, so a following run can begin exactly at
        ' start plus minutes.
        For i = 0 To minutes * 5 - 1
            ' Each row moves 0.0001 degrees in both longitude and latitude, so consecutive rows
            ' give a nonzero travelled distance.
            rows.Add(New ShakeRow With {.MachineID = machineID, .MachineName = machineName, .TimeStampUtc = startUtc.AddSeconds(i * 12),
                     .Longitude = -71.2 + i * 0.0001, .Latitude = 46.8 + i * 0.0001, .ShakeString = shakeString, .TypeMachine = typeMachine,
                     .WorkType = workType, .WorkDescription = workDescription, .WorkSite = workSite, .Operator = [operator],
                     .Battery = "Battery Level: 85%, Plugged: UNPLUGGED,", .Pdop = 1.2})
        Next
        Return rows
    End Function

    Friend Shared Function WriteGsflogdb(filePath As String, rows As IEnumerable(Of ShakeRow), Optional comment As String = Nothing) As String
        Using connection = Open(filePath)
            ' The file is always new, so CREATE TABLE runs without a check. Writing twice to the
            ' same path would fail here because the table already exists.
            Execute(connection, "CREATE TABLE Shakes (MachineID TEXT, MachineName TEXT, TimeStamp DATETIME, Longitude REAL, Latitude REAL, ShakeString TEXT, TypeMachine TEXT, WorkType TEXT, WorkDescription TEXT, WorkSite TEXT, Operator TEXT, Battery TEXT, Pdop REAL);")
            ' All inserts are committed at once, which keeps large runs fast. If an insert throws,
            ' nothing is committed.
            Using transaction = connection.BeginTransaction()
                For Each r In rows
                    Execute(connection, "INSERT INTO Shakes VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12);",
                            r.MachineID, r.MachineName, r.TimeStampUtc, r.Longitude, r.Latitude, r.ShakeString, r.TypeMachine, r.WorkType, r.WorkDescription, r.WorkSite, r.Operator, r.Battery, r.Pdop)
                Next
                transaction.Commit()
            End Using
            ' The Comment table is created only when a comment is given, so by default a log has
            ' just the Shakes table.
            If comment IsNot Nothing Then
                Execute(connection, "CREATE TABLE Comment (Comment TEXT);")
                Execute(connection, "INSERT INTO Comment VALUES (@p0);", comment)
            End If
        End Using
        Return filePath
    End Function

    ''' <summary>Waypoints as (machine id, machine name, UTC time, x, y, label, colour).</summary>
    Friend Shared Function WriteWaypoints(filePath As String, waypoints As IEnumerable(Of (String, String, Date, Double, Double, String, String))) As String
        Using connection = Open(filePath)
            Execute(connection, "CREATE TABLE features (layer TEXT, machine_id TEXT, machine_name TEXT, Dtime DATETIME, XCoord REAL, YCoord REAL, Ident TEXT, COULEUR TEXT);")
            For Each w In waypoints
                Execute(connection, "INSERT INTO features VALUES ('Waypoint', @p0, @p1, @p2, @p3, @p4, @p5, @p6);", w.Item1, w.Item2, w.Item3, w.Item4, w.Item5, w.Item6, w.Item7)
            Next
            ' The extra Track row fills only layer and machine_id and leaves the rest NULL.
            ' Readers of this file therefore meet rows that are not waypoints.
            Execute(connection, "INSERT INTO features (layer, machine_id) VALUES ('Track', 'X');")
        End Using
        Return filePath
    End Function

    Private Shared Function Open(filePath As String) As SQLiteConnection
        ' Opening a connection to a path that does not exist creates an empty SQLite database file
        ' there.
        Dim connection As New SQLiteConnection(New SQLiteConnectionStringBuilder With {.DataSource = filePath}.ConnectionString)
        connection.Open()
        Return connection
    End Function

    Private Shared Sub Execute(connection As SQLiteConnection, sql As String, ParamArray values As Object())
        Using command As New SQLiteCommand(sql, connection)
            For i = 0 To values.Length - 1
                ' The values bind by position to @p0, @p1, and so on. A Nothing value becomes
                ' DBNull so it is stored as NULL.
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class
