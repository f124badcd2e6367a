Imports System.Data.SQLite
Imports System.IO
Imports EvneTia
Imports EvneTia.SQLite
Imports Xunit

''' <summary>
''' Database.DatabasePath is Shared state, so every test that touches Database is in this collection.
''' </summary>
<Collection("Database")>
Public Class DatabaseTests
    Inherits ProjectTests

    Public Sub New()
        ' These five names are the events the project starts with; the counts of 5 below, and
        ' Culvert's unset paid status, come from them.
        MyBase.New("Culvert", "Road", "Ditch", "Grader", "Transport")
    End Sub

    ''' <summary>
    ''' Runs SQL on its own connection, outside Database, to put the project file into states
    ''' Database never writes itself; Using closes the connection so the file is free again
    ''' afterwards.
    ''' </summary>
    Private Shared Sub Execute(databasePath As String, sql As String)
        Using connection As New SQLiteConnection($"Data Source={databasePath}"), cmd As New SQLiteCommand(sql, connection)
            connection.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Async Function ManagementTables_AddQueryAndUpdateRows() As Task
        ' The operator, the worksite and the Road event all refer to supervisor 1, and the test
        ' reads its name or ID back through each of them.
        Dim supervisor As New Supervisor(1, "Sue", "1 Main St", "Town", "01234", "555", "s@x", "Co", Nothing)
        Dim contractor As New Contractor(7, "Con", Nothing, Nothing, "00500", Nothing, Nothing, "other")
        Await Database.Supervisors.Add(supervisor)
        Await Database.Contractors.Add(contractor)
        Await Database.Clients.Add(New Client(3, "Cli", Nothing, Nothing, Nothing, Nothing, Nothing, "Company", Nothing))
        Await Database.CustomColumns.Add({New CustomColumn("Load", CustomColumn.CustomColumnType.Numeric), New CustomColumn("Note", CustomColumn.CustomColumnType.Text)}.ToList)
        Await Database.Operators.Add(New [Operator]("Op", contractor, supervisor))
        Await Database.Worksites.Add(New Worksite("Site", "North", supervisor))
        ' Adding an event under an existing name replaces it, as setting its paid default does.
        Await Database.Events.Add(New [Event]("Road", True, True, supervisor))

        Assert.Equal("01234", (Await Database.Supervisors.Query).Single.PostalCode)
        ' Nullable fields such as the contractor's postal code and Other come back as they were
        ' given.
        Assert.Equal({"Con", "00500", "other"}, (Await Database.Contractors.Query).Select(Function(c) {c.Name, c.PostalCode, c.Other}).Single)
        Assert.Equal("Company", (Await Database.Clients.Query).Single.Company)
        Assert.Equal(CustomColumn.CustomColumnType.Numeric, (Await Database.CustomColumns.Query).Single(Function(c) c.Name = "Load").Type)
        Dim op = (Await Database.Operators.Query).Single
        ' Operators come back with their contractor and supervisor objects filled in, so their
        ' names can be read through them.
        Assert.Equal({"Op", "Con", "Sue"}, {op.Name, op.Contractor.Name, op.Supervisor.Name})
        Assert.Equal("Sue", (Await Database.Worksites.Query).Single.Supervisor.Name)
        Dim events = Await Database.Events.Query
        ' Still 5, because the Road event replaced the event of that name instead of adding a
        ' sixth.
        Assert.Equal(5, events.Count)
        ' Culvert was never given a paid default and stays Nothing, while Road now carries paid
        ' True, flagged True and supervisor 1.
        Assert.Null(events.Single(Function(e) e.Name = "Culvert").IsPaid)
        Dim road = events.Single(Function(e) e.Name = "Road")
        Assert.Equal({True, True}, {road.IsPaid.Value, road.IsFlagged})
        Assert.Equal(1L, road.Supervisor.ID)
    End Function

    <Fact>
    Public Async Function ProfilesMachinesFilesAndStartDate_RoundTrip() As Task
        Await Database.EventsProfiles.Add({New ListProfile("A", {"Road", "Ditch"}.ToList), New ListProfile("B", {"Road"}.ToList)}.ToList)
        ' Delete matches profiles by name, so B goes even though the profile passed has no values.
        Await Database.EventsProfiles.Delete({New ListProfile("B", Nothing)}.ToList)
        Assert.Equal({"Road", "Ditch"}, (Await Database.EventsProfiles.Query).Single.Values)
        ' DeleteAllThenAdd empties the worksite profiles before adding; each profile table is
        ' separate, so the operator profiles stay empty.
        Await Database.WorksitesProfiles.DeleteAllThenAdd({New ListProfile("C", {"Site"}.ToList)}.ToList)
        Assert.Equal("C", (Await Database.WorksitesProfiles.Query).Single.Name)
        Assert.Empty(Await Database.OperatorsProfiles.Query)

        Await Database.HiddenMachines.DeleteAllThenAdd({New HiddenMachine("M1", "1")}.ToList)
        Await Database.HiddenMachines.DeleteAllThenAdd({New HiddenMachine("M2", "2")}.ToList)
        Assert.Equal("M2", (Await Database.HiddenMachines.Query).Single.MachineName)

        ' Two files of the same name leave a single row, with the size of the later one, 20.
        Await Database.ImportedFiles.Add({New ImportedFile("a.gsflogdb", 10), New ImportedFile("a.gsflogdb", 20)}.ToList)
        Assert.Equal(20L, (Await Database.ImportedFiles.Query).Single.FileSize)

        ' Entries without an ID get one from the database.
        Await Database.ImportHistory.Add({New ImportHistoryEntry(New Date(2024, 1, 2), {New ImportedFileInfo("a.gsflogdb", "M1", True)}.ToList),
                                          New ImportHistoryEntry(New Date(2024, 1, 3), New List(Of ImportedFileInfo))}.ToList)
        Dim history = Await Database.ImportHistory.Query
        ' Neither entry carried an ID, and the database numbers them 1 and 2 in the order they
        ' were added.
        Assert.Equal(New Long() {1, 2}, history.Select(Function(h) h.ID.Value))
        Assert.Equal("M1", history(0).ImportedFiles.Single.MachineName)
        Assert.Equal(New Date(2024, 1, 3), history(1).Timestamp)

        Assert.Null(Await Database.ProjectStartDate.GetStartDate)
        Await Database.ProjectStartDate.Add(New Date(2024, 4, 1))
        Assert.Equal(New Date?(New Date(2024, 4, 1)), Await Database.ProjectStartDate.GetStartDate)
    End Function

    <Fact>
    Public Async Function TableUpdate_ReplacesRowsFromADataTable() As Task
        Await Database.Contractors.Add({New Contractor(1, "One", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing),
                                        New Contractor(2, "Two", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)}.ToList)
        Dim table = Await Database.Contractors.QueryDataTable
        ' QueryDataTable sets ID as the primary key, which is what lets Rows.Find look rows up by
        ' contractor ID below.
        Assert.Equal("ID", table.PrimaryKey.Single.ColumnName)

        ' As the contractors window does: edit a row, delete one, add one through the view.
        table.Rows.Find(1)("Name") = "First"
        table.Rows.Find(2).Delete()
        ' The row is added through the view, as a grid would add it, and is given only a name.
        Dim added = table.DefaultView.AddNew
        added("Name") = "Third"
        added.EndEdit()
        ' AcceptChanges clears every row state and drops the deleted row, so Update cannot rely on
        ' states; it must write the table as it now stands, and that removes contractor 2.
        table.AcceptChanges()
        Await Database.Contractors.Update(table)

        Dim contractors = Await Database.Contractors.Query
        Assert.Equal({"First", "Third"}, contractors.OrderBy(Function(c) c.ID).Select(Function(c) c.Name))
        ' The added row is stored with an ID of its own, neither 0 nor the deleted 2.
        Assert.DoesNotContain(contractors, Function(c) c.ID = 2 OrElse c.ID = 0)
    End Function

    <Fact>
    Public Async Function SettingsAndTimeZone_RoundTrip() As Task
        ' Nothing comes back until a time zone is set; the zone read back later is compared by its
        ' Id.
        Assert.Null(Await Database.GetTimeZoneAsync)
        Dim timeZone = TimeZoneInfo.GetSystemTimeZones.Last
        Await Database.SetTimeZoneAsync(timeZone)
        ' DatabaseSettings writes to the file at the path it is given, here the same project file
        ' Database uses.
        Await DatabaseSettings.SetAsync(Database.DatabasePath, "FirstDayOfWeek", 1)

        Assert.Equal(timeZone.Id, (Await Database.GetTimeZoneAsync).Id)
        Dim settings = Await Database.GetAllSettingsAsync
        ' SQLite gives integers back as Long, so the 1 that was set comes back as 1L.
        Assert.Equal(1L, settings("FirstDayOfWeek"))
        ' The count is two, the setting just made and the time zone, so the time zone is kept in
        ' the same settings store.
        Assert.Equal(2, settings.Count)
    End Function

    <Fact>
    Public Async Function ValidateDatabase_ThrowsOrBringsTheSchemaUpToDate() As Task
        Dim raised As New List(Of String)
        Dim onUpdating As EventHandler = Sub() raised.Add("updating")
        Dim onUpdated As EventHandler = Sub() raised.Add("updated")
        ' Database's events outlive this test, so the handlers are removed in Finally even when an
        ' assertion fails.
        AddHandler Database.UpdatingDatabase, onUpdating
        AddHandler Database.UpdatedDatabase, onUpdated
        Try
            Dim projectPath = Database.DatabasePath
            Database.ValidateDatabase()
            ' A database already at the current version raises neither event.
            Assert.Empty(raised)

            ' An older database: no schema version and a table it did not have yet.
            Execute(projectPath, "DROP TABLE CustomColumns; PRAGMA user_version = 0;")
            ' With the old version, ValidateDatabase raises Updating and then Updated, rebuilds
            ' the missing table empty and keeps the existing rows, such as the 5 events.
            Database.ValidateDatabase()
            Assert.Equal({"updating", "updated"}, raised)
            Assert.Empty(Await Database.CustomColumns.Query)
            Assert.Equal(5, (Await Database.Events.Query).Count)
            ' The update stored the version, so a second validation raises nothing more and the
            ' count stays 2.
            Database.ValidateDatabase()
            Assert.Equal(2, raised.Count)

            Execute(projectPath, "PRAGMA user_version = 99;")
            ' With user_version 99, ValidateDatabase throws OutOfDateDatabaseException instead of
            ' updating.
            Assert.Throws(Of Database.OutOfDateDatabaseException)(Sub() Database.ValidateDatabase())
            Database.DatabasePath = Path.Combine(_folder, "missing.smfdata")
            ' A path to no file and then no path at all each throw their own exception; with no
            ' path, table queries throw as well.
            Assert.Throws(Of Database.DatabaseMissingException)(Sub() Database.ValidateDatabase())
            Database.DatabasePath = Nothing
            Assert.Throws(Of Database.DatabaseNotSetException)(Sub() Database.ValidateDatabase())
            Await Assert.ThrowsAsync(Of Database.DatabaseNotSetException)(Function() Database.Supervisors.Query)
        Finally
            RemoveHandler Database.UpdatingDatabase, onUpdating
            RemoveHandler Database.UpdatedDatabase, onUpdated
        End Try
    End Function

    <Fact>
    Public Async Function CreateNewProject_LeavesOutTheListedTables() As Task
        Dim contractor As New Contractor(1, "Con", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Await Database.Contractors.Add(contractor)
        Await Database.Operators.Add(New [Operator]("Op", contractor))
        Await Database.ImportHistory.Add(New ImportHistoryEntry(Date.Today, New List(Of ImportedFileInfo)))
        Await Database.SetTimeZoneAsync(TimeZoneInfo.Utc)
        Dim sourcePath = Database.DatabasePath
        Dim destinationPath = Path.Combine(_folder, "new.smfdata")

        ' The new project is a copy of the source without the rows of the listed tables.
        Await Database.CreateNewProject(sourcePath, destinationPath, {"Contractors", "Machines", "ImportHistory"}.ToList)

        Database.DatabasePath = destinationPath
        Database.ValidateDatabase()
        Assert.Empty(Await Database.Contractors.Query)
        Assert.Empty(Await Database.ImportHistory.Query)
        ' The operator is kept although the contractor its row refers to is gone; events and the
        ' time zone are copied too.
        Assert.Equal("Op", (Await Database.Operators.Query).Single.Name)
        Assert.Equal(5, (Await Database.Events.Query).Count)
        Assert.Equal(TimeZoneInfo.Utc.Id, (Await Database.GetTimeZoneAsync).Id)
        Database.DatabasePath = sourcePath
        Assert.Single(Await Database.Contractors.Query)
    End Function

    <Fact>
    Public Async Function ImportManagementData_TakesTheOtherProjectsManagementTables() As Task
        Await Database.Supervisors.Add(New Supervisor(1, "Here", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Await Database.ImportedFiles.Add(New ImportedFile("kept.gsflogdb", 1))
        Dim projectPath = Database.DatabasePath
        Database.DatabasePath = Path.Combine(_folder, "other.smfdata")
        ' An empty name list gives a project with no events, holding only the management rows
        ' added next.
        Database.CreateNewDatabase(Database.DatabasePath, New List(Of String))
        Await Database.Supervisors.Add(New Supervisor(2, "There", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' The worksite refers to supervisor 2 through a Supervisor that holds only its ID.
        Await Database.Worksites.Add(New Worksite("Site", "South", New Supervisor(2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)))
        Await Database.EventsProfiles.Add(New ListProfile("P", {"Road"}.ToList))
        Dim otherPath = Database.DatabasePath
        Database.DatabasePath = projectPath

        ' The import replaces the management tables with the other project's: supervisor Here is
        ' gone rather than merged, the worksite keeps its link to There and the profile comes
        ' along, while ImportedFiles keeps its own row.
        Await Database.ImportManagementDataAsync(otherPath)

        Assert.Equal("There", (Await Database.Supervisors.Query).Single.Name)
        Assert.Equal("There", (Await Database.Worksites.Query).Single.Supervisor.Name)
        Assert.Equal("P", (Await Database.EventsProfiles.Query).Single.Name)
        Assert.Equal("kept.gsflogdb", (Await Database.ImportedFiles.Query).Single.FileName)
    End Function

End Class
