Imports System.Windows
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Processing


Namespace Management
Public Class ApplyEventsPaidUnpaidDefaultValuesTask
    Inherits ProcessingTask

    Public Sub New(ByVal callerWindow As Window)
        MyBase.New(callerWindow)
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ApplyPaidUnpaidDefaultValuesToEvents
        End Get
    End Property

    Protected Overrides Sub Validate()

    End Sub

    Protected Overrides Sub CleanUpAfterException()

    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        Dim userEvents = Await Database.Events.Query()
        Dim pairs As New Dictionary(Of String, Boolean)
        For Each evt As [Event] In userEvents
            ' Events with no paid/unpaid default are left out, so log events of that type keep a
            ' missing approval flag.
            If evt.IsPaid IsNot Nothing Then
                ' Keys are upper-cased and trimmed so event types match regardless of case or
                ' padding; a later event with the same key replaces the earlier value.
                pairs(evt.Name.ToUpper.Trim) = evt.IsPaid.Value
            End If
        Next
        Dim allMachines = Await Database.QueryLogMachines()
        Dim logEventsToUpdate As New List(Of ValvobexLogEvent)
        ' One progress step per machine, taken after all of its log events are scanned.
        Me.MaxNumberOfSteps = allMachines.Count
        For Each machine In allMachines
            Me.Status = machine.Name
            Dim logEvents As IEnumerable(Of ValvobexLogEvent) = Database.QueryValvobexLogEvents(machine)
            For Each logEvent As ValvobexLogEvent In logEvents
                Me.CancellationTokenSource.Token.ThrowIfCancellationRequested()
                ' Only missing flags are filled; existing approvals are never overwritten.
                If logEvent.IsApproved Is Nothing Then
                    Dim upperKey = If(logEvent.EventType, "").ToUpper.Trim
                    If pairs.ContainsKey(upperKey) Then
                        logEvent.IsApproved = pairs(upperKey)
                        logEventsToUpdate.Add(logEvent)
                    End If
                End If
            Next
            Me.PerformStep()
        Next
        ' Saved in one batch at the end, so a cancellation leaves the database unchanged.
        Await Database.UpdateEvents(logEventsToUpdate)
    End Function
End Class
End Namespace
