Imports System.Windows
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Processing

''' <summary>
''' Exports every week of every machine that has data to the portal, one week after another, the way
''' Data.Commands.ExportToPortailVALVOBEXCommand exports the week on screen.
''' </summary>
Public Class BatchExportToPortailTask
    Inherits ProcessingTask

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ExportationDesDonnées
        End Get
    End Property

    Public Sub New(callerWindow As Window)
        MyBase.New(callerWindow)
        IsMultiProgress = True
    End Sub

    Protected Overrides Sub Validate()
        ' Lower-cased so the administrator account is refused whatever its letter case.
        If My.Settings.PortailVALVOBEXUsername.ToLower = "admin@portal.example" Then
            Throw New ApplicationException("Impossible d'exporter les données vers le portail en utilisant le compte admin@portal.example")
        End If
    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        Status = My.Resources.ExportationDesDonnées

        Dim tz = Await Database.GetTimeZoneAsync()
        Dim dbMachines = Await Database.QueryDbMachines()

        ' The weeks that hold at least one day of data, machine by machine.
        Dim machineWeeks As New List(Of (Machine As LogMachine, Week As LogWeek))
        For Each machine In Await Database.QueryLogMachines()
            Dim dates = Await Database.QueryDates(machine)
            machineWeeks.AddRange(dates.Select(Function(d) LogWeek.FromDate(d, My.Settings.FirstDayOfWeek, My.Settings.WeekNumberAjustment)).Distinct.Select(Function(w) (machine, w)))
        Next

        MaxNumberOfSteps = machineWeeks.Count
        ResetStep()

        Await PortailVALVOBEXManager.SetWorkEventSettings(False)

        For Each machineWeek In machineWeeks
            CancellationTokenSource.Token.ThrowIfCancellationRequested()
            Dim machine = machineWeek.Machine
            Dim week = machineWeek.Week
            SubStatus = $"{machine.Name} {week.Label}"

            ' Events that are not excluded, and every adjustment of the week.
            Dim logEvents = week.Days.SelectMany(Function(day) Database.QueryValvobexLogEvents(machine, day)).Where(Function(e) Not e.IsExcluded).ToList
            Dim adjustments = week.Days.SelectMany(Function(day) Database.QueryValvobexLogEventAdjustments(machine, day)).ToList
            ' The stored week is keyed as ReportManager reads it; a week never stored is not approved.
            Dim year = week.Start.Year
            Dim weekNumber = LogWeek.GetWeekNumberFromDate(week.Start, My.Settings.FirstDayOfWeek, 0)
            Dim dbWeek = If(Await Database.QueryDbWeek(machine, year, weekNumber), New DbWeek(machine, year, weekNumber, False, DbWeekApprobation.NotApproved, Nothing, Nothing))
            Dim dbMachine = dbMachines.FirstOrDefault(Function(m) m.Name = machine.Name)

            Await PortailVALVOBEXManager.ExportValvobexLogEvents(logEvents, adjustments, dbWeek, dbMachine, week.Days.First, week.Days.Last.AddDays(1).AddSeconds(-1), tz, False)
            PerformStep()
        Next
    End Function

    Protected Overrides Sub CleanUpAfterException()
    End Sub

End Class
