' Edits logged machine events through modal dialogs owned by the view model's window and writes
' the results back to the database. Each public entry point returns without changing anything if
' its dialog is cancelled. Otherwise it changes event view models, sets KeepEvents on the
' statistics for the affected dates, persists everything and calls Refresh. EditEventsClient sets
' one client on many events and relies on SaveEditedEvents to persist them. SplitEvent cuts one
' database event in two at a chosen time.
Imports C1.WPF
Imports GMap.NET
Imports GMap.NET.WindowsPresentation
Imports NetTopologySuite.Geometries
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Data.DataViewModel
Imports PrisaVio.WPF
Imports System.ComponentModel
Imports System.Device.Location
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports ZXing
Imports ZXing.QrCode

Namespace Data
Partial Public Class DataViewModel
    Implements INotifyPropertyChanged

#Region "Public Methods"
    Async Function EditEventsClient(eventViewModels As List(Of ValvobexLogEventViewModel)) As Task
        Dim clients = Await GetEventClients()
        ' The dialog starts from the first event's client, so eventViewModels must not be empty or
        ' First throws.
        Dim wndEdit As New WndEditEventValue(My.Resources.Resources.Client, ResourcesHelper.LoadBitmapFromResource("client_small.png", Nothing), eventViewModels.First.Client, clients, True) With {.Owner = Me.Window}
        If Not wndEdit.ShowDialog Then Return
        For Each eventViewModel In eventViewModels
            eventViewModel.Client = wndEdit.Value
        Next
        Await SaveEditedEvents(eventViewModels)
    End Function

    ''' <summary>
    ''' Statistics are loaded once per distinct date, and dates with no statistics row are skipped.
    ''' Events are then written by concrete type: database events go to UpdateEvents and
    ''' time-adjustment events go to UpdateEventAdjustments, while any other view model type is not
    ''' saved.
    ''' </summary>
    Private Async Function SaveEditedEvents(eventViewModels As List(Of ValvobexLogEventViewModel)) As Task
        Dim statsList As New List(Of ValvobexLogStatistics)
        For Each dateItem In (From e In eventViewModels Select e.Date).Distinct
            Dim stat = Await Database.QueryStatistics(Me.Machine, dateItem)
            If stat IsNot Nothing Then
                stat.KeepEvents = True
                statsList.Add(stat)
            End If
        Next
        Await Database.UpdateStatistics(statsList)
        Await Database.UpdateEvents((From e In eventViewModels.OfType(Of ValvobexLogDatabaseEventViewModel) Select e.ValvobexLogEvent).ToList)
        Await Database.UpdateEventAdjustments((From e In eventViewModels.OfType(Of ValvobexLogTimeAdjustmentEventViewModel) Select e.ValvobexLogEventAdjustment).ToList)
        Await Refresh()
    End Function

    Async Function SplitEvent(valvobexLogEventViewModel As ValvobexLogDatabaseEventViewModel, hour As Double?) As Task
        Dim startTime As DateTime = valvobexLogEventViewModel.TimeStamp
        Dim endTime As DateTime = startTime.AddHours(valvobexLogEventViewModel.EventIntervalAsDecimalHours)
        Dim splitTime As DateTime
        ' The requested hour is used only if it lies strictly inside the event's span, in decimal
        ' hours of the day. Otherwise the default is the midpoint, so an event from 08:00 to 10:00
        ' is split at 09:00.
        If hour.HasValue AndAlso startTime.ToDecimalHours < hour.Value AndAlso hour.Value < endTime.ToDecimalHours Then
            splitTime = valvobexLogEventViewModel.Date.AddHours(hour.Value)
        Else
            splitTime = startTime.AddHours((endTime.ToDecimalHours - startTime.ToDecimalHours) / 2)
        End If

        Dim eventTypes = Await Database.QueryValvobexLogEventTypes(Me.Machine)
        Dim eventDefinitions = Await Database.Events.Query()

        ' The choices merge the defined event names with the types already logged for this
        ' machine. They are deduplicated and sorted alphabetically.
        Dim eventNames = (From e In eventDefinitions Select e.Name).Concat(eventTypes).Distinct.OrderBy(Function(e) e).ToList
        Dim originalEventType = valvobexLogEventViewModel.EventType
        Dim wndSplitEvent As New WndSplitEvent(startTime, splitTime, endTime, eventNames, valvobexLogEventViewModel.EventType) With {.Owner = Me.Window}
        If Not wndSplitEvent.ShowDialog Then Return
        ' The user may move the split point in the dialog, so its value replaces the computed
        ' default.
        splitTime = wndSplitEvent.SplitTime

        ' Both halves start with the original approval. A half changes only if its chosen type
        ' differs from the original and a matching definition exists, in which case its approval
        ' follows that definition's IsPaid.
        Dim event1IsApproved As Boolean? = valvobexLogEventViewModel.IsApproved
        Dim event2IsApproved As Boolean? = valvobexLogEventViewModel.IsApproved

        If wndSplitEvent.Event1 <> originalEventType Then
            Dim eventDefinition As [Event] = eventDefinitions.FirstOrDefault(Function(e) e.Name = wndSplitEvent.Event1)
            If eventDefinition IsNot Nothing Then event1IsApproved = eventDefinition.IsPaid
        End If
        If wndSplitEvent.Event2 <> originalEventType Then
            Dim eventDefinition As [Event] = eventDefinitions.FirstOrDefault(Function(e) e.Name = wndSplitEvent.Event2)
            If eventDefinition IsNot Nothing Then event2IsApproved = eventDefinition.IsPaid
        End If
        Dim comment = valvobexLogEventViewModel.Comment

        'Se hai dei commenti relativi al periodo dell'evento-padre maggiori dello splittime e inferiori alla fine dell'evento padre creando un evento figlio, li sposti a questo nuovo evento
        Dim comments = valvobexLogEventViewModel.ValvobexLogEvent.GetCommentsByTime
        ' Timed comments are divided at the split hour. Those before it stay on the original
        ' event, and those at or after it move to the new event, each group joined with ", ". If
        ' no timed comments come back, the new event gets a copy of the full original comment.
        If comments IsNot Nothing Then
            Dim commentEvent1 As New List(Of String)
            Dim commentEvent2 As New List(Of String)
            For Each singleComment In comments
                If singleComment.DecimalHour < splitTime.ToDecimalHours Then
                    commentEvent1.Add(singleComment.Comment)
                Else
                    commentEvent2.Add(singleComment.Comment)
                End If
            Next
            If commentEvent2.Any Then
                comment = String.Join(", ", commentEvent2)
            Else
                comment = ""
            End If
            If commentEvent1.Any Then
                valvobexLogEventViewModel.Comment = String.Join(", ", commentEvent1)
            Else
                valvobexLogEventViewModel.Comment = ""
            End If
        End If

        ' The new event starts at splitTime and takes the remaining duration. For example,
        ' 08:00–10:00 split at 09:30 gives the new event 0.5 h and leaves the original with 1.5 h.
        ' Its exclusion flag and metadata come from the original event.
        Dim newEvent As New ValvobexLogEvent(valvobexLogEventViewModel.MachineName, valvobexLogEventViewModel.MachineID, splitTime, wndSplitEvent.Event2, "", valvobexLogEventViewModel.Worksite, valvobexLogEventViewModel.Operator,
                                        valvobexLogEventViewModel.Client, (endTime - splitTime).TotalHours, event2IsApproved, comment, valvobexLogEventViewModel.ValvobexLogEvent.IsExcluded, valvobexLogEventViewModel.ValvobexLogEvent.Metadata)
        valvobexLogEventViewModel.EventIntervalAsDecimalHours = (splitTime - startTime).TotalHours
        valvobexLogEventViewModel.EventType = wndSplitEvent.Event1
        valvobexLogEventViewModel.IsApproved = event1IsApproved
        ' The shortened original and the new event are written together in one UpdateEvents call.
        Await Database.UpdateEvents({valvobexLogEventViewModel.ValvobexLogEvent, newEvent}.ToList)
        ' Only the original event's date is looked up, since the new event is created on the same
        ' date's timeline from splitTime onward.
        Dim stat = Await Database.QueryStatistics(Me.Machine, valvobexLogEventViewModel.Date)
        If stat IsNot Nothing Then
            stat.KeepEvents = True
            Await Database.UpdateStatistics({stat}.ToList)
        End If
        Await Refresh()
    End Function


#End Region

End Class
End Namespace
