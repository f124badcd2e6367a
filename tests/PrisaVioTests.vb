Imports System.Data.SQLite
Imports System.IO
Imports EvneTia
Imports EvneTia.SQLite
Imports Xunit

''' <summary>
''' The program's own code beneath its windows, run against a project made in a temp folder.
''' </summary>
<Collection("Database")>
Public Class PrisaVioTests
    Inherits ProjectTests


    <Fact>
    Public Async Function ImportHistoryLog_FlagsOnlyFilesOfApprovedOrFinalWeeks() As Task
        Dim day As New Date(2024, 5, 14)
        Dim weekStart = LogWeek.FromDate(day, DayOfWeek.Sunday, 0).Start
        Dim weekNumber = LogWeek.GetWeekNumberFromDate(weekStart, DayOfWeek.Sunday, 0)
        Dim files As New List(Of String)
        ' One machine per approbation, each with its week stored and one log of that week imported.
        For Each approbation As DbWeekApprobation In [Enum].GetValues(GetType(DbWeekApprobation))
            Dim machine As New LogMachine("M" & CInt(approbation), "Machine " & CInt(approbation))
            Database.UpdateDbWeek(New DbWeek(machine, weekStart.Year, weekNumber, False, approbation, Nothing, Nothing))
            files.Add($"{day:yyyy_MM_dd}_{machine.Name}_{machine.ID}.gsflogdb")
        Next
        files.Add("notes.txt")

        Await PrisaVio.ImportHistory.Log(files)

        Dim imported = (Await Database.ImportHistory.Query).Single.ImportedFiles
        Assert.Equal({"Machine 0", "Machine 1", "Machine 2", "Machine 3", "-"}, imported.Select(Function(f) f.MachineName))
        Assert.Equal({False, False, True, True, False}, imported.Select(Function(f) f.ImportedIntoApprovedWeek))
    End Function
End Class
