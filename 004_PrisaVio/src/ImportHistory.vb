''' <summary>
''' Records one import run by building a list of file results and saving it as a single timestamped
''' history entry. Stored weeks are loaded once and reused for every file. Each parsed file is
''' marked approved only if its date falls in an Approved or Final week of the same machine. Files
''' whose names cannot be parsed are stored with "-" as machine and not approved.
''' </summary>
Public Class ImportHistory
    Private Shared Function IsImportedIntoApprovedWeek(dbWeeks As List(Of EvneTia.DbWeek), machine As EvneTia.LogMachine, logDate As DateTime) As Boolean
        ' Only Approved or Final weeks of the same machine count.
        Dim approvedWeeks As IEnumerable(Of EvneTia.DbWeek) = dbWeeks.Where(Function(w) w.Machine.Equals(machine)).Where(Function(w) w.Approbation = EvneTia.DbWeekApprobation.Approved OrElse w.Approbation = EvneTia.DbWeekApprobation.Final)
        ' The week number and year both come from the week's start date, so a week crossing New
        ' Year counts under the year it starts in.
        Dim ld As EvneTia.LogWeek = EvneTia.LogWeek.FromDate(logDate, My.Settings.FirstDayOfWeek, 0)
        Dim y As Integer = ld.Start.Year
        Dim wn As Integer = EvneTia.LogWeek.GetWeekNumberFromDate(ld.Start, My.Settings.FirstDayOfWeek, 0)
        ' Year and week number must both match; a machine with no such weeks gives False.
        Return approvedWeeks.Any(Function(w) w.Year = y AndAlso w.WeekNumber = wn)
    End Function

    Public Shared Async Function Log(fileNames As List(Of String)) As Task
        Dim dbWeeks As List(Of EvneTia.DbWeek) = EvneTia.SQLite.Database.QueryDbWeeks()
        Dim files As New List(Of EvneTia.ImportedFileInfo)

        For Each fileName As String In fileNames
            Dim fileInfos As EvneTia.ValvobexLogFileInfo = EvneTia.ValvobexLogFileInfo.FromFileName(fileName)
            ' Unparseable names are still recorded rather than skipped.
            If fileInfos Is Nothing Then
                files.Add(New EvneTia.ImportedFileInfo(fileName, "-", False))
                Continue For
            End If
            Dim machineId As String = fileInfos.Machine.ID
            Dim machineName As String = fileInfos.Machine.Name
            Dim machine As New EvneTia.LogMachine(machineId, machineName)
            Dim approved As Boolean = IsImportedIntoApprovedWeek(dbWeeks, machine, fileInfos.Date)
            Dim info As New EvneTia.ImportedFileInfo(fileName, machineName, approved)
            files.Add(info)
        Next

        ' The timestamp is local time at the end of the loop.
        Dim entry As New EvneTia.ImportHistoryEntry(DateTime.Now, files)
        Await EvneTia.SQLite.Database.ImportHistory.Add(entry)
    End Function
End Class
