' Splits a log file's lines into one result per calendar day and, for each day, sets a final work
' type on every line before ValvobexLogStatistics computes statistics and events. The
' ValvobexLogLine objects from ValvobexLogDBParser are changed in place, so ParseLogLines,
' MergeSmallGroups and the statistics all work on the same line objects. MergeSmallGroups is
' public and is not called from ParseLogLines; it relabels short runs of lines with a neighbouring
' run's work type. ParseLine reads one pipe-separated text line, and ExportLogLines writes lines
' back in the same field order.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class ValvobexLogParser

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the file yields no lines.
    ''' </summary>
    Public Shared Function ParseLogDBFile(filePath As String, timeZone As TimeZoneInfo, dbMachines As List(Of DbMachine)) As List(Of ParseResult)

        Dim lines = ValvobexLogDBParser.ParseValvobexLogDBFile(filePath, timeZone)
        If lines.Any = False Then Return Nothing

        ' The machine is matched by the first line's name only, so every day uses that one
        ' DbMachine, and it is Nothing when no name matches.
        Dim dbMachine As DbMachine = dbMachines.FirstOrDefault(Function(m) m.Name = lines.First.MachineName)

        Dim results As New List(Of ParseResult)
        ' GroupBy keeps the order in which each date first appears, and each day's lines keep
        ' their original order.
        For Each l In lines.GroupBy(Function(line) line.TimeStamp.Date)
            'Perform data processing here
            Dim result = ParseLogLines(l.ToList, dbMachine)

            ' The comment is looked up by file path, so every day's result from one file gets the
            ' same comment.
            Dim comment = ValvobexLogDBParser.GetCommentIfExists(filePath)
            If comment IsNot Nothing Then
                result.Statistics.Comment = comment
            End If

            results.Add(result)
        Next

        Return results

    End Function

    Public Shared Function ParseLogLines(lines As List(Of ValvobexLogLine), dbMachine As DbMachine) As ParseResult

        ' Has to run first: it overwrites FinalWorkType on every line, so the statistics and
        ' events below get lines with it set.
        CalculateFinalWorkType(lines)

        Dim stats = ValvobexLogStatistics.ComputeStatistics(lines, dbMachine)
        ' Events need the start and end hours that ComputeStatistics worked out, so the statistics
        ' step must come first; ToList fixes the events into a list before they are stored.
        Dim events = ValvobexLogStatistics.ComputeEvents(lines, stats.CalculatedStartTimeAsDecimalHours, stats.CalculatedEndTimeAsDecimalHours).ToList

        Return New ParseResult(lines, events, stats)

    End Function

    ''' <summary>
    ''' The properties can't be reassigned, but the Statistics object is still changed later, since
    ''' ParseLogDBFile sets its Comment.
    ''' </summary>
    Public Class ParseResult
        Public ReadOnly Property Lines As IEnumerable(Of ValvobexLogLine)
        Public ReadOnly Property Events As IEnumerable(Of ValvobexLogEvent)
        Public ReadOnly Property Statistics As ValvobexLogStatistics
        Public Sub New(lines As IEnumerable(Of ValvobexLogLine), events As IEnumerable(Of ValvobexLogEvent), statistics As ValvobexLogStatistics)
            Me.Lines = lines
            Me.Events = events
            Me.Statistics = statistics
        End Sub
    End Class

    ''' <summary>
    ''' Falls back to MachineType only when WorkType is null or empty; for example, WorkType "" with
    ''' MachineType "X" gives FinalWorkType "X".
    ''' </summary>
    Private Shared Sub CalculateFinalWorkType(lines As IEnumerable(Of ValvobexLogLine))
        For Each l In lines
            l.FinalWorkType = l.WorkType
            If String.IsNullOrEmpty(l.FinalWorkType) Then
                l.FinalWorkType = l.MachineType
            End If
        Next
    End Sub

    ''' <summary>
    ''' Changes one line per pass and then rebuilds the runs from scratch. The Do loop stops when a
    ''' full pass changes nothing or when fewer than two runs remain.
    ''' </summary>
    Public Shared Sub MergeSmallGroups(lines As IEnumerable(Of ValvobexLogLine), workTypeMergeCondition As Func(Of String, Boolean), minEventLengthAsDecimalHours As Double)
        Dim hasChanges As Boolean
        Do
            hasChanges = False
            ' Groups are runs of adjacent lines with the same machine that are all VALVOBEX_PAUSE_AUTO
            ' or all not. Input order is kept and nothing is sorted.
            Dim groups As New LinkedList(Of IEnumerable(Of ValvobexLogLine))(GroupWhile(lines, Function(line1, line2)
                                                                                              If line1.MachineID <> line2.MachineID Then
                                                                                                  Return False
                                                                                              ElseIf line1.MachineName <> line2.MachineName Then
                                                                                                  Return False
                                                                                              ElseIf line1.FinalWorkType = "VALVOBEX_PAUSE_AUTO" AndAlso line2.FinalWorkType = "VALVOBEX_PAUSE_AUTO" Then
                                                                                                  Return True
                                                                                              ElseIf line1.FinalWorkType <> "VALVOBEX_PAUSE_AUTO" AndAlso line2.FinalWorkType <> "VALVOBEX_PAUSE_AUTO" Then
                                                                                                  Return True
                                                                                              Else
                                                                                                  Return False
                                                                                              End If
                                                                                          End Function).ToList)

            ' A single run has no neighbour to take a work type from.
            If groups.Count < 2 Then Exit Do

            Dim g = groups.First
            While g IsNot Nothing
                Try
                    Dim groupLength = GetGroupLengthAsDecimalHours(g.Value)
                    ' Only the run's first line is tested, although a non-pause run can hold
                    ' several work types. Continue While still runs the Finally block, which is
                    ' what moves g on.
                    If Not workTypeMergeCondition(g.Value.First.FinalWorkType) OrElse groupLength >= minEventLengthAsDecimalHours Then Continue While

                    Dim replaceWorkType As String = ""

                    ' The previous run wins whenever one exists, and if it is shorter, this run is
                    ' skipped without trying the next run. The next run is used only for the first
                    ' run in the list. For example, with runs of 30, 5 and 60 lines, the 5-line
                    ' run takes the last work type of the 30-line run.
                    If g.Previous IsNot Nothing AndAlso g.Previous.Value IsNot Nothing Then
                        If GetGroupLengthAsDecimalHours(g.Previous.Value) >= groupLength Then
                            replaceWorkType = g.Previous.Value.Last.FinalWorkType
                        Else
                            Continue While
                        End If
                    ElseIf g.Next IsNot Nothing AndAlso g.Next.Value IsNot Nothing Then
                        If GetGroupLengthAsDecimalHours(g.Next.Value) >= groupLength Then
                            replaceWorkType = g.Next.Value.First.FinalWorkType
                        Else
                            Continue While
                        End If
                    Else
                        replaceWorkType = ""
                    End If

                    ' The loop stops at the first line that differs, because relabelling it can
                    ' move it into another run. Lines that already carry the replacement are
                    ' skipped, so a run that is already relabelled counts as no change.
                    For Each l In g.Value
                        If l.FinalWorkType <> replaceWorkType Then
                            l.FinalWorkType = replaceWorkType
                            hasChanges = True
                            ' Exit While also passes through Finally, and hasChanges makes the Do
                            ' loop rebuild the groups.
                            Exit While 'resort groups
                        End If
                    Next
                Finally
                    g = g.Next
                End Try
            End While

        Loop While hasChanges
    End Sub
    ''' <summary>
    ''' Length comes from the line count times the fixed interval, not from timestamps, so gaps
    ''' between lines are ignored. If the interval were 10 seconds, 36 lines would give 360 seconds,
    ''' or 0.1 hours.
    ''' </summary>
    Private Shared Function GetGroupLengthAsDecimalHours(group As IEnumerable(Of ValvobexLogLine)) As Double
        Return TimeSpan.FromSeconds(group.Count * ValvobexLogStatistics.LOG_FILE_LINE_INTERVAL_IN_SECONDS).TotalHours
    End Function

    ''' <summary>
    ''' Needs at least 9 pipe-separated fields: name, UTC time, X, Y, a comma-separated list of
    ''' degrees:count shakes, then four more. Fields at indexes 9 to 15 are optional and default to
    ''' "". Returns Nothing when there are too few fields or the timestamp can't be read.
    ''' </summary>
    Private Shared Function ParseLine(line As String, timeZone As TimeZoneInfo) As ValvobexLogLine

        Dim splitValues = line.Split("|"c)
        If splitValues.Count < 9 Then Return Nothing

        Dim machineName = splitValues(0)

        Dim TimeStampUTC As DateTime
        If Not DateTime.TryParse(splitValues(1), CultureInfo.InvariantCulture, DateTimeStyles.None, TimeStampUTC) Then Return Nothing
        ' Forcing UTC kind, whatever kind TryParse produced, makes ConvertTimeFromUtc read the
        ' value as UTC.
        TimeStampUTC = DateTime.SpecifyKind(TimeStampUTC, DateTimeKind.Utc)

        Dim timeStampLocal As DateTime = TimeZoneInfo.ConvertTimeFromUtc(TimeStampUTC, timeZone)

        ' Gives local time as decimal hours; for example, 14:30:36 gives 14 + 30/60 + 36/3600 =
        ' 14.51.
        Dim timeOfDay As Double = timeStampLocal.Hour + timeStampLocal.Minute / 60 + timeStampLocal.Second / 3600

        ' X and Y stay Nothing, not 0, when the field doesn't parse.
        Dim xCoord As Double?
        Dim xCoordTemp As Double
        If Double.TryParse(splitValues(2), NumberStyles.Any, CultureInfo.InvariantCulture, xCoordTemp) Then xCoord = xCoordTemp

        Dim yCoord As Double?
        Dim yCoordTemp As Double
        If Double.TryParse(splitValues(3), NumberStyles.Any, CultureInfo.InvariantCulture, yCoordTemp) Then yCoord = yCoordTemp

        Dim listOfShakeValues As New List(Of String)
        listOfShakeValues.Add(splitValues(8))
        listOfShakeValues.AddRange(splitValues(4).Split(","c))
        listOfShakeValues.Add(splitValues(5))
        listOfShakeValues.Add(splitValues(6))
        listOfShakeValues.Add(splitValues(7))

        Dim signalQuality As Double
        If splitValues.Count >= 10 Then Double.TryParse(splitValues(9), NumberStyles.Any, CultureInfo.InvariantCulture, signalQuality)

        Dim machineType = ""
        If splitValues.Count >= 11 Then
            machineType = splitValues(10)
        End If

        Dim machineID = ""
        If splitValues.Count >= 12 Then
            machineID = splitValues(11)
        End If

        Dim workType = ""
        If splitValues.Count >= 13 Then
            workType = splitValues(12)
        End If

        Dim workSiteID = ""
        If splitValues.Count >= 14 Then
            workSiteID = splitValues(13)
        End If

        Dim workSite = ""
        If splitValues.Count >= 15 Then
            workSite = splitValues(14)
        End If

        Dim [operator] = ""
        If splitValues.Count >= 16 Then
            [operator] = splitValues(15)
        End If

        Dim shakesTemp As New Dictionary(Of Double, Integer)
        Dim shakeString As String = splitValues(4)
        For Each shakeValue In shakeString.Split(","c)
            Dim degrees As Double
            ' An entry without a colon has the same text for First and Last, so "5" counts as 5
            ' shakes at 5 degrees. Negative angles are clamped to 0, repeated angles are summed,
            ' and an entry whose count doesn't parse is dropped.
            If Double.TryParse(shakeValue.Split(":"c).First, NumberStyles.Any, CultureInfo.InvariantCulture, degrees) Then
                degrees = Math.Max(0, degrees)

                Dim counts As Integer
                If Integer.TryParse(shakeValue.Split(":"c).Last, NumberStyles.Any, CultureInfo.InvariantCulture, counts) Then

                    If shakesTemp.ContainsKey(degrees) = False Then
                        shakesTemp.Add(degrees, 0)
                    End If

                    shakesTemp(degrees) += counts

                End If

            End If
        Next

        ' The result is the weighted mean angle times 100, stored as an Integer. For example,
        ' "10:3,20:1" gives (10*3 + 20*1)/4 = 12.5 degrees, stored as 1250. With no valid counts
        ' it stays 0.
        Dim totalShakeCount As Double = shakesTemp.Sum(Function(s) s.Value)
        Dim avgShakeAngle As Integer = 0
        If totalShakeCount > 0 Then
            avgShakeAngle = shakesTemp.Sum(Function(s) s.Key * (s.Value / totalShakeCount)) * 100
        End If

        Return New ValvobexLogLine(xCoord, yCoord, timeStampLocal, TimeStampUTC, timeOfDay, machineName, shakeString, avgShakeAngle, machineType, machineID, workType, workSiteID, Nothing, workSite, [operator], 100, True, 0)

    End Function

    ''' <summary>
    ''' Appends to outputPath, creating the file if it is absent, with one line per entry in the
    ''' field order ParseLine reads. The five "0" fields fill indexes 5 to 9, and the blank field
    ''' fills index 13.
    ''' </summary>
    Public Shared Async Function ExportLogLines(lines As List(Of ValvobexLogLine), outputPath As String) As Task
        Using writer As New StreamWriter(outputPath, True, Encoding.UTF8)
            For Each e In lines

                Dim sValues As New List(Of String)
                sValues.Add(e.MachineName)
                ' Written in UTC, matching ParseLine, which treats this field as UTC.
                sValues.Add(e.TimeStampUTC.ToString("yyyy-MM-dd HH:mm:ss"))
                sValues.Add(If(e.XCoord?.ToString(CultureInfo.InvariantCulture), ""))
                sValues.Add(If(e.YCoord?.ToString(CultureInfo.InvariantCulture), ""))
                sValues.Add(e.ShakeString)
                sValues.Add("0") 'temp
                sValues.Add("0") 'temp
                sValues.Add("0") 'temp
                sValues.Add("0") 'temp
                sValues.Add("0") 'temp
                sValues.Add(e.MachineType)
                sValues.Add(e.MachineID)
                ' WorkType is written, not FinalWorkType, so fallbacks and merges are not saved to
                ' the file.
                sValues.Add(e.WorkType)
                sValues.Add("") 'work ID
                sValues.Add(e.WorkSite)
                sValues.Add(e.Operator)

                Dim fullStringValue As String = String.Join("|", sValues)

                Await writer.WriteLineAsync(fullStringValue)
            Next

        End Using

    End Function

    ''' <summary>
    ''' Yields runs of consecutive items, comparing each item with the one just before it rather
    ''' than with the run's first item; an empty source yields no runs. It is lazy, so
    ''' MergeSmallGroups calls ToList before relabelling, because relabelling changes the
    ''' FinalWorkType that the condition reads.
    ''' </summary>
    Private Shared Iterator Function GroupWhile(Of T)(source As IEnumerable(Of T), condition As Func(Of T, T, Boolean)) As IEnumerable(Of IEnumerable(Of T))
        Dim previous As T = Nothing
        Dim group As New List(Of T)
        For Each item In source
            If previous IsNot Nothing AndAlso Not condition(previous, item) Then

                If group.Any Then
                    Yield group
                    group = New List(Of T)
                End If

            End If

            group.Add(item)
            previous = item
        Next

        If group.Any Then
            Yield group
        End If
    End Function

End Class
