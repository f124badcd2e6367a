' Applies user edits to logged events and manual time adjustments for the current Machine, then
' reloads the view through Refresh. Excluding events flips each event's flag, re-reads the
' statistics of the days involved and saves statistics and events together. Adjustment edits go
' through a modal dialog owned by Window, where a zero interval means "none". Each method awaits
' all of its database writes before Refresh, so the reload sees the changes.
Imports System.ComponentModel
Imports c1.WPF
Imports EvneTia
Imports EvneTia.SQLite

Namespace Data
Partial Public Class DataViewModel
    Implements INotifyPropertyChanged

#Region "Methods"
    ''' <summary>
    ''' This acts as a toggle: if every given event is already excluded, they are included again
    ''' whatever isExcluded says. An empty list passes All, so nothing changes except a refresh.
    ''' </summary>
    Public Async Function SetEventsExcluded(ByVal valvobexLogEventViewModels As List(Of ValvobexLogDatabaseEventViewModel), ByVal isExcluded As Boolean) As Task
        'check if all events are already excluded
        If valvobexLogEventViewModels.All(Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Excluded) Then
            'if all events are already excluded, include them again (set excluded to false)
            isExcluded = False
        End If

        For Each eventViewModel In valvobexLogEventViewModels
            eventViewModel.ValvobexLogEvent.IsExcluded = isExcluded
        Next

        Dim valvobexDayStatisticsList As New List(Of ValvobexLogStatistics)

        ' Statistics are queried once per distinct event date, so five events spread over two days
        ' give two queries. Days with no stored statistics are skipped.
        For Each day As Date In valvobexLogEventViewModels.Select(Function(e) e.Date).Distinct()
            Dim valvobexDayStatistics As ValvobexLogStatistics = Await EvneTia.SQLite.Database.QueryStatistics(Machine, day)

            If valvobexDayStatistics IsNot Nothing Then
                valvobexDayStatistics.KeepEvents = True

                valvobexDayStatisticsList.Add(valvobexDayStatistics)
            End If
        Next

        'update statistics
        Await Database.UpdateStatistics(valvobexDayStatisticsList)

        'update events
        Await Database.UpdateEvents(valvobexLogEventViewModels.Select(Function(v) v.ValvobexLogEvent).ToList)

        Await Refresh()
    End Function

    Public Async Function AddAdjustment(ByVal day As Date) As Task
        ' The dialog starts at zero, so cancelling it or leaving it at zero adds nothing.
        Dim wndAdjustment As New PrisaVio.Data.Day.WndAdjustment(TimeSpan.Zero)
        wndAdjustment.Owner = Window

        If wndAdjustment.ShowDialog() = False OrElse wndAdjustment.Adjustment = TimeSpan.Zero Then
            Return
        End If

        'add adjustment
        Await Database.AddEventAdjustments(New ValvobexLogEventAdjustment() _
                {New ValvobexLogEventAdjustment(-1, Machine.ID, Machine.Name, day, wndAdjustment.Adjustment.TotalHours, My.Resources.Adjustment, Nothing, Nothing, Nothing, Nothing, Nothing)}.ToList)

        Await Refresh()
    End Function

    Public Async Function ModifyAdjustment(ByVal valvobexLogEventAdjustment As ValvobexLogEventAdjustment) As Task
        ' The dialog opens with the stored decimal hours, so 1.5 is shown as 1:30.
        Dim wndAdjustment As New PrisaVio.Data.Day.WndAdjustment(TimeSpan.FromHours(valvobexLogEventAdjustment.EventIntervalAsDecimalHours))
        wndAdjustment.Owner = Window

        If wndAdjustment.ShowDialog() = False Then Return

        ' A zero interval removes the adjustment instead of storing zero hours.
        If wndAdjustment.Adjustment = TimeSpan.Zero Then
            Await Database.DeleteEventAdjustments(New ValvobexLogEventAdjustment() {valvobexLogEventAdjustment}.ToList)
        Else
            valvobexLogEventAdjustment.EventIntervalAsDecimalHours = wndAdjustment.Adjustment.TotalHours
            Await Database.UpdateEventAdjustments(New ValvobexLogEventAdjustment() {valvobexLogEventAdjustment}.ToList)
        End If

        Await Refresh()
    End Function

    Public Async Function DeleteAdjustments(ByVal valvobexLogEventAdjustments As List(Of ValvobexLogEventAdjustment)) As Task
        Await Database.DeleteEventAdjustments(valvobexLogEventAdjustments)

        Await Refresh()
    End Function

#End Region 'Methods

End Class
End Namespace
