' Stores application settings as JSON text in a key-value table of a SQLite database file, one row
' per key. Each public method opens its own connection through the shared helper, which creates
' the table when it is absent, so callers need no setup step and may call the methods in any
' order. Values are serialized with Json.NET on write and deserialized on read, either to a
' requested type or to a plain object per key. Each connection is disposed when its call finishes.
Imports System.Data.Common
Imports System.Data.SQLite
Imports Newtonsoft.Json

Public Class DatabaseSettings
#Region "Schema"
    ''' <summary>
    ''' The helper's CREATE statement spells these table and column names literally, so a rename
    ''' must change both places together.
    ''' </summary>
    Friend Class SettingsSchema
        Public Const TABLE_NAME As String = "Settings"

        Public Const KEY_COLUMN_NAME As String = "Key"
        Public Const VALUE_COLUMN_NAME As String = "Value"

        Friend Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
            Get
                Return {KEY_COLUMN_NAME, VALUE_COLUMN_NAME}
            End Get
        End Property
    End Class
#End Region

#Region "Get Data"
    ''' <summary>
    ''' When no row has the key, the result is Nothing, the default of T; for a value type that
    ''' means, for example, 0 or False rather than an error. Only the key is bound as a parameter,
    ''' while table and column names come from the constants.
    ''' </summary>
    Public Shared Async Function GetAsync(Of T)(ByVal databasePath As String, ByVal key As String) As Task(Of T)
        Using dbConnection = Await OpenSQLiteConnectionAsync(databasePath)
            Using dbCommand As New SQLiteCommand(String.Format("SELECT {0} FROM {1} WHERE {2} = @key;",
            SettingsSchema.VALUE_COLUMN_NAME,
            SettingsSchema.TABLE_NAME,
            SettingsSchema.KEY_COLUMN_NAME), dbConnection)
                dbCommand.Parameters.AddWithValue("@key", key)
                Using dataReader = Await dbCommand.ExecuteReaderAsync
                    If Await dataReader.ReadAsync Then
                        Return JsonConvert.DeserializeObject(Of T)(dataReader(SettingsSchema.VALUE_COLUMN_NAME).ToString)
                    Else
                        Return Nothing
                    End If
                End Using
            End Using
        End Using
    End Function
#End Region

#Region "Set Data"
    ''' <summary>
    ''' Serialization runs before the database is opened, so a value that cannot be serialized fails
    ''' without touching the file.
    ''' </summary>
    Public Shared Async Function SetAsync(Of T)(ByVal databasePath As String, ByVal key As String, ByVal value As T) As Task
        Dim dbValue As String = JsonConvert.SerializeObject(value)
        Using dbConnection = Await OpenSQLiteConnectionAsync(databasePath)
            ' INSERT OR REPLACE relies on the primary key on Key: writing an existing key replaces
            ' its row instead of adding a second one.
            Using dbCommand As New SQLiteCommand(
                String.Format("INSERT OR REPLACE INTO {0} ({1}, {2}) VALUES (@key, @value);",
                SettingsSchema.TABLE_NAME,
                SettingsSchema.KEY_COLUMN_NAME,
                SettingsSchema.VALUE_COLUMN_NAME), dbConnection)
                dbCommand.Parameters.AddWithValue("@key", key)
                dbCommand.Parameters.AddWithValue("@value", dbValue)
                Await dbCommand.ExecuteNonQueryAsync
            End Using
        End Using
    End Function
#End Region

#Region "Get All"
    ''' <summary>
    ''' An empty table yields an empty dictionary. Values are deserialized as Object, so JSON
    ''' objects and arrays come back as Json.NET token objects rather than the type they were saved
    ''' from.
    ''' </summary>
    Public Shared Async Function GetAllAsync(ByVal databasePath As String) As Task(Of Dictionary(Of String, Object))
        Dim value As New Dictionary(Of String, Object)
        Using dbConnection = Await OpenSQLiteConnectionAsync(databasePath)
            Using dbCommand As New SQLiteCommand(String.Format("SELECT {0}, {1} FROM {2};",
            SettingsSchema.KEY_COLUMN_NAME,
            SettingsSchema.VALUE_COLUMN_NAME,
            SettingsSchema.TABLE_NAME), dbConnection)
                Using dataReader = Await dbCommand.ExecuteReaderAsync
                    While Await dataReader.ReadAsync
                        Dim key As String = dataReader(SettingsSchema.KEY_COLUMN_NAME).ToString
                        Dim settingValue As String = dataReader(SettingsSchema.VALUE_COLUMN_NAME).ToString
                        value(key) = JsonConvert.DeserializeObject(Of Object)(settingValue)
                    End While
                End Using
            End Using
        End Using
        Return value
    End Function
#End Region

#Region "Utils"
    ''' <summary>
    ''' Returns an open connection that the caller owns and must dispose.
    ''' </summary>
    Private Shared Async Function OpenSQLiteConnectionAsync(ByVal databasePath As String) As Task(Of SQLiteConnection)
        ' The connection must not be read-only, because opening may create the table and SetAsync
        ' writes rows.
        Dim connectionStringBuilder = New SQLiteConnectionStringBuilder With {.ReadOnly = False, .DataSource = SQLiteHelper.GetNetworkPathCompatibleDataSource(databasePath)}
        Dim dbConnection As New SQLiteConnection(connectionStringBuilder.ConnectionString)
        Await dbConnection.OpenAsync

        Dim tableCommand As String = "CREATE TABLE IF NOT EXISTS ""Settings"" (
	                                                ""Key""	TEXT NOT NULL PRIMARY KEY,
	                                                ""Value""	TEXT
                                                );"
        ' If creating the table throws, the connection is disposed here before rethrowing, since
        ' the caller never receives it.
        Try
            Using command As New SQLiteCommand(tableCommand, dbConnection)
                command.ExecuteNonQuery()
            End Using
        Catch
            dbConnection.Dispose()
            Throw
        End Try

        Return dbConnection
    End Function
#End Region
End Class
