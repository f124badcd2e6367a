Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' The project's data layer. Every caller reaches it through the type, so all members are Shared.
''' The project database (config.smfdata) holds the management tables; the log data of each machine
''' lives in its own database in MachinesDatabasePath (Database.LogData.vb).
''' </summary>
Partial Public Class Database

#Region "Exceptions"
    Public Class DatabaseNotSetException
        Inherits Exception
    End Class

    Public Class DatabaseMissingException
        Inherits Exception
    End Class

    ''' <summary>
    ''' Thrown by ValidateDatabase when the project database has a newer schema than this program
    ''' knows, so it can't be brought up to date here.
    ''' </summary>
    Public Class OutOfDateDatabaseException
        Inherits Exception
    End Class
#End Region

#Region "Events"
    Public Shared Event UpdatingDatabase As EventHandler
    Public Shared Event UpdatedDatabase As EventHandler
#End Region

#Region "Tables"
    Public Shared ReadOnly Supervisors As New Supervisors
    Public Shared ReadOnly Contractors As New Contractors
    Public Shared ReadOnly Clients As New Clients
    Public Shared ReadOnly CustomColumns As New CustomColumns
    Public Shared ReadOnly Events As New Events
    Public Shared ReadOnly Operators As New Operators
    Public Shared ReadOnly Worksites As New Worksites
    Public Shared ReadOnly EventsProfiles As New EventsProfiles
    Public Shared ReadOnly OperatorsProfiles As New OperatorsProfiles
    Public Shared ReadOnly WorksitesProfiles As New WorksitesProfiles
    Public Shared ReadOnly HiddenMachines As New HiddenMachines
    Public Shared ReadOnly ImportHistory As New ImportHistory
    Public Shared ReadOnly ImportedFiles As New ImportedFiles
    Public Shared ReadOnly ProjectStartDate As New ProjectStartDate
    Private Shared ReadOnly MachineNameHistory As New MachineNameHistory

    ''' <summary>
    ''' The tables that ImportManagementDataAsync takes from another project.
    ''' </summary>
    Private Shared ReadOnly Property ManagementTables As IEnumerable(Of Table)
        Get
            Return New Table() {Supervisors, Contractors, Clients, CustomColumns, Events, Operators, Worksites, EventsProfiles, OperatorsProfiles, WorksitesProfiles, HiddenMachines}
        End Get
    End Property
#End Region

#Region "Connection"
    Public Shared Property DatabasePath As String

    ''' <summary>
    ''' Opens a connection to the project database; the caller disposes it.
    ''' </summary>
    Public Shared Async Function OpenSQLiteConnectionAsync() As Task(Of SQLiteConnection)
        CheckDatabasePath()
        Return Await OpenSQLiteConnectionAsync(DatabasePath)
    End Function

    Friend Shared Async Function OpenSQLiteConnectionAsync(path As String) As Task(Of SQLiteConnection)
        Dim dbConnection = NewSQLiteConnection(path)
        Await dbConnection.OpenAsync
        Return dbConnection
    End Function

    Private Shared Function NewSQLiteConnection(path As String) As SQLiteConnection
        Dim connectionStringBuilder = New SQLiteConnectionStringBuilder With {.ReadOnly = False, .DataSource = SQLiteHelper.GetNetworkPathCompatibleDataSource(path)}
        Return New SQLiteConnection(connectionStringBuilder.ConnectionString)
    End Function

    Private Shared Sub CheckDatabasePath()
        If String.IsNullOrEmpty(DatabasePath) Then Throw New DatabaseNotSetException
        If Not File.Exists(DatabasePath) Then Throw New DatabaseMissingException
    End Sub

    ''' <summary>
    ''' Every column of the table; the primary key is set on the DataTable when a column is given.
    ''' </summary>
    Public Shared Async Function QueryDataTableAsync(tableName As String, primaryKeyColumn As String) As Task(Of DataTable)
        Using conn = Await OpenSQLiteConnectionAsync(), cmd As New SQLiteCommand($"SELECT * FROM {tableName};", conn), reader = Await cmd.ExecuteReaderAsync()
            Dim dataTable As New DataTable(tableName)
            dataTable.Load(reader)
            If primaryKeyColumn IsNot Nothing Then dataTable.PrimaryKey = {dataTable.Columns(primaryKeyColumn)}
            Return dataTable
        End Using
    End Function
