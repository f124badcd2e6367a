' Merges a set of log events into their earliest one, resets a day by reparsing its stored log
' lines, and splits a time range by activity level. MergeEvents lets the user choose which
' attribute set survives when the events differ. It asks for confirmation when operators or
' worksites differ, then passes the merged event and the remaining events to
' Database.UpdateEvents. Finally it sets KeepEvents on that day's statistics, and ResetDay clears
' that flag before re-importing. MergeEvents, ResetDay and the dialog path end with Refresh so the
' view reloads.
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Input
Imports C1.WPF.DataGrid
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Config
Imports PrisaVio.WPF

Namespace Data
Partial Public Class DataViewModel
    Implements INotifyPropertyChanged

    Public Async Function MergeEvents(eventViewModels As List(Of ValvobexLogDatabaseEventViewModel)) As Task
        Dim events = eventViewModels.Select(Function(e) e.ValvobexLogEvent).ToList
        ' First throws on an empty list, so callers must pass at least one event. The attributes
        ' come from this first event unless the comparer finds more than one distinct set.
        Dim mergeEvent = events.First

        Dim distinctItems = eventViewModels.Distinct(New ValvobexLogEventAttributesEqualityComparer)
        Dim distinctItemsCount = distinctItems.Count

        If distinctItemsCount > 1 Then
            Dim distinctObjects = distinctItems.ToList
            Dim attributesWindow = New WndChooseAttributes(distinctObjects)
            attributesWindow.Owner = Window
            ' ShowDialog returns a nullable Boolean, so a cancelled or closed window ends the
            ' merge before anything is written.
            If Not attributesWindow.ShowDialog Then Exit Function
            mergeEvent = attributesWindow.SelectedEventViewModel.ValvobexLogEvent
        End If

        Dim distinctOperatorsCount = eventViewModels.Select(Function(e) e.Operator).Distinct.Count
        If distinctOperatorsCount > 1 Then
            If MessageBox.Show(Window,
                               My.Resources.EventsToMergeNotSameOperator,
                               My.Resources.Merge,
                               MessageBoxButton.YesNo,
                               MessageBoxImage.Information) = MessageBoxResult.No Then
                Exit Function
            End If
        End If

        Dim distinctWorksiteCount = eventViewModels.Select(Function(e) e.Worksite).Distinct.Count
        If distinctWorksiteCount > 1 Then
            If MessageBox.Show(Window,
                               My.Resources.EventsToMergeNotSameWorksite,
                               My.Resources.Merge,
                               MessageBoxButton.YesNo,
                               MessageBoxImage.Information) = MessageBoxResult.No Then
                Exit Function
            End If
        End If

        ' The earliest event by TimeStamp is kept and gets the summed hours, for example 0.5 and
        ' 1.25 give 1.75. Its attributes are copied from mergeEvent, which may be a different
        ' event.
        Dim firstEvent = events.OrderBy(Function(e) e.TimeStamp).First
        firstEvent.EventIntervalAsDecimalHours = eventViewModels.Sum(Function(e) e.EventIntervalAsDecimalHours)
        firstEvent.EventType = mergeEvent.EventType
        firstEvent.IsApproved = mergeEvent.IsApproved
        firstEvent.IsExcluded = mergeEvent.IsExcluded
        firstEvent.Operator = mergeEvent.Operator
        firstEvent.Worksite = mergeEvent.Worksite
        firstEvent.Client = mergeEvent.Client
        Dim Delimiter = ", "
        ' Comments are trimmed, and null or blank ones are dropped before joining. For example, "
        ' a", Nothing and "b " become "a, b".
        firstEvent.Comment = String.Join(Delimiter, eventViewModels.Select(Function(e) If(e.Comment, "").Trim).Where(Function(e) Not String.IsNullOrEmpty(e)))
        Dim otherEvents = events.Except({firstEvent}).ToList
        Await Database.UpdateEvents({firstEvent}.ToList, otherEvents)

        ' Statistics are looked up by the date of the first view model passed in, not the earliest
        ' event. KeepEvents is only set when statistics exist for that date.
        Dim stats = Await Database.QueryStatistics(Machine, eventViewModels.First.Date)
        If stats IsNot Nothing Then
            stats.KeepEvents = True
            Await Database.UpdateStatistics({stats}.ToList)
        End If

        Await Refresh()
    End Function


    Public Async Function ResetDay(day As Date) As Task
        Dim stats = Await Database.QueryStatistics(Machine, day)
        ' Clears the merge flag and the extra-time and approval fields before the day's raw log
        ' lines are parsed and imported again.
        stats.KeepEvents = False
        stats.AdditionalTime = Nothing
        stats.ApprovedBy = Nothing
        stats.AdditionalTimeComment = Nothing
        Await Database.UpdateStatistics({stats}.ToList)
        Dim logLines = Await Database.QueryValvobexLogLinesAsync(Machine, day)
        Dim parseResult = ValvobexLogParser.ParseLogLines(logLines, DbMachine)
        ' Copies the existing day comment into the freshly parsed statistics, so importing them
        ' carries it over.
        parseResult.Statistics.Comment = stats.Comment
        Await Database.ImportLogData(parseResult, False)
        If My.Settings.AutoSplitDayOnImport Then
            Await AutoSplitInterval(Machine, day, False)
        End If
        Await Refresh()
    End Function

    Public Async Function ShowAutoSplitIntervalDialog(start As DateTime, [end] As DateTime) As Task
        Dim dialog As New WndAutoSplitSettings() With {
            .Title = My.Resources.SplitByActivityLevel,
            .Icon = ResourcesHelper.LoadBitmapFromResource("split_activity_level_small.png", Nothing),
            .Owner = Window
                }
        If Not dialog.ShowDialog Then Exit Function
        ' The wait cursor is reset in Finally, so a failed split does not leave it stuck.
        Mouse.OverrideCursor = Cursors.Wait
        Try
            ' Holding left Ctrl at this moment turns on the debug window for the split.
            Await AutoSplitInterval(Machine, start, [end], Keyboard.IsKeyDown(Key.LeftCtrl))
            Await Refresh()
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Function

    Public Shared Async Function AutoSplitInterval(machine As LogMachine, day As Date, Optional showDebugWindow As Boolean = False) As Task
        ' The range runs to one millisecond before 24 hours later, so a midnight date covers
        ' 00:00:00.000 to 23:59:59.999.
        Await AutoSplitInterval(machine, day, day.AddHours(24).AddMilliseconds(-1), showDebugWindow)
    End Function

End Class
End Namespace
