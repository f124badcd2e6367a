' Provides batch editing of event type, worksite, operator and custom column values on selected
' log event view models. Each edit method gathers choices, shows a modal dialog owned by
' Me.Window, and returns with nothing changed unless the dialog is confirmed. It then writes the
' one new value into every event in the list and awaits SaveEditedEvents on that list.
Imports EvneTia
Imports Microsoft.Win32
Imports System.ComponentModel

Namespace Data
Partial Public Class DataViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Client names from the Clients table and from this machine's log events are merged,
    ''' deduplicated and sorted, so inputs ["B","A"] and ["A","C"] yield ["A","B","C"].
    ''' </summary>
    Private Async Function GetEventClients() As Task(Of List(Of String))
        Dim clients = Await EvneTia.SQLite.Database.QueryValvobexLogEventClients(Me.Machine)
        Dim devClients = Await EvneTia.SQLite.Database.Clients.Query
        Return (From client In devClients Select client.Name).Concat(clients).Distinct.OrderBy(Function(c) c).ToList
    End Function

    Public Async Function EditEventsType(eventViewModels As List(Of ValvobexLogEventViewModel)) As Task
        Dim types = Await GetEventTypes()
        ' The dialog is prefilled from the first selected event only, even when the selection
        ' holds differing types.
        Dim eventUI = New WndEditEventValue(My.Resources.Type, PrisaVio.WPF.ResourcesHelper.LoadBitmapFromResource("type_small.png", Nothing), eventViewModels.First.EventType, types, False)
        eventUI.Owner = Me.Window
        If Not eventUI.ShowDialog Then Exit Function
        Dim newType = eventUI.Value

        Dim events = Await EvneTia.SQLite.Database.Events.Query
        ' The chosen type is matched to an event definition by name; with no match, only EventType
        ' changes.
        Dim eventDefinition = events.FirstOrDefault(Function(ev) ev.Name = newType)
        For Each ev In eventViewModels
            ev.EventType = newType
            ' Approval is overwritten only for database-backed events and only when the matched
            ' definition's IsPaid has a value, so other events keep their current approval.
            If TypeOf ev Is ValvobexLogDatabaseEventViewModel AndAlso eventDefinition IsNot Nothing AndAlso eventDefinition.IsPaid IsNot Nothing Then
                ev.IsApproved = eventDefinition.IsPaid
            End If
        Next

        Await SaveEditedEvents(eventViewModels.Cast(Of ValvobexLogEventViewModel).ToList)
    End Function

    Public Async Function EditCustomColumn(eventViewModels As List(Of ValvobexLogEventViewModel), column As CustomColumn) As Task
        ' Only events with a value for this column are compared. The dialog opens with a value
        ' only when they all share one; mixed values open it empty.
        Dim vals = (From eventViewModel In eventViewModels Where eventViewModel.Metadata IsNot Nothing AndAlso eventViewModel.Metadata.ContainsKey(column.Name) Select eventViewModel.Metadata(column.Name) Distinct).ToList
        Dim val As Object = Nothing
        If vals.Count = 1 Then
            val = vals.Single
        End If
        Dim wnd = New WndEditCustomColumn(column, val)
        wnd.Owner = Me.Window
        If Not wnd.ShowDialog Then Exit Function
        Dim newVal = wnd.Value

        For Each eventViewModel In eventViewModels
            ' Events without metadata get a new dictionary so the assignment below cannot fail;
            ' existing entries for this column are overwritten for every event.
            If eventViewModel.Metadata Is Nothing Then eventViewModel.Metadata = New Dictionary(Of String, Object)
            eventViewModel.Metadata(column.Name) = newVal
        Next
        Await SaveEditedEvents(eventViewModels)
    End Function
    Public Async Function EditEventsWorksite(eventViewModels As List(Of ValvobexLogEventViewModel)) As Task
        Dim sites = Await GetEventWorksites()
        ' Same flow as the type edit, but no extra fields are derived from the chosen worksite.
        Dim eventUI = New WndEditEventValue(My.Resources.Worksite, PrisaVio.WPF.ResourcesHelper.LoadBitmapFromResource("worksite_small.png", Nothing), eventViewModels.First.Worksite, sites, True)
        eventUI.Owner = Me.Window
        If Not eventUI.ShowDialog Then Exit Function
        For Each eventViewModel In eventViewModels
            eventViewModel.Worksite = eventUI.Value
        Next

        Await SaveEditedEvents(eventViewModels)
    End Function
    Public Async Function EditEventsOperator(eventViewModels As List(Of ValvobexLogEventViewModel)) As Task
        Dim ops = Await GetEventOperators()
        ' The operator dialog is seeded from the first event, and the chosen value replaces the
        ' operator on all selected events.
        Dim eventUI = New WndEditEventValue(My.Resources._Operator, PrisaVio.WPF.ResourcesHelper.LoadBitmapFromResource("operator_small.png", Nothing), eventViewModels.First.[Operator], ops, True)
        eventUI.Owner = Me.Window
        If Not eventUI.ShowDialog Then Exit Function

        For Each eventViewModel In eventViewModels
            eventViewModel.[Operator] = eventUI.Value
        Next

        Await SaveEditedEvents(eventViewModels)
    End Function
End Class
End Namespace
