Imports System.Data.SQLite
Imports System.IO
Imports EvneTia
Imports EvneTia.SQLite
Imports Xunit

''' <summary>
''' The management windows' jobs from the table a window loads to the table its OK writes. The windows are WPF, so these make
''' the calls the windows make, in the same order.
''' </summary>
<Collection("Database")>
Public Class ManagementJobsTests
    Inherits ProjectTests


    Public Sub New()
        MyBase.New("Work", "Ditch")
    End Sub

    ''' <summary>
    ''' Imports a day of a machine's logs, half an hour of each work type in turn from 8:00.
    ''' </summary>
    Private Async Function ImportLogAsync(name As String, id As String, ParamArray workTypes As String()) As Task
        Dim rows = workTypes.SelectMany(Function(w, i) TestLogFiles.Run(name, id, New Date(2024, 5, 14, 13, 0, 0).AddMinutes(30 * i), 30, w))
        Dim file = TestLogFiles.WriteGsflogdb(Path.Combine(_folder, $"2024_05_14_{name}_{id}.gsflogdb"), rows)
        For Each result In ValvobexLogParser.ParseLogDBFile(file, TestLogFiles.TimeZone, New List(Of DbMachine))
            Await Database.ImportLogData(result, True)
        Next
    End Function

    <Fact>
    Public Async Function Machines_LogMachinesAndNewRowsAreSavedWithTheirContractor() As Task
        Await Database.Contractors.Add(New Contractor(1, "Forest Co", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Await ImportLogAsync("Grader 1", "11", "Work")

        ' WndMachines.LoadDataTable: no machine is stored yet, so the machines found in the logs are added with their IDs.
        Dim table = Await Database.QueryDbMachinesAsDataTable()
        table.Columns.Add("ID", GetType(String))
        For Each machine In (Await Database.QueryLogMachines).GroupBy(Function(m) m.Name)
            Dim r = table.NewRow
            r("Name") = machine.Key
            r("ID") = String.Join(",", machine.Select(Function(m) m.ID))
            r("Hidden") = False
            table.Rows.Add(r)
        Next
        ' The contractor combo box writes its LabeledItem's Item; a new row added in the grid has no ID.
        table.Rows.Find("Grader 1")("ContractorID") = (Await Database.Contractors.Query).Single.ID
        Dim added = table.DefaultView.AddNew
        added("Name") = "Spare"
        added("Hidden") = False
        added.EndEdit()
        table.AcceptChanges()
        Await Database.UpdateDbMachines(table)

        Dim machines = (Await Database.QueryDbMachines).OrderBy(Function(m) m.Name).ToList
        Assert.Equal({"Grader 1 Forest Co", "Spare "}, machines.Select(Function(m) $"{m.Name} {m.Contractor?.Name}"))
    End Function

    <Fact>
    Public Async Function HiddenMachines_TheCheckedLogMachineIsTheOneTheDownloadSkips() As Task
        Await ImportLogAsync("Grader 1", "11", "Work")
        Await ImportLogAsync("Truck 2", "22", "Work")

        ' WndHiddenMachines: one row per log machine; OK stores the checked rows as (name, ID).
        Dim checkedMachine = (Await Database.QueryLogMachines).Single(Function(m) m.Name = "Truck 2")
        Await Database.HiddenMachines.DeleteAllThenAdd({New HiddenMachine(checkedMachine.Name, checkedMachine.ID)}.ToList)

        Dim hidden = (Await Database.HiddenMachines.Query).Single
        Assert.Equal({"Truck 2", "22"}, {hidden.MachineName, hidden.MachineID})
    End Function

    <Fact>
    Public Async Function EventsPaidDefaults_FillOnlyTheLogEventsNotDecidedYet() As Task
        Await ImportLogAsync("Grader 1", "11", "Work", "Ditch", "Work")
        Dim decided = Database.QueryValvobexLogEvents(New LogMachine("11", "Grader 1")).Last
        decided.IsApproved = False
        Await Database.UpdateEvents({decided}.ToList)

        ' WndEvents: Work set to paid in the grid, Ditch left to be determined, then saved.
        Dim table = Await Database.Events.QueryDataTable
        table.Rows.Find("Work")("IsPaid") = True
        table.AcceptChanges()
        Await Database.Events.Update(table)

        ' ApplyEventsPaidUnpaidDefaultValuesTask.ExecuteProcessAsync.
        Dim pairs = (Await Database.Events.Query).Where(Function(ev) ev.IsPaid IsNot Nothing).ToDictionary(Function(ev) ev.Name.ToUpper.Trim, Function(ev) ev.IsPaid.Value)
        Dim toUpdate As New List(Of ValvobexLogEvent)
        For Each machine In Await Database.QueryLogMachines
            For Each logEvent In Database.QueryValvobexLogEvents(machine).Where(Function(le) le.IsApproved Is Nothing AndAlso pairs.ContainsKey(le.EventType.ToUpper.Trim))
                logEvent.IsApproved = pairs(logEvent.EventType.ToUpper.Trim)
                toUpdate.Add(logEvent)
            Next
        Next
        Await Database.UpdateEvents(toUpdate)

        Dim events = Database.QueryValvobexLogEvents(New LogMachine("11", "Grader 1"))
        Assert.Equal({"Work True", "Ditch ", "Work False"}, events.Select(Function(e) $"{e.EventType} {e.IsApproved}"))
    End Function
End Class
