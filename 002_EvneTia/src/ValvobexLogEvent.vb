' Represents a machine log event as a start time plus a length in decimal hours, with descriptive
' fields, approval and exclusion flags and a free-text comment. That comment may hold time-tagged
' entries such as 07:30->text, which GetCommentsByTime parses into TimeComment values. InsertEvent
' uses those values to hand each entry to the right piece when it splits an event. InsertEvent
' takes a series and a new event, then trims, splits or drops each existing event the new one
' overlaps and returns the series sorted by start. FindEventWithSimilarTimeSlot and the two IsLine
' functions compare events and log lines against an event's time span.
Imports System.Text.RegularExpressions
Imports System.Math

Public Class ValvobexLogEvent
    ''' <summary>
    ''' One parsed comment entry: the time of day as a decimal hour, and the whole matched text
    ''' including its HH:mm-&gt; prefix. Joining these texts with ", " rebuilds the original comment
    ''' format.
    ''' </summary>
    Public Class TimeComment
        Public ReadOnly Property DecimalHour As Double
        Public ReadOnly Property Comment As String
        Public Sub New(ByVal decimalHour As Double, ByVal comment As String)
            Me.DecimalHour = decimalHour
            Me.Comment = comment
        End Sub
    End Class
    Public Property MachineName As String
    ''' <summary>
    ''' MachineID, TimeStamp and EventDescription are read-only and set only through their backing
    ''' fields in the constructor. The other properties may be changed later, as InsertEvent does
    ''' with Comment.
    ''' </summary>
    Public ReadOnly Property MachineID As String
    Public ReadOnly Property TimeStamp As Date
    Public Property EventType As String
    Public Property Worksite As String
    Public Property [Operator] As String
    Public Property Client As String
    Public ReadOnly Property EventDescription As String
    ''' <summary>
    ''' Length of the event in hours; the end time is always derived as TimeStamp plus this value.
    ''' </summary>
    Public Property EventIntervalAsDecimalHours As Double
    Public Property IsApproved As Boolean?
    Public Property Comment As String
    Public Property IsExcluded As Boolean
    Public Property Metadata As Dictionary(Of String, Object)

    Public Sub New(ByVal machineName As String, ByVal machineID As String, ByVal timeStamp As Date, ByVal eventType As String, _
                   ByVal eventDescription As String, ByVal worksite As String, ByVal [operator] As String, ByVal client As String, ByVal eventIntervalAsDecimalHours As Double, _
                   ByVal isApproved As Boolean?, ByVal comment As String, ByVal isExcluded As Boolean,
                   ByVal metadata As Dictionary(Of String, Object))
        Me.MachineName = machineName
        _MachineID = machineID
        _TimeStamp = timeStamp
        Me.EventType = eventType
        Me.Worksite = worksite
        Me.Operator = [operator]
        Me.Client = client
        _EventDescription = eventDescription
        Me.EventIntervalAsDecimalHours = eventIntervalAsDecimalHours
        Me.IsApproved = isApproved
        Me.Comment = comment
        Me.IsExcluded = isExcluded
        Me.Metadata = metadata
    End Sub

    ''' <summary>
    ''' Formats as name, date, start -&gt; end, length, type. For example, a start of 08:00:00 with
    ''' 1.5 hours gives an end of 09:30:00 and a length of 01:30:00.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0}: {1} {2} -> {3} : {4} : {5}", MachineName, TimeStamp.Date.ToString("yyyy-MM-dd"), TimeStamp.ToString("HH:mm:ss"), TimeStamp.AddHours(EventIntervalAsDecimalHours).ToString("HH:mm:ss"), System.TimeSpan.FromHours(EventIntervalAsDecimalHours).ToString(), EventType)
    End Function

    Public Function GetCommentsByTime() As List(Of TimeComment)
        ' Each match starts at an HH:mm-> tag and lazily runs up to the next ", HH:mm->" or the
        ' end of the text. Text before the first tag is not captured, and a Nothing comment is
        ' treated as empty.
        Dim commentMatches As MatchCollection = Regex.Matches(If(Me.Comment, ""), "(\d\d:\d\d)->.+?(?=, \d\d:\d\d->|$)")
        If commentMatches.Count > 0 Then
            Dim results As New List(Of TimeComment)
            For Each cm As Match In commentMatches.OfType(Of Match)
                Dim timeString As String = cm.Groups(1).Value
                ' For example, "08:15" gives 8 + 15/60 = 8.25.
                Dim decimalHour As Double = Integer.Parse(timeString.Substring(0, 2)) + Integer.Parse(timeString.Substring(3, 2)) / 60.0
                results.Add(New TimeComment(decimalHour, cm.Value))
            Next
            Return results
        Else
            ' With no tagged entries the result is Nothing, not an empty list, and callers test
            ' for that.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Identify denne, anden event, der ligger tæt på start og sluttidspunkt (hvad er kriteriet?)
    ''' Hvad hvis flere?
    ''' </summary>
    Public Shared Function FindEventWithSimilarTimeSlot(events As IEnumerable(Of ValvobexLogEvent), newEvent As ValvobexLogEvent) As ValvobexLogEvent
        ' Returns the first event whose start is within 5 minutes of the new one and whose length
        ' differs by less than 5/60 hour. It returns Nothing when none qualifies.
        Return events.FirstOrDefault(Function(e)
                                         Return Abs((newEvent.TimeStamp - e.TimeStamp).TotalMinutes) < 5 AndAlso Abs(newEvent.EventIntervalAsDecimalHours - e.EventIntervalAsDecimalHours) < 5 / 60
                                     End Function)
    End Function

    ''' <summary>
    ''' Indsæt ny event i seriel
    ''' </summary>
    Public Shared Function InsertEvent(events As IEnumerable(Of ValvobexLogEvent), newEvent As ValvobexLogEvent) As List(Of ValvobexLogEvent)
        Dim result As New List(Of ValvobexLogEvent)
        Dim newStartTime As Date = newEvent.TimeStamp
        Dim newEndTime As Date = newStartTime.AddHours(newEvent.EventIntervalAsDecimalHours)
        ' Builds a new list; events that the new event fully covers are left out of it entirely.
        For Each e As ValvobexLogEvent In events
            'Split af eventer, der overlapper med den nye event
            Dim existingStartTime As Date = e.TimeStamp
            Dim existingEndTime As Date = existingStartTime.AddHours(e.EventIntervalAsDecimalHours)
            Dim comments As List(Of TimeComment) = e.GetCommentsByTime
            ' The new event covers e fully when it starts at or before e's start and ends at or
            ' after e's end. Only events not covered that way get past this test.
            If newStartTime > existingStartTime OrElse newEndTime < existingEndTime Then
                ' New event overlaps the front of e: only the tail from the new end to e's old end
                ' is kept. Comments before the new end move to the new event.
                If newStartTime <= existingStartTime AndAlso newEndTime > existingStartTime AndAlso newEndTime < existingEndTime Then
                    'Fyld ind efter den nye event
                    Dim comment As String = e.Comment
                    If comments IsNot Nothing Then
                        newEvent.Comment = String.Join(", ", comments.Where(Function(c) c.DecimalHour < newEndTime.ToDecimalHours).Select(Function(c) c.Comment))
                        comment = String.Join(", ", comments.Where(Function(c) c.DecimalHour >= newEndTime.ToDecimalHours).Select(Function(c) c.Comment))
                    End If
                    ' The remaining piece reuses e's fields; its Metadata is the same dictionary
                    ' object, not a copy.
                    Dim nextEvent As New ValvobexLogEvent(e.MachineName, e.MachineID, newEndTime, e.EventType, e.EventDescription, e.Worksite, e.Operator, e.Client, (existingEndTime - newEndTime).TotalHours, e.IsApproved, comment, e.IsExcluded, e.Metadata)
                    result.Add(nextEvent)
                ElseIf newStartTime > existingStartTime AndAlso newStartTime < existingEndTime AndAlso newEndTime >= existingEndTime Then
                    'Fyld ind mellem eksisterende start og  ny event
                    Dim comment As String = e.Comment
                    If comments IsNot Nothing Then
                        newEvent.Comment = String.Join(", ", comments.Where(Function(c) c.DecimalHour >= newStartTime.ToDecimalHours).Select(Function(c) c.Comment))
                        comment = String.Join(", ", comments.Where(Function(c) c.DecimalHour < newStartTime.ToDecimalHours).Select(Function(c) c.Comment))
                    End If
                    Dim splitEvent As New ValvobexLogEvent(e.MachineName, e.MachineID, existingStartTime, e.EventType, e.EventDescription, e.Worksite, e.Operator, e.Client, newStartTime.Subtract(existingStartTime).TotalHours, e.IsApproved, comment, e.IsExcluded, e.Metadata)
                    result.Add(splitEvent)
                ElseIf newStartTime > existingStartTime AndAlso newStartTime < existingEndTime AndAlso newEndTime > existingStartTime AndAlso newEndTime < existingEndTime Then
                    'Ny event inde i allerede eksisterende, man skal splittes i 3 dele. Bevar kommentarerne i korrekt tidsmæssig orden
                    Dim commentsFirstEvent As String = e.Comment
                    Dim commentsThirdEvent As String = e.Comment
                    If comments IsNot Nothing Then
                        newEvent.Comment = String.Join(", ", comments.Where(Function(c) c.DecimalHour >= newStartTime.ToDecimalHours AndAlso c.DecimalHour < newEndTime.ToDecimalHours).Select(Function(c) c.Comment))
                        commentsFirstEvent = String.Join(", ", comments.Where(Function(c) c.DecimalHour < newStartTime.ToDecimalHours).Select(Function(c) c.Comment))
                        commentsThirdEvent = String.Join(", ", comments.Where(Function(c) c.DecimalHour >= newEndTime.ToDecimalHours).Select(Function(c) c.Comment))
                    End If
                    Dim firstEvent As New ValvobexLogEvent(e.MachineName, e.MachineID, existingStartTime, e.EventType, e.EventDescription, e.Worksite, e.Operator, e.Client, (newStartTime - existingStartTime).TotalHours, e.IsApproved, commentsFirstEvent, e.IsExcluded, e.Metadata)
                    Dim thirdEvent As New ValvobexLogEvent(e.MachineName, e.MachineID, newEndTime, e.EventType, e.EventDescription, e.Worksite, e.Operator, e.Client, (existingEndTime - newEndTime).TotalHours, e.IsApproved, commentsThirdEvent, e.IsExcluded, e.Metadata)
                    result.Add(firstEvent)
                    result.Add(thirdEvent)
                Else
                    ' No overlap, so e is kept as it is.
                    result.Add(e)
                End If
            End If
        Next
        result.Add(newEvent)
        ' Sorting by start restores time order after the pieces and the new event have been
        ' appended.
        Return result.OrderBy(Function(e) e.TimeStamp).ToList
    End Function

    ''' <summary>
    ''' True hvis linjens tidspunkt ligger inden for eventens start og sluttidspunkt
    ''' </summary>
    Public Function IsLineInEvent(ByVal gsflogLine As ValvobexLogLine)
        ' Both bounds are inclusive, so a line stamped exactly at the event's end counts as
        ' inside.
        Return Me.TimeStamp <= gsflogLine.TimeStamp AndAlso Not gsflogLine.TimeStamp > Me.TimeStamp.AddHours(Me.EventIntervalAsDecimalHours)
    End Function
    ''' <summary>
    ''' True hvis linjens tidspunkt ligger efter eventens sluttidspunkt
    ''' </summary>
    Public Function IsLineAfterEvent(ByVal gsflogLine As ValvobexLogLine)
        ' Strictly after the end; a line exactly at the end is in the event and not after it.
        Return Me.TimeStamp.AddHours(Me.EventIntervalAsDecimalHours) < gsflogLine.TimeStamp
    End Function

End Class
