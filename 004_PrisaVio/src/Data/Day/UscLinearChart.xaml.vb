' Plots one day of log lines on a C1 FlexChart as vibration, no-data, speed and battery series,
' plus overlay layers for events, battery state changes and a time selection. Refresh rebuilds
' every series from the DayViewModel each time DataContext changes, keeping only lines inside the
' statistics' calculated start and end times. Moving the line marker fills one shared tooltip from
' the nearest no-data or vibration line and the event covering that time, and highlights the
' nearest map marker. Mouse down, move and up drag a time range on the selection layer, which is
' handed to DayViewModel.SelectByTime on release. Check boxes and radio buttons switch series
' visibility and the x-axis range.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports C1.WPF.Chart
Imports C1.WPF.Chart.Interaction
Imports EvneTia
Imports PrisaVio.Converters
Imports PrisaVio.Data.Day.Map

Namespace Data.Day
Public Class UscLinearChart
#Region "ComputeValvobexLogLineSpeeds"
#Region "Classes"
    ''' <summary>
    ''' Immutable point that pairs a line's timestamp with its computed speed; these are the items
    ''' of SpeedSeries.
    ''' </summary>
    Public Class ValvobexLogLineSpeed
        Public ReadOnly Property TimeStamp As DateTime
        Public ReadOnly Property Speed As Double
        Public Sub New(timeStamp As DateTime, speed As Double)
            _TimeStamp = timeStamp
            _Speed = speed
        End Sub
    End Class
#End Region
#Region "Methods"
    ''' <summary>
    ''' Returns one speed point per input line, in enumeration order, so an empty input gives an
    ''' empty list. Each speed comes from GetSpeed on the line, given the line enumerated just
    ''' before it.
    ''' </summary>
    Public Shared Function ComputeValvobexLogLineSpeeds(eventLines As IEnumerable(Of ValvobexLogLine)) As List(Of ValvobexLogLineSpeed)
        Dim speedList = New List(Of ValvobexLogLineSpeed)
        Dim previousValvobexLogLine As ValvobexLogLine = Nothing
        For Each eventLine In eventLines
            ' On the first line previousValvobexLogLine is still Nothing, so GetSpeed gets no
            ' predecessor for it.
            Dim speed = eventLine.GetSpeed(previousValvobexLogLine)
            speedList.Add(New ValvobexLogLineSpeed(eventLine.TimeStamp, speed))
            ' The predecessor is whatever came before in eventLines, so the speeds depend on the
            ' order of the lines passed in.
            previousValvobexLogLine = eventLine
        Next
        Return (speedList)
    End Function
#End Region
#End Region
    ''' <summary>
    ''' Immutable point that pairs a line's timestamp with its battery level; these are the items of
    ''' BatterySeries.
    ''' </summary>
    Public Class ValvobexLogLineBattery
        Public ReadOnly Property TimeStamp As DateTime
        Public ReadOnly Property Battery As Integer
        Public Sub New(timeStamp As DateTime, battery As Integer)
            _TimeStamp = timeStamp
            _Battery = battery
        End Sub
    End Class

    ''' <summary>
    ''' One tooltip instance, reused as LineMarker content on every marker move and relabelled each
    ''' time.
    ''' </summary>
    Private ReadOnly _toolTip As New UscEventStatisticsChartTooltip
    ''' <summary>
    ''' Formats the selected range's length, in decimal hours, for the tooltip's time label.
    ''' </summary>
    Private ReadOnly _durationConverter As New DecimalHoursToStringConverter
    ''' <summary>
    ''' Nothing when DataContext is not a DayViewModel; Refresh and the marker handler return early
    ''' in that case.
    ''' </summary>
    Public ReadOnly Property DayViewModel As DayViewModel
        Get
            Return TryCast(DataContext, DayViewModel)
        End Get
    End Property
