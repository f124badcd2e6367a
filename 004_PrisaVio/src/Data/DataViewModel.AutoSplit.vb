' Detects pauses in one machine's log for a single day and turns the pause streaks that fall in
' paid day events into day events. Log lines between start and end are loaded, trimmed to the
' day's calculated start and end, gap-filled, and marked as automatic pauses using the vibration
' or speed threshold from settings. Three merge passes then smooth that marking, and a cloned
' snapshot is kept after each stage for the optional debug window. The resulting events are
' matched against the existing events by time slot, and the day's events and statistics are
' written back to the database.
Imports EvneTia
Imports EvneTia.SQLite
Imports System.ComponentModel
Imports PrisaVio.Config

Namespace Data

Partial Public Class DataViewModel : Implements INotifyPropertyChanged

    ''' <summary>
    ''' Auto-extracts operator events from unmerged pause events based on empty pauses
    ''' </summary>
    Public Shared Async Function AutoSplitInterval(machine As LogMachine, start As Date, [end] As Date, Optional showDebugWindow As Boolean = False) As Task
        ' Only windows inside one calendar day are accepted, because the statistics and day events
        ' below are queried per date.
        If start.Date <> [end].Date Then Throw New ArgumentException("start.Date <> end.Date")
        ' When start is not at midnight, the window opens one second earlier, and that shifted
        ' start is also used by the containment test further down.
        If start.ToDecimalHours <> 0 Then start = start.AddSeconds(-1)

        Dim lines As List(Of ValvobexLogLine) = Await Database.QueryValvobexLogLinesAsync(machine, start, [end])
        Dim stat As ValvobexLogStatistics = Await Database.QueryStatistics(machine, start.Date)
        ' Without a calculated start and end for the day nothing is changed or saved.
        If stat.CalculatedStartTime Is Nothing OrElse stat.CalculatedEndTime Is Nothing Then Return
        lines = lines.Where(Function(l As ValvobexLogLine) l.TimeStamp >= stat.CalculatedStartTime.Value AndAlso l.TimeStamp <= stat.CalculatedEndTime.Value).ToList

        lines = ValvobexLogStatistics.FillGapsWithNoData(lines, stat.CalculatedStartTime.Value, stat.CalculatedEndTime.Value)

        If My.Settings.PauseDetectionType = PauseDetectionType.Vibration Then
            For Each line In lines
                If line.ShakePercent < My.Settings.MaximumPauseShakeThreshold Then line.FinalWorkType = "VALVOBEX_PAUSE_AUTO"
            Next
        ElseIf My.Settings.PauseDetectionType = PauseDetectionType.Speed Then
            ' On the first line lastLine is still Nothing, so GetSpeed receives Nothing there.
            Dim lastLine As ValvobexLogLine
            For Each line In lines
                If line.GetSpeed(lastLine) < My.Settings.MaximumPauseSpeedThreshold Then
                    line.FinalWorkType = "VALVOBEX_PAUSE_AUTO"
                End If
                lastLine = line
            Next
        Else
            ' Reached only after both queries have run, so an unsupported setting fails without
            ' writing anything.
            Throw New NotSupportedException
        End If

        Dim stack As New List(Of List(Of ValvobexLogLine))
        ' Each snapshot is taken with Clone so that the later passes, which work on lines, leave
        ' the earlier stages as they were for the debug window.
        stack.Add(lines.Select(Function(l) l.Clone).ToList) ' Bewerken/Opsplitsen

        ' The three passes run in this order with alternating predicates; 0.05 decimal hours is 3
        ' minutes, and the last pass uses the configured minimum pause length instead.
        ValvobexLogParser.MergeSmallGroups(lines, Function(s) s = "VALVOBEX_PAUSE_AUTO", 0.05)
        stack.Add(lines.Select(Function(l) l.Clone).ToList) ' Automatische pauzes

        ValvobexLogParser.MergeSmallGroups(lines, Function(s) s <> "VALVOBEX_PAUSE_AUTO", 0.05)
        stack.Add(lines.Select(Function(l) l.Clone).ToList) ' Werksituaties

        ValvobexLogParser.MergeSmallGroups(lines, Function(s) s = "VALVOBEX_PAUSE_AUTO", My.Settings.MinimumPauseLengthAsDecimalHours)
        stack.Add(lines.Select(Function(l) l.Clone).ToList) ' Pauzes (zoals het finaal zal worden)

        If showDebugWindow Then Call New WndSplitDebug(stack).ShowDialog()

        ' A pause that spans an operator or work-site change ends up as two separate groups.
        Dim groups = lines.GroupWhile(Function(l1, l2) l1.FinalWorkType = l2.FinalWorkType AndAlso l1.WorkSite = l2.WorkSite AndAlso l1.Operator = l2.Operator)
        Dim pauseGroups As List(Of IEnumerable(Of ValvobexLogLine)) = groups.Where(Function(g) g.First.FinalWorkType = "VALVOBEX_PAUSE_AUTO").ToList
        Dim dayEvents As List(Of ValvobexLogEvent) = Database.QueryValvobexLogEvents(machine, start.Date).ToList()

        ' Total duration before any insert, used only to print the difference to the console when
        ' an insert changes the sum; processing continues either way.
        Dim totalTime As Double = dayEvents.Sum(Function(e) e.EventIntervalAsDecimalHours)

        ' A pause streak is paid when one of its lines lies in a day event that is not marked unpaid.
        Dim paidStreaks As IEnumerable(Of IEnumerable(Of ValvobexLogLine)) = pauseGroups.Where(Function(g) g.Any(Function(l) dayEvents.Any(Function(e) If(e.IsApproved, True) AndAlso e.IsLineInEvent(l))))
        ' Each streak yields at most its first computed event, and streaks that produce none are
        ' dropped.
        Dim frames As List(Of ValvobexLogEvent) = (From groupedLines As IEnumerable(Of ValvobexLogLine) In paidStreaks Select ValvobexLogStatistics.ComputeEvents(groupedLines.ToList, Nothing, Nothing).FirstOrDefault).Where(Function(e) e IsNot Nothing).ToList

        If My.Settings.PaidUnpaidDependingOnPausesDetected Then
            For Each existingEvent In dayEvents
                ' An existing event that lies wholly inside the window and matches no detected
                ' pause is marked approved.
                If existingEvent.TimeStamp >= start AndAlso existingEvent.TimeStamp.AddHours(existingEvent.EventIntervalAsDecimalHours) <= [end] AndAlso
                        ValvobexLogEvent.FindEventWithSimilarTimeSlot(frames, existingEvent) Is Nothing Then
                    existingEvent.IsApproved = True
                End If
            Next

            For Each newEvent In frames
                Dim equivalentOriginalEvent As ValvobexLogEvent = ValvobexLogEvent.FindEventWithSimilarTimeSlot(dayEvents, newEvent)
                ' A detected pause that matches an existing event is not inserted; it only turns
                ' an undecided approval into False.
                If equivalentOriginalEvent IsNot Nothing Then
                    ' Overlap
                    If equivalentOriginalEvent.IsApproved Is Nothing Then equivalentOriginalEvent.IsApproved = False
                Else
                    ' New event!
                    newEvent.EventType = My.Resources.ToBeDetermined
                    newEvent.IsApproved = False
                    Dim dayEvents2 As List(Of ValvobexLogEvent) = ValvobexLogEvent.InsertEvent(dayEvents, newEvent)
                    If totalTime <> dayEvents2.Sum(Function(e) e.EventIntervalAsDecimalHours) Then
                        Console.WriteLine(totalTime - dayEvents2.Sum(Function(e) e.EventIntervalAsDecimalHours))
                    End If
                    dayEvents = dayEvents2
                End If
            Next
        Else
            ' Without the setting, approvals are left unchanged and only unmatched pauses are
            ' inserted, with their approval untouched.
            For Each newEvent In frames
                Dim equivalentOriginalEvent As ValvobexLogEvent = ValvobexLogEvent.FindEventWithSimilarTimeSlot(dayEvents, newEvent)
                If equivalentOriginalEvent Is Nothing Then
                    ' New event!
                    newEvent.EventType = My.Resources.ToBeDetermined
                    Dim dayEvents2 As List(Of ValvobexLogEvent) = ValvobexLogEvent.InsertEvent(dayEvents, newEvent)
                    If totalTime <> dayEvents2.Sum(Function(e) e.EventIntervalAsDecimalHours) Then
                        Console.WriteLine(totalTime - dayEvents2.Sum(Function(e) e.EventIntervalAsDecimalHours))
                    End If
                    dayEvents = dayEvents2
                End If
            Next
        End If

        Await Database.SetDayEvents(dayEvents.ToList)
        ' KeepEvents is set after the events are saved, and the statistics are then stored with
        ' it.
        stat.KeepEvents = True
        Await Database.UpdateStatistics({stat}.ToList)
    End Function
End Class

End Namespace