#End Region

#Region "Schema"
    ''' <summary>
    ''' The schema version stored in the project database (PRAGMA user_version). A database with a
    ''' lower version is brought up to date by ValidateDatabase.
    ''' </summary>
    Friend Const SCHEMA_VERSION As Integer = 1

    ''' <summary>
    ''' Checks the project database and brings an older one up to date, raising UpdatingDatabase and
    ''' UpdatedDatabase around the change.
    ''' </summary>
    Public Shared Sub ValidateDatabase()
        CheckDatabasePath()
        Using connection = NewSQLiteConnection(DatabasePath)
            connection.Open()
            Dim version As Long
            Using cmd As New SQLiteCommand("PRAGMA user_version;", connection)
                version = cmd.ExecuteScalar
            End Using
            If version > SCHEMA_VERSION Then Throw New OutOfDateDatabaseException
            If version < SCHEMA_VERSION Then
                RaiseEvent UpdatingDatabase(Nothing, EventArgs.Empty)
                Try
                    CreateSchema(connection)
                Finally
                    RaiseEvent UpdatedDatabase(Nothing, EventArgs.Empty)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Creates the tables that are missing and stores the current schema version. The Settings
    ''' table is created by DatabaseSettings whenever it opens the database.
    ''' </summary>
    Private Shared Sub CreateSchema(connection As SQLiteConnection)
        Using transaction = connection.BeginTransaction
            For Each table In ManagementTables.Concat({ImportHistory, ImportedFiles, ProjectStartDate, MachineNameHistory})
                Using cmd As New SQLiteCommand(GetCreateTableSql(table.TableSchema), connection, transaction)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            ' PRAGMA takes no parameters; the version is a constant.
            Using cmd As New SQLiteCommand($"PRAGMA user_version = {SCHEMA_VERSION};", connection, transaction)
                cmd.ExecuteNonQuery()
            End Using
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' The CREATE TABLE IF NOT EXISTS statement of a table schema. An auto-increment column must be
    ''' the table's only primary-key column.
    ''' </summary>
    Friend Shared Function GetCreateTableSql(schema As Table.TableSchemaDefinition) As String
        Dim columns = schema.Columns.Select(Function(c) $"""{c.Key}"" " & If(schema.AutoIncrementColumns.Contains(c.Key), "INTEGER PRIMARY KEY AUTOINCREMENT", GetSQLiteTypeName(c.Value))).ToList
        If schema.PrimaryKey.Any AndAlso Not schema.AutoIncrementColumns.Any Then
            columns.Add($"PRIMARY KEY ({String.Join(",", schema.PrimaryKey.Select(Function(c) $"""{c}"""))})")
        End If
        Return $"CREATE TABLE IF NOT EXISTS ""{schema.TableName}"" ({String.Join(", ", columns)});"
    End Function

    ''' <summary>
    ''' The declared type System.Data.SQLite reads back as the DbType. Text columns must be TEXT so
    ''' SQLite keeps values such as postal codes as they were written.
    ''' </summary>
    Private Shared Function GetSQLiteTypeName(dbType As DbType) As String
        Select Case dbType
            Case DbType.String
                Return "TEXT"
            Case DbType.Int32, DbType.Int64
                ' Read back as Int64, as the tables read IDs into Long?.
                Return "INTEGER"
            Case Else
                Return dbType.ToString.ToUpperInvariant
        End Select
    End Function
#End Region

#Region "Project"
    ''' <summary>
    ''' Creates a new empty project database whose Events table holds the given event names.
    ''' </summary>
    Public Shared Sub CreateNewDatabase(path As String, eventNames As List(Of String))
        Using connection = NewSQLiteConnection(path)
            connection.Open()
            CreateSchema(connection)
            Using transaction = connection.BeginTransaction,
                  cmd As New SQLiteCommand($"INSERT INTO {Events.Schema.TABLE_NAME}({Events.Schema.NAME_COLUMN_NAME}) VALUES (@name);", connection, transaction)
                cmd.Parameters.Add("@name", DbType.String)
                For Each eventName In eventNames
                    cmd.Parameters("@name").Value = eventName
                    cmd.ExecuteNonQuery()
                Next
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates a new project database from another one. The rows of the tables named in
    ''' tablesNotCarriedOver stay behind; every other table is copied.
    ''' </summary>
    Public Shared Async Function CreateNewProject(sourceDbPath As String, destDbPath As String, tablesNotCarriedOver As List(Of String)) As Task
        File.Copy(sourceDbPath, destDbPath)
        Using connection = Await OpenSQLiteConnectionAsync(destDbPath), transaction = connection.BeginTransaction
            For Each tableName In GetTableNames(connection, "main").Intersect(tablesNotCarriedOver)
                Using cmd As New SQLiteCommand($"DELETE FROM ""{tableName}"";", connection, transaction)
                    Await cmd.ExecuteNonQueryAsync
                End Using
            Next
            transaction.Commit()
        End Using
    End Function

    ''' <summary>
    ''' Replaces the management tables of the project database with those of another project's
    ''' database. Tables the other database lacks are left as they are.
    ''' </summary>
    Public Shared Async Function ImportManagementDataAsync(filePath As String) As Task
        Using connection = Await OpenSQLiteConnectionAsync()
            Using cmd As New SQLiteCommand("ATTACH DATABASE @file AS source;", connection)
                cmd.Parameters.AddWithValue("@file", filePath)
                Await cmd.ExecuteNonQueryAsync
            End Using
            Dim sourceTables = GetTableNames(connection, "source")
            Using transaction = connection.BeginTransaction
                For Each table In ManagementTables.Where(Function(t) sourceTables.Contains(t.TableSchema.TableName))
                    Dim tableName = table.TableSchema.TableName
                    Dim columns = String.Join(",", table.TableSchema.ColumnNames.Select(Function(c) $"""{c}"""))
                    Using cmd As New SQLiteCommand($"DELETE FROM main.""{tableName}""; INSERT INTO main.""{tableName}"" ({columns}) SELECT {columns} FROM source.""{tableName}"";", connection, transaction)
                        Await cmd.ExecuteNonQueryAsync
                    End Using
                Next
                transaction.Commit()
            End Using
        End Using
    End Function

    Private Shared Function GetTableNames(connection As SQLiteConnection, schemaName As String) As List(Of String)
        Dim tableNames As New List(Of String)
        Using cmd As New SQLiteCommand($"SELECT name FROM {schemaName}.sqlite_master WHERE type = 'table';", connection), reader = cmd.ExecuteReader
            While reader.Read
                tableNames.Add(reader.GetString(0))
            End While
        End Using
        Return tableNames
    End Function
#End Region

#Region "Settings"
    Private Const TIME_ZONE_SETTING_KEY As String = "TimeZone"

    Public Shared Async Function GetAllSettingsAsync() As Task(Of Dictionary(Of String, Object))
        Return Await DatabaseSettings.GetAllAsync(DatabasePath)
    End Function

    ''' <summary>
    ''' The project's time zone, or Nothing until one is set.
    ''' </summary>
    Public Shared Async Function GetTimeZoneAsync() As Task(Of TimeZoneInfo)
        Dim timeZoneId = Await DatabaseSettings.GetAsync(Of String)(DatabasePath, TIME_ZONE_SETTING_KEY)
        If timeZoneId Is Nothing Then Return Nothing
        Return TimeZoneInfo.FindSystemTimeZoneById(timeZoneId)
    End Function

    Public Shared Async Function SetTimeZoneAsync(timeZone As TimeZoneInfo) As Task
        Await DatabaseSettings.SetAsync(DatabasePath, TIME_ZONE_SETTING_KEY, timeZone.Id)
    End Function
#End Region

End Class