#Region "BasicData for Dependency Injection"
    ''' <summary>
    ''' Dependency property so the context menu for events can be set or bound from XAML; its
    ''' default is Nothing.
    ''' </summary>
    Public Shared ReadOnly EventContextMenuProperty As DependencyProperty =
                               DependencyProperty.Register(NameOf(EventContextMenu),
                                                           GetType(ContextMenu), GetType(UscLinearChart),
                                                           New PropertyMetadata(Nothing))

    Public Property EventContextMenu As ContextMenu
        Get
            Return GetValue(EventContextMenuProperty)
        End Get
        Set
            SetValue(EventContextMenuProperty, Value)
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Both icons are decoded once here rather than per use.
    ''' </summary>
    Private ReadOnly _batteryImage As ImageSource
    Private ReadOnly _pluggedInImage As ImageSource
    Public Sub New()
        InitializeComponent()
        ' The BeginInit/EndInit pair applies UriSource and the 24x24 decode size together before
        ' the image loads, so the bitmap is decoded at icon size.
        _batteryImage = New BitmapImage()
        CType(_batteryImage, BitmapImage).BeginInit()
        CType(_batteryImage, BitmapImage).UriSource =
            New Uri("pack://application:,,,/PrisaVio;component/Resources/battery.png", UriKind.RelativeOrAbsolute)
        CType(_batteryImage, BitmapImage).DecodePixelWidth = 24
        CType(_batteryImage, BitmapImage).DecodePixelHeight = 24
        CType(_batteryImage, BitmapImage).EndInit()
        _pluggedInImage = New BitmapImage()
        CType(_pluggedInImage, BitmapImage).BeginInit()
        CType(_pluggedInImage, BitmapImage).UriSource =
            New Uri("pack://application:,,,/PrisaVio;component/Resources/power.png", UriKind.RelativeOrAbsolute)
        CType(_pluggedInImage, BitmapImage).DecodePixelWidth = 24
        CType(_pluggedInImage, BitmapImage).DecodePixelHeight = 24
        CType(_pluggedInImage, BitmapImage).EndInit()
    End Sub

    ''' <summary>
    ''' Builds the tooltip for the marker position. A no-data line within 0.01 h (36 s) takes
    ''' priority over a vibration line within the same distance; with neither, the tooltip is
    ''' hidden. Alignment and the map highlight are updated either way.
    ''' </summary>
    Private Sub C1LineMarker_OnPositionChanged(sender As Object, e As PositionChangedArgs)
        If DayViewModel Is Nothing Then Return

        ' The series are still unset before the first Refresh with a view model, so there is
        ' nothing to look up yet.
        If DataSeries.ItemsSource Is Nothing OrElse
            NoDataSeries.ItemsSource Is Nothing Then
            DayViewModel.MapMarkerHighlight = Nothing
            Return
        End If

        ' X is NaN when the marker has no plot position, so no time can be derived.
        If Double.IsNaN(LineMarker.X) Then
            DayViewModel.MapMarkerHighlight = Nothing
            Return
        End If

        ' X-axis values are OLE Automation dates, matching the ToOADate bounds that Refresh sets.
        Dim currentPositionTimeStamp = Date.FromOADate(LineMarker.X)

        Dim tooltipContent As String = Nothing

        'Verify if not no data closer than 0.01 hour
        Dim nearestNoDataLine As ValvobexLogLine =
                        CType(NoDataSeries.ItemsSource,
                              IEnumerable(Of ValvobexLogLine)).OrderBy(Function(l As ValvobexLogLine) Math.Abs((l.TimeStamp - currentPositionTimeStamp).TotalHours)).FirstOrDefault
        If nearestNoDataLine IsNot Nothing Then
            If Math.Abs((nearestNoDataLine.TimeStamp - currentPositionTimeStamp).TotalHours) < 0.01 Then
                tooltipContent = My.Resources.NoData
            End If
        End If

        'Verify if vibration closer than 0.01 Hour
        If tooltipContent Is Nothing Then
            ' Same nearest-line search, this time over the filtered vibration lines.
            Dim nearestVibration As ValvobexLogLine =
                            CType(DataSeries.ItemsSource,
                                  IEnumerable(Of ValvobexLogLine)).OrderBy(Function(l As ValvobexLogLine) Math.Abs((l.TimeStamp - currentPositionTimeStamp).TotalHours)).FirstOrDefault
            If nearestVibration IsNot Nothing Then
                If Math.Abs((nearestVibration.TimeStamp - currentPositionTimeStamp).TotalHours) < 0.01 Then
                    ' The speed is matched by exact timestamp, which works because SpeedSeries is
                    ' built from the same lines as DataSeries. The ?. makes the result a nullable
                    ' Double, and no match becomes 0.
                    Dim speed = CType(SpeedSeries.ItemsSource, IEnumerable(Of ValvobexLogLineSpeed)).FirstOrDefault(
                                         Function(l As ValvobexLogLineSpeed) l.TimeStamp = nearestVibration.TimeStamp)?.Speed
                    If speed Is Nothing Then speed = 0
                    ' Example: ShakePercent 40 and speed 12.6 give "40%" and "13km/h" on two
                    ' lines, since CInt rounds.
                    tooltipContent =
                        $"{nearestVibration.ShakePercent.ToString}%{vbCrLf}{CInt(speed).ToString}km/h"
                End If
            End If
        End If

        'Hide tooltip if no data to display
        If tooltipContent Is Nothing Then
            _toolTip.Visibility = Visibility.Collapsed
        Else
            _toolTip.Visibility = Visibility.Visible

            ' While a range is being dragged, the time label shows the range and its length
            ' instead of the marker time. Example: a drag from 10:30 back to 10:00 is swapped and
            ' shows "10:00:00 -> 10:30:00 = " followed by the converter's text for 0.5 h.
            If selectionLayer.StartTime IsNot Nothing AndAlso selectionLayer.EndTime IsNot Nothing Then
                Dim startTime As DateTime = selectionLayer.StartTime.Value
                Dim endTime As DateTime = selectionLayer.EndTime.Value
                If endTime < startTime Then
                    Dim startTimeTemp = startTime
                    startTime = endTime
                    endTime = startTimeTemp
                End If
                _toolTip.lblTimeStamp.Content = $"{startTime.ToString("HH:mm:ss")} -> {endTime.ToString("HH:mm:ss")} = {_durationConverter.Convert((endTime - startTime).TotalHours, GetType(String), Nothing, CultureInfo.InvariantCulture)}"
            Else
                _toolTip.lblTimeStamp.Content = currentPositionTimeStamp.ToString("HH:mm:ss")
            End If
            _toolTip.lblIntensity.Content = tooltipContent

            LineMarker.Content = _toolTip

            ' Takes the first event whose interval strictly contains the marker time, from
            ' TimeStamp to TimeStamp plus EventIntervalAsDecimalHours. A time exactly on an
            ' event's start or end matches no event.
            Dim valvobexLogEvent =
                    CType(DayViewModel.ValvobexLogDatabaseEventViewModels,
                          IEnumerable(Of ValvobexLogDatabaseEventViewModel)).FirstOrDefault(
                                                     Function(ev) ev.TimeStamp < currentPositionTimeStamp AndAlso
                                                     currentPositionTimeStamp < ev.TimeStamp.Value.AddHours(ev.EventIntervalAsDecimalHours))
            If valvobexLogEvent IsNot Nothing Then
                Dim eventTypeName = valvobexLogEvent.EventType
                ' No-data events show no event name, but their comment is still shown.
                If eventTypeName = "VALVOBEX_NO_DATA" Then eventTypeName = Nothing
                _toolTip.lblEvent.Content = eventTypeName
                _toolTip.lblComment.Content = valvobexLogEvent.Comment
            Else
                _toolTip.lblEvent.Content = ""
                _toolTip.lblComment.Content = ""
            End If
        End If

        ' Set alignment of line marker
        If flexChart.AxisX.Convert(LineMarker.X) > flexChart.PlotRect.Width / 2 Then
            LineMarker.Alignment = LineMarkerAlignment.Left
        Else
            LineMarker.Alignment = LineMarkerAlignment.Right
        End If
        ' ConvertBack turns the mouse's pixel Y into a data value. Below 50 the vertical flag is
        ' Top, otherwise Bottom, and it is OR-ed with the horizontal flag.
        If flexChart.AxisY.ConvertBack(Mouse.GetPosition(flexChart).Y) < 50 Then
            LineMarker.Alignment = LineMarker.Alignment Or LineMarkerAlignment.Top
        Else
            LineMarker.Alignment = LineMarker.Alignment Or LineMarkerAlignment.Bottom
        End If

        ' Nearest map marker by time, with the same sort-per-move cost as above.
        Dim mapPoint = CType(DayViewModel.MapMarkers,
                             IEnumerable(Of MapMarker)).OrderBy(Function(m As MapMarker) Math.Abs((m.TimeStamp - currentPositionTimeStamp).TotalHours)).FirstOrDefault

        ' The map tolerance is 0.1 h (6 minutes), ten times the tooltip's 0.01 h. A further marker
        ' clears the highlight instead.
        If mapPoint Is Nothing OrElse Math.Abs((mapPoint.TimeStamp - currentPositionTimeStamp).TotalHours) > 0.1 Then
            DayViewModel.MapMarkerHighlight = Nothing
            Return
        End If

        ' The highlight is a new MapMarker built from the nearest marker's coordinates and time.
        DayViewModel.MapMarkerHighlight = New MapMarker(mapPoint.XCoord, mapPoint.YCoord, mapPoint.TimeStamp, False)
    End Sub

    ''' <summary>
    ''' If the chart's context menu is open when the mouse leaves, hiding is deferred until the menu
    ''' closes, so the marker stays in place while the menu is used. With no menu, ?. gives Nothing,
    ''' which counts as False here.
    ''' </summary>
    Private Sub FlexChart_OnMouseLeave(sender As Object, e As MouseEventArgs)
        If flexChart.ContextMenu?.IsVisible Then
            AddHandler flexChart.ContextMenu.IsVisibleChanged, AddressOf FlexChartContextMenu_IsVisibleChanged
        Else
            If DayViewModel IsNot Nothing Then DayViewModel.MapMarkerHighlight = Nothing
            If LineMarker IsNot Nothing Then LineMarker.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Hides the marker only if the mouse has not come back onto the chart, then unsubscribes so it
    ''' runs for a single menu close.
    ''' </summary>
    Private Sub FlexChartContextMenu_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If Not flexChart.IsMouseOver Then
            LineMarker.Visibility = Visibility.Hidden
        End If
        RemoveHandler flexChart.ContextMenu.IsVisibleChanged, AddressOf FlexChartContextMenu_IsVisibleChanged
    End Sub

    Private Sub FlexChart_OnMouseEnter(sender As Object, e As MouseEventArgs)
        LineMarker.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' With no view model, every series and layer is cleared and NaN axis bounds hand the x range
    ''' back to the chart.
    ''' </summary>
    Private Sub Refresh()
        If DayViewModel Is Nothing Then
            flexChart.AxisX.Min = Double.NaN
            flexChart.AxisX.Max = Double.NaN
            DataSeries.ItemsSource = Nothing
            NoDataSeries.ItemsSource = Nothing
            SpeedSeries.ItemsSource = Nothing
            BatterySeries.ItemsSource = Nothing
            eventsLayer.ValvobexLogEventViewModels = Nothing
            batteryLayer.BatteryEvents = Nothing
            Exit Sub
        End If

        ' Keeps only lines inside CalculatedStartTime and CalculatedEndTime, both inclusive, and a
        ' bound that is Nothing leaves that side open. The result is copied into a List because
        ' RadShow24h_OnChecked casts DataSeries.ItemsSource back to List(Of ValvobexLogLine).
        Dim dataLines =
                New List(Of ValvobexLogLine)(
                CType(DayViewModel.ValvobexLogLines,
                              IEnumerable(Of ValvobexLogLine)).Where(Function(l As ValvobexLogLine)
                                                                    If Me.DayViewModel.Statistics.CalculatedStartTime IsNot Nothing AndAlso
                                                                       l.TimeStamp < Me.DayViewModel.Statistics.CalculatedStartTime Then Return False
                                                                    If Me.DayViewModel.Statistics.CalculatedEndTime IsNot Nothing AndAlso
                                                                       l.TimeStamp > Me.DayViewModel.Statistics.CalculatedEndTime Then Return False
                                                                    Return True
                                                                End Function))
        DataSeries.ItemsSource = dataLines
        ' IsChecked is a nullable Boolean, and Nothing counts as unchecked here. This matches the
        ' Legend value set by ChkShowVibration_OnUnchecked.
        DataSeries.Visibility = If(chkShowVibration.IsChecked,
                                   C1.Chart.SeriesVisibility.Visible,
                                   C1.Chart.SeriesVisibility.Legend)

        ' No-data lines are taken from all lines, so unlike dataLines they are not limited to the
        ' calculated start and end times.
        NoDataSeries.ItemsSource = CType(DayViewModel.ValvobexLogLines,
                              IEnumerable(Of ValvobexLogLine)).Where(Function(l As ValvobexLogLine) l.WorkType = "VALVOBEX_NO_DATA").ToList

        ' Speeds come from the filtered lines, so the first line inside the range gets no
        ' predecessor even when earlier lines exist.
        SpeedSeries.ItemsSource = ComputeValvobexLogLineSpeeds(dataLines)
        SpeedSeries.Visibility = If(chkShowSpeed.IsChecked,
                                   C1.Chart.SeriesVisibility.Visible,
                                   C1.Chart.SeriesVisibility.Legend)

        ' One battery point per filtered line, no-data lines included.
        BatterySeries.ItemsSource =
            CType(dataLines, IEnumerable(Of ValvobexLogLine)).Select(
                Function(l As ValvobexLogLine) New ValvobexLogLineBattery(l.TimeStamp, l.BatteryLevel)).ToList

        ' Only ValvobexLogEventViewModel instances are drawn on the events layer.
        eventsLayer.ValvobexLogEventViewModels = DayViewModel.ValvobexLogDatabaseEventViewModels.OfType(Of ValvobexLogEventViewModel).ToList

        ' The range runs from midnight of the first line's date to midnight after the last line's
        ' date. Data spanning two dates gives 48 h. First and Last only bound the data if
        ' ValvobexLogLines is in time order.
        If radShow24h.IsChecked AndAlso dataLines.Any Then
            flexChart.AxisX.Min = dataLines.First().TimeStamp.Date.ToOADate
            flexChart.AxisX.Max = dataLines.Last().TimeStamp.Date.AddDays(1).ToOADate
        Else
            flexChart.AxisX.Min = Double.NaN
            flexChart.AxisX.Max = Double.NaN
        End If

        'Battery event
        Dim batteryEvents = New List(Of BatteryEvent)
        ' Stays Nothing until the first line that is not no-data, so that line can only set the
        ' starting state and never produces an event.
        Dim previousValvobexPluggedInStatus As Boolean? = Nothing
        For Each line In dataLines.Where(Function(l As ValvobexLogLine) l.WorkType <> "VALVOBEX_NO_DATA")
            If previousValvobexPluggedInStatus IsNot Nothing Then
                ' An event is recorded at each change in IsPluggedIn between consecutive lines.
                ' Example: states False, False, True, True, False give PluggedIn at the third line
                ' and OnBattery at the fifth.
                If previousValvobexPluggedInStatus <> line.IsPluggedIn Then
                    Dim batteryAnnotation = New Annotation.Image
                    batteryAnnotation.Attachment = C1.Chart.Annotation.AnnotationAttachment.DataCoordinate
                    batteryAnnotation.Location = New Point(line.TimeStamp.ToOADate(), 95)
                    batteryAnnotation.Height = 24
                    batteryAnnotation.Width = 24
                    If line.IsPluggedIn Then
                        batteryAnnotation.Source = _pluggedInImage
                    Else
                        batteryAnnotation.Source = _batteryImage
                    End If
                    ' The event carries the line's timestamp, its decimal hour and the new state.
                    batteryEvents.Add(New BatteryEvent(line.TimeStamp, line.TimeStampAsDecimalHour,
                                                       If(line.IsPluggedIn, BatteryEvent.BatteryEventType.PluggedIn, BatteryEvent.BatteryEventType.OnBattery)))
                End If
            End If
            previousValvobexPluggedInStatus = line.IsPluggedIn
        Next
        batteryLayer.BatteryEvents = batteryEvents

    End Sub

    ''' <summary>
    ''' Each DataContext change rebuilds the whole chart from the new view model.
    ''' </summary>
    Private Sub UscLinearChart_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Refresh()
    End Sub

    ''' <summary>
    ''' Starts a selection at the time under the cursor. A NaN conversion leaves StartTime as it
    ''' was.
    ''' </summary>
    Private Sub FlexChart_OnMouseDown(sender As Object, e As MouseButtonEventArgs)
        If Not Double.IsNaN(flexChart.AxisX.ConvertBack(e.GetPosition(flexChart).X)) Then
            selectionLayer.StartTime = Date.FromOADate(flexChart.AxisX.ConvertBack(e.GetPosition(flexChart).X))
        End If
    End Sub

    ''' <summary>
    ''' A move with neither button pressed clears both ends, so a selection only lasts while a
    ''' button is held. While a button is down, each move sets the end to the cursor's time.
    ''' </summary>
    Private Sub FlexChart_OnMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton <> MouseButtonState.Pressed AndAlso e.RightButton <> MouseButtonState.Pressed Then
            selectionLayer.StartTime = Nothing
            selectionLayer.EndTime = Nothing
            Exit Sub
        End If

        Dim currentTime = flexChart.AxisX.ConvertBack(e.GetPosition(flexChart).X)
        If Not Double.IsNaN(currentTime) Then
            selectionLayer.EndTime = Date.FromOADate(currentTime)
        End If
    End Sub

    ''' <summary>
    ''' On release, the dragged range is ordered and passed to SelectByTime. Without a start there
    ''' is nothing to do.
    ''' </summary>
    Private Sub FlexChart_OnPreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim startTime As DateTime? = selectionLayer.StartTime
        Dim endTime As DateTime? = selectionLayer.EndTime

        Select Case True
            Case Not startTime.HasValue 'No Selection started
            'Do nothing
            Case Else
                ' A click with no drag has no end time, so the range collapses to a single instant
                ' (start equals end).
                If Not endTime.HasValue Then endTime = startTime
                If endTime < startTime Then
                    Dim dummy As DateTime? = startTime
                    startTime = endTime
                    endTime = dummy
                End If

                ' Keep the current selection on a right click single point inside a selected event
                If e.ChangedButton <> MouseButton.Right OrElse startTime <> endTime OrElse
                   Not DayViewModel.ValvobexLogDatabaseEventViewModels.Any(Function(valvobexLogEvent As ValvobexLogDatabaseEventViewModel) valvobexLogEvent.IsSelected AndAlso valvobexLogEvent.TimeStamp < startTime AndAlso startTime < valvobexLogEvent.TimeStamp.Value.AddHours(valvobexLogEvent.EventIntervalAsDecimalHours)) Then
                    ' The bounds reach SelectByTime in ascending order; the map highlight is then
                    ' cleared.
                    DayViewModel.SelectByTime(startTime.Value, endTime.Value)
                    DayViewModel.MapMarkerHighlight = Nothing
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Hands the control's DataContext to the menu item, because a context menu is not in the
    ''' control's visual tree and does not inherit it.
    ''' </summary>
    Private Sub FrameworkElement_OnLoaded(sender As Object, e As RoutedEventArgs)
        CType(sender, MenuItem).DataContext = DataContext
    End Sub

    ''' <summary>
    ''' NaN bounds let the chart size the x axis to the data.
    ''' </summary>
    Private Sub RadShowDataExtent_OnChecked(sender As Object, e As RoutedEventArgs)
        flexChart.AxisX.Min = Double.NaN
        flexChart.AxisX.Max = Double.NaN
    End Sub

    ''' <summary>
    ''' Needs a prior Refresh, since ItemsSource is Nothing before that. The upper bound here is one
    ''' second before the next midnight, while Refresh uses midnight itself.
    ''' </summary>
    Private Sub RadShow24h_OnChecked(sender As Object, e As RoutedEventArgs)
        Dim dataLines = CType(DataSeries.ItemsSource, List(Of ValvobexLogLine))
        If dataLines Is Nothing OrElse Not dataLines.Any Then Exit Sub
        flexChart.AxisX.Min = dataLines.First().TimeStamp.Date.ToOADate
        flexChart.AxisX.Max = dataLines.Last().TimeStamp.Date.AddDays(1).AddSeconds(-1).ToOADate
    End Sub

    ''' <summary>
    ''' Each time the menu opens, each approbation item is checked only if every selected event has
    ''' that value. All is True on an empty selection, so with nothing selected all three items are
    ''' checked.
    ''' </summary>
    Private Sub DatabaseEventContextMenu_OnIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If e.NewValue = False Then Exit Sub
        Dim menu As ContextMenu = sender
        Dim selectedManyEventViewModels = DayViewModel.SelectedValvobexLogDatabaseEventViewModels
        ' Single requires exactly one MenuItem with each name and throws otherwise.
        menu.Items.OfType(Of MenuItem)().
            Single(Function(item As MenuItem)
                       Return item.Name = "menuPaid"
                   End Function).IsChecked = selectedManyEventViewModels.All(
                Function(eventViewModel)
                    Return eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Paid
                End Function)

        menu.Items.OfType(Of MenuItem)().
        Single(Function(item As MenuItem)
                   Return item.Name = "menuUnpaid"
               End Function).IsChecked = selectedManyEventViewModels.All(
            Function(eventViewModel)
                Return eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Unpaid
            End Function)

        menu.Items.OfType(Of MenuItem)().
      Single(Function(item As MenuItem)
                 Return item.Name = "menuExcluded"
             End Function).IsChecked = selectedManyEventViewModels.All(
          Function(eventViewModel)
              Return eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Excluded
          End Function)
    End Sub

    ''' <summary>
    ''' Each time the menu loads, the custom-column items are rebuilt: the previous ones, tagged
    ''' "custom", are removed so repeated loads do not duplicate them. Then one item per custom
    ''' column is inserted.
    ''' </summary>
    Private Sub DatabaseEventContextMenu_OnLoaded(sender As Object, e As RoutedEventArgs)
        Dim menu As ContextMenu = sender

        'Remove customColumn menuItem
        For Each customColumnMenuItem In
            menu.Items.OfType(Of MenuItem)().
                     Where(Function(m As MenuItem) m.Tag = "custom").ToList
            menu.Items.Remove(customColumnMenuItem)
        Next

        'Add customColumns menuItem
        Dim currentDataViewModel = DayViewModel.DataViewModel
        If currentDataViewModel IsNot Nothing Then
            ' New items go right after the single item tagged "menuItemComment"; Single throws if
            ' that item is absent or appears more than once.
            Dim index As Integer = menu.Items.IndexOf(menu.Items.OfType(Of MenuItem)().
            Single(Function(i As MenuItem) i.Tag = "menuItemComment")) + 1
            For Each customColumn In currentDataViewModel.CustomColumns
                Dim customMenuItem = New MenuItem With {.Header = customColumn.Name, .Tag = "custom"}
                ' Each item runs the edit command with its own custom column as the parameter.
                customMenuItem.Command = DayViewModel.EditSelectedEventsCustomColumnCommand
                customMenuItem.CommandParameter = customColumn
                AddHandler customMenuItem.Click, Sub(o As Object, args As RoutedEventArgs)
                                                 End Sub
                menu.Items.Insert(index, customMenuItem)
                ' Advancing the index keeps the inserted items in CustomColumns order.
                index += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unchecking sets Legend rather than Visible, the same value Refresh uses for an unchecked
    ''' box.
    ''' </summary>
    Private Sub ChkShowSpeed_OnChecked(sender As Object, e As RoutedEventArgs)
        SpeedSeries.Visibility = C1.Chart.SeriesVisibility.Visible
    End Sub

    Private Sub ChkShowSpeed_OnUnchecked(sender As Object, e As RoutedEventArgs)
        SpeedSeries.Visibility = C1.Chart.SeriesVisibility.Legend
    End Sub

    ''' <summary>
    ''' Battery visibility also toggles the overlay layer that shows plug-in and on-battery changes.
    ''' </summary>
    Private Sub ChkShowBattery_OnChecked(sender As Object, e As RoutedEventArgs)
        BatterySeries.Visibility = C1.Chart.SeriesVisibility.Visible
        batteryLayer.Visibility = Visibility.Visible
    End Sub

    Private Sub ChkShowBattery_OnUnchecked(sender As Object, e As RoutedEventArgs)
        BatterySeries.Visibility = C1.Chart.SeriesVisibility.Legend
        batteryLayer.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Only DataSeries is toggled; the no-data series keeps its visibility.
    ''' </summary>
    Private Sub ChkShowVibration_OnChecked(sender As Object, e As RoutedEventArgs)
        DataSeries.Visibility = C1.Chart.SeriesVisibility.Visible
    End Sub

    Private Sub ChkShowVibration_OnUnchecked(sender As Object, e As RoutedEventArgs)
        DataSeries.Visibility = C1.Chart.SeriesVisibility.Legend
    End Sub
End Class
End Namespace
