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

    Public Class OutOfDateDatabaseException
        Inherits Exception
    End Class
#End Region

#Region "Events"
    Public Shared Event UpdatingDatabase As EventHandler
    Public Shared Event UpdatedDatabase As EventHandler
#End Region

#Region "Connection"
    Public Shared Property DatabasePath As String

    ''' <summary>
    ''' Opens a connection to the project database; the caller disposes it.
    ''' </summary>
    Public Shared Async Function OpenSQLiteConnectionAsync() As Task(Of SQLiteConnection)
        If String.IsNullOrEmpty(DatabasePath) Then Throw New DatabaseNotSetException
        If Not File.Exists(DatabasePath) Then Throw New DatabaseMissingException
        Return Await OpenSQLiteConnectionAsync(DatabasePath)
    End Function

    Friend Shared Async Function OpenSQLiteConnectionAsync(path As String) As Task(Of SQLiteConnection)
        Dim sqlConnection = New SQLiteConnectionStringBuilder With {.ReadOnly = False, .DataSource = SQLiteHelper.GetNetworkPathCompatibleDataSource(path)}
        Dim dbConnection As New SQLiteConnection(sqlConnection.ConnectionString)
        Await dbConnection.OpenAsync
        Return dbConnection
    End Function
#End Region

End Class
