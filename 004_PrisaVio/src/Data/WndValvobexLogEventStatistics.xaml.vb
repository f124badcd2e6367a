' Shows a statistics window for one machine's log over a start–end range. When it loads, it
' queries the log lines and fills the labels for date, times, duration, sample interval, distance,
' no-data time and distance, and average speed. It also loads per-day events and adds synthetic
' events for runs of no-data lines. The filled line lists become the chart's two series, and the
' sorted event list is kept in _events. Mouse and line-marker handlers then use those series and
' events to show a reused tooltip for the time under the cursor.
Imports System.ComponentModel
Imports System.Device.Location
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports C1.WPF.Chart
Imports C1.WPF.Chart.Interaction
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Converters
Imports PrisaVio.Data.Day
Imports PrisaVio.My.Resources
Imports PrisaVio.WPF

Namespace Data
Public Class WndValvobexLogEventStatistics
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Machine and time range given to the constructor; every query and label in the load handler
    ''' uses them.
    ''' </summary>
    Private ReadOnly _machine As LogMachine
    Private ReadOnly _startTime As DateTime
    Private ReadOnly _endTime As DateTime

    ''' <summary>
    ''' Stays Nothing until the load handler finishes, so the marker handler reaches it through ?.
    ''' and finds no event before then.
    ''' </summary>
    Private _events As List(Of ValvobexLogEvent)

    ''' <summary>
    ''' One tooltip control is created once and refilled on every marker move, rather than built per
    ''' move.
    ''' </summary>
    Private _toolTip As UscEventStatisticsChartTooltip = New UscEventStatisticsChartTooltip

    Public Sub New(ByVal machine As LogMachine, ByVal startTime As DateTime, ByVal endTime As DateTime)

        _machine = machine
        _startTime = startTime
        _endTime = endTime

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub BtnClose_OnClick(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
    Private Sub C1LineMarker_OnPositionChanged(sender As Object, e As PositionChangedArgs)
        ' Both ItemsSource values are assigned only near the end of the load handler, so marker
        ' moves before the data arrives do nothing.
        If DataSeries.ItemsSource IsNot Nothing AndAlso NoDataSeries.ItemsSource IsNot Nothing Then
            If Not Double.IsNaN(LineMarker.X) Then
                ' LineMarker.X is the x-axis value as an OLE Automation date, so FromOADate turns
                ' it back into the timestamp under the cursor.
                Dim time As DateTime = DateTime.FromOADate(LineMarker.X)

                Dim intensityString As String = Nothing

                ' Check if there is a "No data" datapoint in between, since these points represent 1 hour of this workType
                Dim noDataLine As ValvobexLogLine = CType(NoDataSeries.ItemsSource, List(Of ValvobexLogLine)).OrderBy(Function(l) Math.Abs((l.TimeStamp - time).TotalHours)).FirstOrDefault
                ' A no-data point within 6 minutes takes priority, so the data series is searched
                ' only when none was found.
                If noDataLine IsNot Nothing Then
                    ' Only use values closer than 6 min (0.1 hour), i.e. default min distance of 5 min between two samples.
                    If Math.Abs((noDataLine.TimeStamp - time).TotalHours) < 0.1 Then
                        intensityString = NoData
                    End If
                End If

                If intensityString Is Nothing Then
                    ' Check if there is a workType datapoint close by. Use the shakePercent to determine
                    ' the workType intensity level (1-3)
                    Dim datapointLine As ValvobexLogLine =
                        CType(DataSeries.ItemsSource, List(Of ValvobexLogLine)).OrderBy(Function(l) Math.Abs((l.TimeStamp - time).TotalHours)).FirstOrDefault
                    If datapointLine IsNot Nothing Then
                        ' Only use values closer than 6 min (0.1 hour), i.e. default min distance of 5 min between two samples.
                        If Math.Abs((datapointLine.TimeStamp - time).TotalHours) < 0.1 Then
                            ' Shows the nearest sample's shake value, for example 42 becomes
                            ' "42%".
                            intensityString = $"{datapointLine.ShakePercent}%"
                        End If
                    End If
                End If

                ' With nothing within 6 minutes the tooltip is collapsed, but the alignment below
                ' is still updated.
                If intensityString Is Nothing Then
                    _toolTip.Visibility = Visibility.Collapsed
                Else
                    _toolTip.Visibility = Visibility.Visible
                    _toolTip.lblTimeStamp.Content = time.ToString("HH:mm:ss")
                    _toolTip.lblIntensity.Content = intensityString

                    ' Set the content to trigger the ToolTip
                    LineMarker.Content = _toolTip

                    ' Add event
                    Dim ev As ValvobexLogEvent = _events?.FirstOrDefault(Function(evt) evt.TimeStamp < time AndAlso time < evt.TimeStamp.AddHours(evt.EventIntervalAsDecimalHours))
                    If ev IsNot Nothing Then
                        Dim eventType As String = ev.EventType
                        ' Synthetic no-data events built in the load handler carry this type, so
                        ' the event label is left blank for them.
                        If eventType = "VALVOBEX_NO_DATA" Then
                            eventType = Nothing
                        End If
                        _toolTip.lblEvent.Content = eventType
                        _toolTip.lblComment.Content = ev.Comment
                    Else
                        _toolTip.lblEvent.Content = ""
                        _toolTip.lblComment.Content = ""
                    End If
                End If


                Dim sideAlignment As LineMarkerAlignment
                Dim heightAlignment As LineMarkerAlignment
                ' Convert maps the data value to a pixel position. Past the middle of the plot the
                ' tooltip opens to the left, otherwise to the right, so it stays inside the chart.
                If flexChart.AxisX.Convert(LineMarker.X) > flexChart.PlotRect.Width / 2 Then
                    sideAlignment = LineMarkerAlignment.Left
                Else
                    sideAlignment = LineMarkerAlignment.Right
                End If
                ' ConvertBack turns the mouse pixel into a y-axis value. Values below 50 put the
                ' tooltip at the top.
                If flexChart.AxisY.ConvertBack(Mouse.GetPosition(flexChart).Y) < 50 Then
                    heightAlignment = LineMarkerAlignment.Top
                Else
                    heightAlignment = LineMarkerAlignment.Bottom
                End If
                ' The vertical and horizontal alignments are flags and are combined into one
                ' value.
                LineMarker.Alignment = heightAlignment Or sideAlignment
            End If
        End If
    End Sub

    Private Sub FlexChart_OnMouseLeave(sender As Object, e As MouseEventArgs)
        ' While the chart's context menu is open the mouse counts as having left. The marker is
        ' therefore hidden only after the menu closes, through the one-shot handler below.
        If flexChart.ContextMenu?.IsVisible Then
            ' Wait until contextmenu is closed
            AddHandler flexChart.ContextMenu.IsVisibleChanged, AddressOf FlexChartContextMenu_IsVisibleChanged
        Else
            LineMarker.Visibility = Visibility.Hidden
        End If

    End Sub

    Private Sub FlexChartContextMenu_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' The marker stays visible if the menu closed with the pointer back over the chart.
        If Not flexChart.IsMouseOver Then
            LineMarker.Visibility = Visibility.Hidden
        End If
        ' The handler removes itself so it runs once per mouse-leave that found the menu open.
        RemoveHandler flexChart.ContextMenu.IsVisibleChanged, AddressOf FlexChartContextMenu_IsVisibleChanged
    End Sub

    Private Sub FlexChart_OnMouseEnter(sender As Object, e As MouseEventArgs)
        LineMarker.Visibility = Visibility.Visible
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub Btn_NoData(sender As Object, e As RoutedEventArgs)
        ' The raw data window always opens for the start date only, even when the range covers
        ' several days.
        Dim wnd As New WndRawData(_machine, _startTime.Date) With {
            .Owner = Me
        }
        wnd.ShowDialog()
    End Sub

    ''' <summary>
    ''' Async Sub so the line queries are awaited off the UI thread. The per-day event query further
    ''' down runs synchronously.
    ''' </summary>
    Private Async Sub WndValvobexLogEventStatistics_OnLoaded(sender As Object, e As RoutedEventArgs)
        ' Date
        If _startTime.Date <> _endTime.Date Then
            lblDate.Content = Multiple
        Else
            lblDate.Content = _startTime.ToString("yyyy-MM-dd, dddd")
        End If

        ' TimeStamps
        lblStart.Content = _startTime.ToString("HH:mm:ss")
        lblEnd.Content = _endTime.ToString("HH:mm:ss")

        ' Total duration
        Dim workTime As TimeSpan = _endTime - _startTime
        Dim hours As Double = workTime.TotalHours
        Dim cv As New DecimalHoursToStringConverter
        ' The duration is rounded away from zero to two decimals before conversion. For example,
        ' 1.125 h becomes 1.13, where default rounding would give 1.12.
        Dim tvalue = cv.Convert(Math.Round(hours, 2, MidpointRounding.AwayFromZero), GetType(String), Nothing, System.Globalization.CultureInfo.InvariantCulture)
        lblDuration.Content = tvalue

        ' Distance
        Dim lines As List(Of ValvobexLogLine) = Await Database.QueryValvobexLogLinesAsync(_machine, _startTime, _endTime)

        ' Holds the whole-second gap between each pair of neighbouring lines. The median gap is
        ' then shown as the sampling interval.
        Dim frequencies As New List(Of Integer)
        Dim previousLine As ValvobexLogLine = Nothing
        For Each line In lines
            If previousLine IsNot Nothing Then
                Dim diff As Double = (previousLine.TimeStamp - line.TimeStamp).TotalSeconds
                ' Save the abs value, because awp files from genio have losts seconds (they're not incremented constantly)
                ' Use rounval so diff on genio files doesn't result in e.g. 11.96666 which rounds to 11.
                frequencies.Add(CInt(Math.Round(Math.Abs(diff))))
            End If
            previousLine = line
        Next

        If frequencies.Any Then
            frequencies.Sort()
            ' Index Round(n/2) picks the middle element of the sorted list, or the upper middle
            ' for an even count. With 4 gaps it takes index 2, and with 1 gap index 0, so the
            ' index never goes out of range.
            Dim frequency As Integer = frequencies(CInt(Math.Round(frequencies.Count / 2)))

            lblFrequency.Content = String.Concat(frequency.ToString, " s")
            ' An interval outside 11–13 s is shown in red.
            If frequency < 11 OrElse frequency > 13 Then
                lblFrequency.Foreground = Brushes.Red
            End If
        End If

        ' Only one point, add a nodata line so we can compute the duration.
        If lines.Count = 1 Then
            ' The placeholder is inserted after the interval calculation, so it never affects the
            ' frequency. Placing it at index 0 puts it before the single real line.
            lines.Insert(0, New ValvobexLogLine(Nothing, Nothing, _startTime, _startTime.ToUniversalTime, _startTime.ToDecimalHours, _
                                           _machine.Name, "", 0, "", _machine.ID, "VALVOBEX_NO_DATA", "", "VALVOBEX_NO_DATA", "", "", 100, True, 0))
        End If


        ' The filled list, including no-data lines, feeds the data series. The no-data subset is
        ' also given its own series, which the marker handler searches first.
        lines = ValvobexLogStatistics.FillGapsWithNoData(lines, _startTime, _endTime).ToList
        DataSeries.ItemsSource = lines
        Dim noDataLines = lines.Where(Function(l) l.FinalWorkType = "VALVOBEX_NO_DATA").ToList
        NoDataSeries.ItemsSource = noDataLines

        ' Data time is estimated as stored line count times the log interval, not from timestamps.
        ' For example, a 2.5 h range with 600 lines at 12 s each gives 2 h of data and 0.5 h of no
        ' data.
        Dim dataSeconds As Integer? = Await Database.QueryValvobexLogLineCountAsync(_machine, _startTime, _endTime) * ValvobexLogStatistics.LOG_FILE_LINE_INTERVAL_IN_SECONDS
        Dim dataHours As Double = dataSeconds.Value / 3600
        Dim noDataHours As Double = hours - dataHours
        tvalue = cv.Convert(Math.Round(noDataHours, 2, MidpointRounding.AwayFromZero), GetType(String), Nothing, System.Globalization.CultureInfo.InvariantCulture)

        lblDurationNoData.Content = tvalue
        If noDataHours > 0.009 Then ' Unable to reach 1 min (0.01666 hours) with a static hour (0.002777)
            lblDurationNoData.Foreground = Brushes.Red
            lblDistanceNoData.Foreground = Brushes.Red
        End If

        Dim datapoints = lines.Except(noDataLines).ToList()
        ' Distance is computed only from real samples, with the no-data filler lines removed.
        Dim totalDistance As Double = ValvobexLogStatistics.ComputeTotalDistance(datapoints)

        If totalDistance < 1000 Then
            ' Under 1000 m it is shown in whole metres. Otherwise it is shown in km, rounded to
            ' two decimals and printed with one, so 1234.5 m becomes "1.2 km".
            lblDistance.Content = String.Concat(Convert.ToInt32(Math.Round(totalDistance)).ToString, " m")
        Else
            lblDistance.Content = String.Concat(Math.Round(totalDistance / 1000.0, 2).ToString("0.0"), " km")
        End If

        ' Get distinct days.
        Dim days As New List(Of Date)
        Dim currentDay = _startTime.Date
        ' The date loop includes the end date, so a range from 23:00 one day to 01:00 the next
        ' queries events for both days.
        While currentDay <= _endTime.Date
            days.Add(currentDay)
            currentDay = currentDay.AddDays(1)
        End While
        Dim dbEvents As New List(Of ValvobexLogEvent)

        For Each d In days
            Dim evs = Database.QueryValvobexLogEvents(_machine, d)
            dbEvents.AddRange(evs)
        Next
        Dim excludedEvents As List(Of ValvobexLogEvent) = dbEvents.Where(Function(entry) entry.IsExcluded).ToList
        ' Compute speed
        Dim totalSpeed As Double = ValvobexLogStatistics.ComputeAverageSpeed(datapoints.Where(Function(l) Not excludedEvents.Any(Function(excludedEvent) (excludedEvent.TimeStamp < l.TimeStamp) AndAlso (l.TimeStamp < excludedEvent.TimeStamp.AddHours(excludedEvent.EventIntervalAsDecimalHours)))).ToList)
        lblSpeed.Content = String.Concat(Math.Round(totalSpeed, 0).ToString("0"), " km/h")

        If noDataLines.Any Then
            ' Compute distance between first and last no-data point
            Dim firstNoDataLine As ValvobexLogLine = noDataLines.First
            Dim lastNoDataLine As ValvobexLogLine = noDataLines.Last
            ' The no-data distance is a straight line between the real samples with coordinates
            ' nearest in time to the first and last no-data lines. It is not a path length.
            Dim dataLinesWithCoordinates = lines.Except(noDataLines).Where(Function(l) l.XCoord IsNot Nothing AndAlso l.YCoord IsNot Nothing).ToList
            If dataLinesWithCoordinates.Any Then
                Dim firstPoint As ValvobexLogLine = dataLinesWithCoordinates.OrderBy(Function(l) Math.Abs((firstNoDataLine.TimeStamp - l.TimeStamp).TotalHours)).First
                Dim lastPoint As ValvobexLogLine = dataLinesWithCoordinates.OrderBy(Function(l) Math.Abs((lastNoDataLine.TimeStamp - l.TimeStamp).TotalHours)).First
                ' GeoCoordinate takes latitude then longitude, so YCoord is used as latitude and
                ' XCoord as longitude. GetDistanceTo returns metres.
                Dim noDataDistance As Double = New GeoCoordinate(CType(firstPoint.YCoord, Double), CType(firstPoint.XCoord, Double)).GetDistanceTo(New GeoCoordinate(CType(lastPoint.YCoord, Double), CType(lastPoint.XCoord, Double)))

                If noDataDistance < 1000 Then
                    lblDistanceNoData.Content = String.Concat(Convert.ToInt32(Math.Round(noDataDistance)).ToString, " m")
                Else
                    lblDistanceNoData.Content = String.Concat(Math.Round(noDataDistance / 1000.0, 2).ToString("0.0"), " km")
                End If
            End If
        End If

        ' Lines are grouped by machine ID, machine name and final work type. Only groups whose
        ' first line is no-data are turned into events.
        Dim distinctWorkTypes = lines.GroupWhile(Function(line1, line2) line1.MachineID = line2.MachineID AndAlso line1.MachineName = line2.MachineName AndAlso line1.FinalWorkType = line2.FinalWorkType).ToList
        Dim groups = distinctWorkTypes.Where(Function(g) g.First.FinalWorkType = "VALVOBEX_NO_DATA")

        ' Convert no data periods to ValvobexLogEvents. Since events have aggregation of 1 hour, create 1 event for each 
        ' hour of no data.
        For Each noDataRun As IEnumerable(Of ValvobexLogLine) In groups
            ' Each consecutive run of VALVOBEX_NO_DATA lines becomes one event at the run's first
            ' timestamp. Its length in hours is the line count times 12 s, so 300 lines give 1.0
            ' h.
            dbEvents.Add(New ValvobexLogEvent(noDataRun.First.MachineName, noDataRun.First.MachineID, noDataRun.First.TimeStamp, noDataRun.First.FinalWorkType, noDataRun.First.WorkDescription, noDataRun.First.WorkSite, noDataRun.First.Operator, Nothing,
                                         (noDataRun.Count * ValvobexLogStatistics.LOG_FILE_LINE_INTERVAL_IN_SECONDS) / 3600, Nothing, "", False, Nothing))
        Next

        ' Sorting by timestamp merges the database and synthetic events and sets the order the
        ' marker lookup relies on.
        dbEvents = dbEvents.OrderBy(Function(ev) ev.TimeStamp).ToList
        _events = dbEvents

        ' Each event is wrapped in a database event view model and cast to the base view-model
        ' type the events layer expects.
        eventsLayer.ValvobexLogEventViewModels = dbEvents.Select(Function(ev) New ValvobexLogDatabaseEventViewModel(ev, 0, False)).OfType(Of ValvobexLogEventViewModel).ToList
    End Sub
End Class
End Namespace
