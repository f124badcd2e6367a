Imports System.Data.SQLite
Imports System.IO
Imports EvneTia.SQLite

''' <summary>
''' A new project in a temp folder for each test: its database (config.smfdata, holding the event types given) and
''' its machines' databases beside it. The subclasses are in the Database collection, as Database's paths are shared.
''' </summary>
Public MustInherit Class ProjectTests
    Implements IDisposable

    Protected ReadOnly _folder As String = TestLogFiles.NewTempFolder()

    Protected Sub New(ParamArray eventNames As String())
        Database.DatabasePath = Path.Combine(_folder, "config.smfdata")
        Database.CreateNewDatabase(Database.DatabasePath, eventNames.ToList)
        Database.MachinesDatabasePath = _folder
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Database.DatabasePath = Nothing
        Database.MachinesDatabasePath = Nothing
        SQLiteConnection.ClearAllPools()
        Directory.Delete(_folder, True)
    End Sub

End Class
