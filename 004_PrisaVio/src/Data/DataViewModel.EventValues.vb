' Edits the comment on a set of log events and supplies sorted name lists of event types,
' worksites and operators. One prompt sets the comment on every selected event, marks each
' affected day's statistics with KeepEvents, saves database events and time adjustments through
' separate updates, then refreshes.
Imports Ookii.Dialogs.Wpf
Imports EvneTia.SQLite
Imports System.ComponentModel
Imports System.Security
Imports EvneTia
Imports System.Web

Namespace Data
Partial Public Class DataViewModel
    Implements INotifyPropertyChanged

    Public Async Function EditEventsComment(eventViewModels As List(Of ValvobexLogEventViewModel)) As Task
        ' The list must not be empty, since the dialog is prefilled from its first event only.
        Dim msg As New WPF.WndInputBox(My.Resources.Comment, Window.Title, eventViewModels.First.Comment, False) With {
            .Owner = Window
        }
        ' A dialog answered False returns before any event is changed.
        If msg.ShowDialog <> True Then Return

        For Each eventViewModel In eventViewModels
            eventViewModel.Comment = msg.Value
        Next eventViewModel

        ' Statistics are queried once per distinct date, so three events on two days cost two
        ' queries; a day without statistics is skipped.
        For Each eventDate In eventViewModels.Select(Function(e) e.Date).Distinct()
            Dim stats = Await Database.QueryStatistics(Machine, eventDate)
            If stats Is Nothing Then Continue For
            stats.KeepEvents = True
            Await Database.UpdateStatistics({stats}.ToList)
        Next

        ' Each event subtype is saved through its own update, and only when the selection contains
        ' it.
        Dim databaseEventViewModels = eventViewModels.OfType(Of ValvobexLogDatabaseEventViewModel).ToList
        If databaseEventViewModels.Any Then Await Database.UpdateEvents(databaseEventViewModels.Select(Function(e) e.ValvobexLogEvent).ToList)

        Dim timeAdjustmentViewModels = eventViewModels.OfType(Of ValvobexLogTimeAdjustmentEventViewModel).ToList
        If timeAdjustmentViewModels.Any Then Await Database.UpdateEventAdjustments(timeAdjustmentViewModels.Select(Function(e) e.ValvobexLogEventAdjustment).ToList)

        Await Refresh()

    End Function

    Private Async Function GetEventTypes() As Task(Of List(Of String))
        Dim typesVPC = Await Database.QueryValvobexLogEventTypes(Machine)
        Dim typesVP = Await Database.Events.Query
        ' Shared names and this machine's logged names are merged, deduplicated and sorted, so B,A
        ' plus A,C gives A,B,C.
        Return typesVP.Select(Function(e) e.Name).Concat(typesVPC).Distinct.OrderBy(Function(e) e).ToList
    End Function

    Private Async Function GetEventWorksites() As Task(Of List(Of String))
        Dim worksitesVPC = Await Database.QueryValvobexLogEventWorksites(Machine)
        Dim worksitesVP = Await Database.Worksites.Query
        Return worksitesVP.Select(Function(w) w.Name).Concat(worksitesVPC).Distinct.OrderBy(Function(e) e).ToList
    End Function

    Private Async Function GetEventOperators() As Task(Of List(Of String))
        Dim operatorsVPC = Await Database.QueryValvobexLogEventOperators(Machine)
        Dim operatorsVP = Await Database.Operators.Query
        Return operatorsVP.Select(Function(o) o.Name).Concat(operatorsVPC).Distinct.OrderBy(Function(e) e).ToList
    End Function

End Class
End Namespace
