' Turns a day's log lines into a start time, an end time and a list of work events.
' ComputeStatistics takes machine, name and day from the first line and either fixes the range for
' a 24-hour machine or finds each end by sliding a five-minute window of lines inward from that
' end of the day. The result also carries user-editable fields that raise PropertyChanged.
' ComputeEvents keeps the lines inside that start/end range, fills long gaps with synthetic
' no-data lines, groups neighbouring lines into events and folds pause events into the event after
' them. ComputeTotalDistance and ComputeAverageSpeed work on any run of lines with coordinates,
' and GroupWhile is the helper that cuts a sequence into runs of matching neighbours.
Imports System.ComponentModel
Imports System.Device.Location

Public Class ValvobexLogStatistics
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Value that FillGapsWithNoData places in the lines it invents for gaps in the log.
    ''' </summary>
    Public Const NO_DATA_WORK_TYPE As String = "VALVOBEX_NO_DATA"
    ''' <summary>
    ''' Event type that ProcessPausedEvents merges into the event after it instead of keeping it as
    ''' its own event.
    ''' </summary>
    Private Const EVENT_TYPE_TO_BACKFILL As String = "VALVOBEX_PAUSE"

    ''' <summary>
    ''' Pause or end of day threshold. Percentage of ShakeValue that have to be above 0 to consider a pause
    ''' </summary>
    Friend Const PAUSE_SHAKE_THRESHOLD As Integer = 15

    ''' <summary>
    ''' Median ShakePercent a window must exceed for CalculateEndTime to accept it; lower than
    ''' PAUSE_SHAKE_THRESHOLD, which CalculateStartTime uses, so less shaking is enough to mark the
    ''' end of the day.
    ''' </summary>
    Friend Const END_TIME_SHAKE_THRESHOLD As Integer = 5
    ''' <summary>
    ''' Interval between two log lines
    ''' </summary>
    Public Const LOG_FILE_LINE_INTERVAL_IN_SECONDS As Integer = 12

    ''' <summary>
    ''' One twelfth of an hour, i.e. five minutes: neighbouring lines further apart than this get
    ''' synthetic no-data lines between them.
    ''' </summary>
    Private Const INTERVAL_BEFORE_CONSIDERED_AS_NO_DATA As Double = 0.08333333333333333
    ''' <summary>
    ''' Also five minutes: the width of the sliding window that CalculateStartTime and
    ''' CalculateEndTime inspect, and the gap that resets it.
    ''' </summary>
    Private Const TIME_INTERVAL_CONSIDERED_FOR_START_END_TIME As Double = 0.08333333333333333
    Public ReadOnly Property MachineID As String
    Public Property MachineName As String
    Public ReadOnly Property [Date] As Date
    ''' <summary>
    ''' This is the calculated start time. Do not modify this value, otherwise modifications will be overwritten
    ''' </summary>
    Public ReadOnly Property CalculatedStartTimeAsDecimalHours As Double?

    ''' <summary>
    ''' Actual calculated start time of the machine
    ''' </summary>
    Public ReadOnly Property CalculatedStartTime As DateTime?
        Get
            If Not CalculatedStartTimeAsDecimalHours.HasValue Then Return Nothing
            ' Adds the decimal hours to the day, e.g. 7.5 becomes 07:30 on Date; Nothing when no
            ' start was found.
            Return [Date].AddHours(CalculatedStartTimeAsDecimalHours.Value)
        End Get
    End Property

    ''' <summary>
    ''' This is the calculated end time. Do not modify this value, otherwise modifications will be overwritten
    ''' </summary>
    Public ReadOnly Property CalculatedEndTimeAsDecimalHours As Double?

    ''' <summary>
    ''' Actual calculated end time of the machine
    ''' </summary>
    Public ReadOnly Property CalculatedEndTime As DateTime?
        Get
            If Not CalculatedEndTimeAsDecimalHours.HasValue Then Return Nothing
            ' Same conversion as CalculatedStartTime, e.g. 23.99 gives 23:59:24.
            Return [Date].AddHours(CalculatedEndTimeAsDecimalHours.Value)
        End Get
    End Property

    ''' <summary>
    ''' Time added by user
    ''' </summary>
    Private _additionalTime As Double?

    Public Property AdditionalTime As Double?
        Get
            Return _additionalTime
        End Get
        Set
            _additionalTime = Value
            ' Only the user-editable properties raise PropertyChanged; the calculated times and
            ' machine data are read-only and never notify.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AdditionalTime)))
        End Set
    End Property

    ''' <summary>
    ''' Additional time data entry
    ''' </summary>
    Private _additionalTimeComment As String

    Public Property AdditionalTimeComment As String
        Get
            Return _additionalTimeComment
        End Get
        Set
            _additionalTimeComment = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AdditionalTimeComment)))
        End Set
    End Property

    ''' <summary>
    ''' Holds a user comment relative to the corresponding log
    ''' </summary>
    Private _comment As String

    Public Property Comment As String
        Get
            Return _comment
        End Get
        Set
            _comment = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Comment)))
        End Set
    End Property

    Private _approvedBy As String

    ''' <summary>
    ''' Holds the name of the user who approved the log
    ''' </summary>
    Public Property ApprovedBy As String
        Get
            Return _approvedBy
        End Get
        Set
            _approvedBy = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ApprovedBy)))
        End Set
    End Property

    Private _keepEvents As Boolean

    Public Property KeepEvents As Boolean
        Get
            Return _keepEvents
        End Get
        Set
            _keepEvents = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(KeepEvents)))
        End Set
    End Property

    ''' <summary>
    ''' Start and end are decimal hours from midnight of [date]. The optional fields go through
    ''' their property setters, so PropertyChanged fires here, but no handler can be attached yet.
    ''' </summary>
    Public Sub New(machineID As String,
                   machineName As String,
                   [date] As Date,
                   startTimeAsDecimalHours As Double?,
                   endTimeAsDecimalHours As Double?,
                   Optional additionalTime As Double? = Nothing,
                   Optional AdditionalTimeComment As String = Nothing,
                   Optional comment As String = Nothing,
                   Optional approvedBy As String = Nothing,
                   Optional keepEvents As Boolean = False)
        Me.MachineID = machineID
        Me.MachineName = machineName
        Me.Date = [date]
        Me.CalculatedStartTimeAsDecimalHours = startTimeAsDecimalHours
        Me.CalculatedEndTimeAsDecimalHours = endTimeAsDecimalHours
        Me.AdditionalTime = additionalTime
        Me.AdditionalTimeComment = AdditionalTimeComment
        Me.Comment = comment
        Me.ApprovedBy = approvedBy
        Me.KeepEvents = keepEvents
    End Sub

    Public Function Clone() As ValvobexLogStatistics
        ' Copies every value into a new instance; handlers attached to PropertyChanged are not
        ' carried over.
        Return New ValvobexLogStatistics(MachineID, MachineName, [Date], CalculatedStartTimeAsDecimalHours, CalculatedEndTimeAsDecimalHours, AdditionalTime, AdditionalTimeComment, Comment, ApprovedBy, KeepEvents)
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Throws if lines is empty, since machine, name and day all come from the first line. A
    ''' machine flagged Is24Hour gets the fixed range 0 to 23.99 without scanning; a null machine
    ''' counts as not flagged. Otherwise either end may come back Nothing when no qualifying window
    ''' is found.
    ''' </summary>
    Public Shared Function ComputeStatistics(lines As List(Of ValvobexLogLine), dbMachine As DbMachine) As ValvobexLogStatistics
        Dim startTime As Double?
        Dim endTime As Double?

        If If(dbMachine?.Is24Hour, False) Then
            startTime = 0.0
            endTime = 23.99
        Else
            startTime = CalculateStartTime(lines)
            endTime = CalculateEndTime(lines)
        End If

        Return New ValvobexLogStatistics(lines.First.MachineID, lines.First.MachineName, lines.First.TimeStamp.Date, startTime, endTime)
    End Function

    ''' <summary>
    ''' With both bounds known, only lines in [start, end) are used and gaps longer than five
    ''' minutes are filled; if either bound is missing, every line is grouped unfiltered with no
    ''' filling. Nothing here sorts the lines, and grouping only joins neighbours, so they must
    ''' arrive in time order.
    ''' </summary>
    Public Shared Function ComputeEvents(lines As List(Of ValvobexLogLine), startTimeAsDecimalHours As Double?, endTimeAsDecimalHours As Double?) As IEnumerable(Of ValvobexLogEvent)
        Dim relevantLines As IEnumerable(Of ValvobexLogLine)

        If startTimeAsDecimalHours.HasValue AndAlso endTimeAsDecimalHours.HasValue Then
            relevantLines = FillGapsWithNoData(lines.Where(Function(l) startTimeAsDecimalHours <= l.TimeStampAsDecimalHour AndAlso l.TimeStampAsDecimalHour < endTimeAsDecimalHours).ToList(), startTimeAsDecimalHours.Value, endTimeAsDecimalHours.Value)
        Else
            relevantLines = lines
        End If

        ' A new event starts whenever machine, final work type, work site or operator changes from
        ' one line to the next.
        Dim eventGroups = GroupWhile(relevantLines, Function(line1, line2) line1.MachineID = line2.MachineID AndAlso
                                                                           line1.MachineName = line2.MachineName AndAlso
                                                                           line1.FinalWorkType = line2.FinalWorkType AndAlso
                                                                           line1.WorkSite = line2.WorkSite AndAlso
                                                                           line1.Operator = line2.Operator).ToList()

        Dim machineEvents = eventGroups.Select(Of ValvobexLogEvent)(Function(eventGroup)
                                                                   Dim eventLength = eventGroup.Last.TimeStamp - eventGroup.First.TimeStamp
                                                                   Dim eventIntervalAsDecimalHours As Double = eventLength.TotalHours

                                                                   Dim linesWithDescriptionList = New List(Of String)
                                                                   ' Blank descriptions are dropped before grouping, so
                                                                   ' repeats of one description separated only by blank
                                                                   ' lines count once: A, A, blank, A, B yields two
                                                                   ' entries, each stamped with the HH:mm of its first
                                                                   ' line.
                                                                   For Each group In GroupWhile(eventGroup.Where(Function(l) Not String.IsNullOrEmpty(l.WorkDescription)), Function(line1, line2) line1.WorkDescription = line2.WorkDescription)
                                                                       linesWithDescriptionList.Add(group.First.TimeStamp.ToString("HH:mm") + "->" + group.First.WorkDescription)
                                                                   Next
                                                                   Dim comment As String = Nothing
                                                                   If linesWithDescriptionList.Any Then
                                                                       comment = String.Join(", ", linesWithDescriptionList)
                                                                   End If

                                                                   ' The event takes the first line's WorkDescription
                                                                   ' even when later lines describe other work; the
                                                                   ' full list goes into the comment.
                                                                   Return New ValvobexLogEvent(eventGroup.First.MachineName, eventGroup.First.MachineID, eventGroup.First.TimeStamp, eventGroup.First.FinalWorkType, eventGroup.First.WorkDescription, eventGroup.First.WorkSite, eventGroup.First.Operator, Nothing, eventIntervalAsDecimalHours, Nothing, comment, False, Nothing)
                                                               End Function)
        ' machineEvents is a lazy query; ProcessPausedEvents enumerates it once.
        Return ProcessPausedEvents(machineEvents)
    End Function

    ''' <summary>
    ''' Works in two passes. First, each pause event is merged with the event that follows it: the
    ''' result keeps the pause's machine and start time, takes the follower's type, description,
    ''' work site, operator and client, adds both lengths and drops the comment. Then runs of
    ''' neighbouring events with the same machine, type, work site and operator are summed into
    ''' their first event. Example: Work 1 h, Pause 0.5 h, Work 2 h becomes Work 1 h and Work 2.5 h,
    ''' then a single Work 3.5 h at the first start.
    ''' </summary>
    Private Shared Function ProcessPausedEvents(events As IEnumerable(Of ValvobexLogEvent)) As List(Of ValvobexLogEvent)
        Dim pauseEvent As ValvobexLogEvent = Nothing
        Dim resultingEvents As New List(Of ValvobexLogEvent)
        For Each e In events
            ' A pause directly followed by another pause merges into one pause-type event and the
            ' pending pause is cleared, so a third pause starts over.
            If pauseEvent IsNot Nothing Then
                resultingEvents.Add(New ValvobexLogEvent(pauseEvent.MachineName, pauseEvent.MachineID, pauseEvent.TimeStamp, e.EventType, e.EventDescription, e.Worksite, e.Operator, e.Client, pauseEvent.EventIntervalAsDecimalHours + e.EventIntervalAsDecimalHours, Nothing, Nothing, False, Nothing))
                pauseEvent = Nothing
            Else
                If e.EventType = EVENT_TYPE_TO_BACKFILL Then
                    pauseEvent = e
                Else
                    resultingEvents.Add(e)
                End If
            End If
        Next
        ' A pause at the very end has nothing to merge into and stays as it is.
        If pauseEvent IsNot Nothing Then resultingEvents.Add(pauseEvent)

        Dim eventGroups = GroupWhile(resultingEvents, Function(event1, event2) event1.MachineName = event2.MachineName AndAlso
                                                                               event1.MachineID = event2.MachineID AndAlso
                                                                               event1.EventType = event2.EventType AndAlso
                                                                               event1.Worksite = event2.Worksite AndAlso
                                                                               event1.Operator = event2.Operator).ToList()

        ' The list is reused for the output; eventGroups was materialised with ToList first, so
        ' clearing the list does not empty the groups.
        resultingEvents.Clear()
        For Each eventGroup In eventGroups
            If eventGroup.Count = 1 Then
                resultingEvents.Add(eventGroup.Single)
            Else
                ' The merged event keeps the first event's start, description, client and comment;
                ' later comments are dropped.
                resultingEvents.Add(New ValvobexLogEvent(eventGroup.First.MachineName, eventGroup.First.MachineID, eventGroup.First.TimeStamp, eventGroup.First.EventType, eventGroup.First.EventDescription, eventGroup.First.Worksite, eventGroup.First.Operator, eventGroup.First.Client, eventGroup.Sum(Function(g) g.EventIntervalAsDecimalHours), Nothing, eventGroup.First.Comment, False, Nothing))
            End If
        Next

        Return resultingEvents
    End Function

    ''' <summary>
    ''' Walks lines in time order with a window of at most five minutes, newest line at the front.
    ''' The first line whose WorkType differs from the earliest line's returns at once. Otherwise,
    ''' once the window spans more than five minutes, the oldest line is dropped and the middle
    ''' ShakePercent of the sorted window is compared with PAUSE_SHAKE_THRESHOLD; the first window
    ''' over it returns its oldest line's time. Returns Nothing for no lines or no such window.
    ''' </summary>
    Private Shared Function CalculateStartTime(entries As IEnumerable(Of ValvobexLogLine)) As Double?
        Dim groupOfEntries As New LinkedList(Of ValvobexLogLine)
        Dim workType As String = Nothing

        For Each entry In entries.OrderBy(Function(e) e.TimeStamp)
            ' While leading lines have no WorkType, the reference stays Nothing and is taken from
            ' the next line; VB string comparison treats Nothing and empty alike.
            If workType Is Nothing Then
                workType = entry.WorkType
            ElseIf workType <> entry.WorkType Then
                Return entry.TimeStampAsDecimalHour
            End If

            If groupOfEntries.Any Then
                ' A pause of more than five minutes after the newest line empties the window, so a
                ' window never spans a gap.
                If (entry.TimeStampAsDecimalHour - groupOfEntries.First.Value.TimeStampAsDecimalHour > TIME_INTERVAL_CONSIDERED_FOR_START_END_TIME) Then
                    groupOfEntries.Clear()
                End If
            End If

            groupOfEntries.AddFirst(entry)
            If groupOfEntries.Any Then
                If groupOfEntries.First.Value.TimeStampAsDecimalHour - groupOfEntries.Last.Value.TimeStampAsDecimalHour <= TIME_INTERVAL_CONSIDERED_FOR_START_END_TIME Then
                    Continue For
                End If
                groupOfEntries.RemoveLast()
                ' CInt rounds half to even: 26 lines give index 13, and 25 give 12.5 rounded to
                ' 12, the true median.
                If groupOfEntries.OrderBy(Function(e) e.ShakePercent).ElementAtOrDefault(CInt(groupOfEntries.Count / 2)).ShakePercent > PAUSE_SHAKE_THRESHOLD Then
                    Return groupOfEntries.Last.Value.TimeStampAsDecimalHour
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Mirror of CalculateStartTime run from the latest line backwards: a differing work type
    ''' returns that line's time, and the window check uses END_TIME_SHAKE_THRESHOLD and returns the
    ''' latest time left in the window.
    ''' </summary>
    Private Shared Function CalculateEndTime(entries As IEnumerable(Of ValvobexLogLine)) As Double?
        Dim groupOfEntries As New LinkedList(Of ValvobexLogLine)
        Dim workType As String = Nothing

        For Each entry In entries.OrderByDescending(Function(e) e.TimeStamp)
            If workType Is Nothing Then
                workType = entry.WorkType
            ElseIf If(workType, "") <> If(entry.WorkType, "") Then
                Return entry.TimeStampAsDecimalHour
            End If

            If groupOfEntries.Any Then
                If (groupOfEntries.First.Value.TimeStampAsDecimalHour - entry.TimeStampAsDecimalHour > TIME_INTERVAL_CONSIDERED_FOR_START_END_TIME) Then
                    groupOfEntries.Clear()
                End If
            End If

            ' AddFirst puts the earliest line at the front, so Last minus First below is the
            ' window span.
            groupOfEntries.AddFirst(entry)
            If groupOfEntries.Any Then
                If groupOfEntries.Last.Value.TimeStampAsDecimalHour - groupOfEntries.First.Value.TimeStampAsDecimalHour <= TIME_INTERVAL_CONSIDERED_FOR_START_END_TIME Then
                    Continue For
                End If
                ' Drops the latest line of the window so the rest fits within five minutes.
                groupOfEntries.RemoveLast()

                If groupOfEntries.Any Then
                    If (groupOfEntries.OrderBy(Function(e) e.ShakePercent).ElementAtOrDefault(CInt(groupOfEntries.Count / 2)).ShakePercent > END_TIME_SHAKE_THRESHOLD) Then
                        Return groupOfEntries.Last.Value.TimeStampAsDecimalHour
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps only lines whose decimal hour lies in [startTime, endTime], both ends included, in
    ''' their given order. Between neighbours more than five minutes apart it inserts a synthetic
    ''' line every 12 s, stopping before the next real line. Example: lines at 10:00:00 and 10:06:00
    ''' are 0.1 h apart, so 29 lines from 10:00:12 to 10:05:48 go between them.
    ''' </summary>
    Public Shared Function FillGapsWithNoData(entries As IEnumerable(Of ValvobexLogLine), startTime As Double, endTime As Double) As IEnumerable(Of ValvobexLogLine)
        Dim timeFilteredEntries As List(Of ValvobexLogLine) = entries.Where(Function(e) startTime <= e.TimeStampAsDecimalHour AndAlso e.TimeStampAsDecimalHour <= endTime).ToList()
        Dim results As New List(Of ValvobexLogLine)
        Dim previousLine As ValvobexLogLine = Nothing
        For Each line In timeFilteredEntries
            If previousLine IsNot Nothing Then
                results.Add(previousLine)
                ' Math.Abs lets an out-of-order pair pass this test too, but the loop then adds
                ' nothing because the next line is earlier.
                If Math.Abs((line.TimeStamp - previousLine.TimeStamp).TotalHours) > INTERVAL_BEFORE_CONSIDERED_AS_NO_DATA Then
                    Dim currentTimeStamp As Date = previousLine.TimeStamp
                    Do While currentTimeStamp.AddSeconds(LOG_FILE_LINE_INTERVAL_IN_SECONDS) < line.TimeStamp
                        currentTimeStamp = currentTimeStamp.AddSeconds(LOG_FILE_LINE_INTERVAL_IN_SECONDS)
                        ' Synthetic lines copy machine name, type and ID from the line before the
                        ' gap, pass NO_DATA_WORK_TYPE twice, and pass a fixed 100 where the Date
                        ' overload copies the previous BatteryLevel.
                        results.Add(New ValvobexLogLine(Nothing, Nothing, currentTimeStamp, currentTimeStamp.ToUniversalTime(), currentTimeStamp.ToDecimalHours(), previousLine.MachineName, Nothing, 0, previousLine.MachineType, previousLine.MachineID, ValvobexLogStatistics.NO_DATA_WORK_TYPE, Nothing, ValvobexLogStatistics.NO_DATA_WORK_TYPE, Nothing, Nothing, 100, True, 0.0))
                    Loop
                End If
            End If
            previousLine = line
        Next
        If previousLine IsNot Nothing Then results.Add(previousLine)
        Return results
    End Function

    ''' <summary>
    ''' Same as the decimal-hour overload, but the bounds are full dates, so the range can cross
    ''' midnight, and filler lines are 120 s apart: a 10:00 to 10:06 gap gets 10:02 and 10:04.
    ''' </summary>
    Public Shared Function FillGapsWithNoData(entries As IEnumerable(Of ValvobexLogLine), startTime As Date, endTime As Date) As IEnumerable(Of ValvobexLogLine)
        Dim timeFilteredEntries As List(Of ValvobexLogLine) = entries.Where(Function(e) startTime <= e.TimeStamp AndAlso e.TimeStamp <= endTime).ToList()
        Dim results As New List(Of ValvobexLogLine)
        Dim previousLine As ValvobexLogLine = Nothing
        For Each line In timeFilteredEntries
            If previousLine IsNot Nothing Then
                results.Add(previousLine)
                If Math.Abs((line.TimeStamp - previousLine.TimeStamp).TotalHours) > INTERVAL_BEFORE_CONSIDERED_AS_NO_DATA Then
                    Dim currentTimeStamp As Date = previousLine.TimeStamp
                    Do While currentTimeStamp.AddSeconds(120) < line.TimeStamp
                        currentTimeStamp = currentTimeStamp.AddSeconds(120)
                        results.Add(New ValvobexLogLine(Nothing, Nothing, currentTimeStamp, currentTimeStamp.ToUniversalTime(), currentTimeStamp.ToDecimalHours(), previousLine.MachineName, Nothing, 0, previousLine.MachineType, previousLine.MachineID, ValvobexLogStatistics.NO_DATA_WORK_TYPE, Nothing, ValvobexLogStatistics.NO_DATA_WORK_TYPE, Nothing, Nothing, previousLine.BatteryLevel, True, 0.0))
                    Loop
                End If
            End If
            previousLine = line
        Next
        If previousLine IsNot Nothing Then results.Add(previousLine)
        Return results
    End Function

    ''' <summary>
    ''' Sums GeoCoordinate distances in metres between neighbouring lines, using YCoord as latitude
    ''' and XCoord as longitude. A line without both coordinates breaks the chain: neither pair
    ''' touching it contributes, so no distance bridges across it.
    ''' </summary>
    Public Shared Function ComputeTotalDistance(eventLines As IEnumerable(Of ValvobexLogLine)) As Double
        Dim previousLine As ValvobexLogLine = Nothing
        Dim totalDistance As Double = 0.0
        For Each line In eventLines
            If previousLine IsNot Nothing AndAlso previousLine.XCoord.HasValue AndAlso previousLine.YCoord.HasValue AndAlso line.XCoord.HasValue AndAlso line.YCoord.HasValue Then
                Dim currentLocation = New GeoCoordinate(line.YCoord.Value, line.XCoord.Value)
                Dim previousLocation = New GeoCoordinate(previousLine.YCoord.Value, previousLine.XCoord.Value)
                totalDistance += currentLocation.GetDistanceTo(previousLocation)
            End If
            previousLine = line
        Next
        Return totalDistance
    End Function

    ''' <summary>
    ''' Averages the km/h speed of each usable pair of neighbouring lines, or returns 0 when none is
    ''' usable. Example: 50 m in 12 s is 0.05 km over 1/300 h, so 15 km/h.
    ''' </summary>
    Public Shared Function ComputeAverageSpeed(eventLines As IEnumerable(Of ValvobexLogLine)) As Double
        Dim previousLine As ValvobexLogLine = Nothing
        Dim speeds As New List(Of Double)
        For Each line In eventLines
            Try
                ' Finally runs on every Continue For, so previousLine advances even for skipped
                ' pairs.
                If previousLine Is Nothing Then Continue For
                If Not previousLine.XCoord.HasValue OrElse Not previousLine.YCoord.HasValue Then Continue For
                If Not line.XCoord.HasValue OrElse Not line.YCoord.HasValue Then Continue For

                Dim currentLocation = New GeoCoordinate(line.YCoord.Value, line.XCoord.Value)
                Dim previousLocation = New GeoCoordinate(previousLine.YCoord.Value, previousLine.XCoord.Value)
                Dim timeDiff As Double = Math.Abs((line.TimeStamp - previousLine.TimeStamp).TotalSeconds)
                ' Pairs more than two log intervals (24 s) apart, or with the same time, are not used.
                If timeDiff = 0 OrElse timeDiff > 2 * LOG_FILE_LINE_INTERVAL_IN_SECONDS Then
                    Continue For
                End If
                Dim distance As Double = currentLocation.GetDistanceTo(previousLocation) / 1000
                Dim timeInHours = timeDiff / 3600
                Dim speed As Double = distance / timeInHours
                ' Pairs under 5 km/h are left out of the average entirely, so standing still does
                ' not pull it down.
                If speed < 5 Then
                    Continue For
                End If
                speeds.Add(speed)
            Finally
                previousLine = line
            End Try
        Next
        Return If(speeds.Any, speeds.Average, 0)
    End Function

    ''' <summary>
    ''' Cuts source into runs where condition holds between each item and the one before it; e.g.
    ''' 1,1,2,2,1 with equality gives [1,1], [2,2], [1]. Each run is a new List, nothing is
    ''' evaluated until enumerated, and an empty source yields no runs.
    ''' </summary>
    Private Shared Iterator Function GroupWhile(Of T)(source As IEnumerable(Of T), condition As Func(Of T, T, Boolean)) As IEnumerable(Of IEnumerable(Of T))
        Dim previous As T = Nothing
        Dim group As New List(Of T)
        For Each item In source
            ' No split is made after an item that is Nothing, since previous is checked first.
            If previous IsNot Nothing AndAlso Not condition(previous, item) AndAlso group.Any Then
                Yield group
                group = New List(Of T)
            End If
            group.Add(item)
            previous = item
        Next
        If group.Any Then
            Yield group
        End If
    End Function

End Class
