' Debug window that stacks one UscSplitDebug chart per sequence of ValvobexLogLine and keeps their
' time axes scrolled together. When the window loads, each sequence is filled into a continuous
' list with VALVOBEX_NO_DATA entries, plotted, split into grouped events with durations for the
' events layer, and added to StackPanel. A ValueChanged handler on each chart's AxisScrollbar
' copies its range to every other chart, guarded by a flag that all the handlers share.
Imports System.ComponentModel
Imports EvneTia
Imports C1.WPF.Chart.Interaction
Imports Xceed.Wpf.AvalonDock.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports PrisaVio.WPF

Namespace Data
    Public Class WndSplitDebug
        Inherits DialogWindow
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Each inner list becomes one chart, and it must hold at least one line because First and
        ''' Last are called on it during loading.
        ''' </summary>
        Private ReadOnly _lines As List(Of List(Of ValvobexLogLine))

        Public Sub New(lines As List(Of List(Of ValvobexLogLine)))

            _lines = lines

            InitializeComponent()

        End Sub

        Private Sub BtnClose_OnClick(sender As Object, e As RoutedEventArgs)
            Close()
        End Sub

        Public Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        Private Async Sub WndValvobexLogEventStatistics_OnLoaded(sender As Object, e As RoutedEventArgs)

            ' Shared by the scrollbars' handlers: while one sets the other scrollbars, which raise
            ' their own ValueChanged, their handlers do not write their values back.
            Dim isSynchronizing As Boolean

            For Each sequenceLines In _lines


                Dim splitDebugControl = New UscSplitDebug()
                ' The filled list spans the first to the last timestamp. Its VALVOBEX_NO_DATA entries
                ' are plotted again as their own series.
                Dim filledList = ValvobexLogStatistics.FillGapsWithNoData(sequenceLines, sequenceLines.First().TimeStamp, sequenceLines.Last().TimeStamp).ToList()
                splitDebugControl.DataSeries.ItemsSource = filledList

                splitDebugControl.NoDataSeries.ItemsSource = filledList.Where(Function(l) l.FinalWorkType = "VALVOBEX_NO_DATA").ToList()

                ' Groups are formed by GroupWhile with a predicate comparing the FinalWorkType of
                ' two lines, and each group becomes one event.
                Dim groupedEvents = filledList _
                    .GroupWhile(Function(l1, l2) l1.FinalWorkType = l2.FinalWorkType) _
                    .ToList()
                Dim eventsList = New List(Of ValvobexLogEventViewModel)()

                For Each groupedEvent In groupedEvents
                    ' Hours come from the line count, and '/' yields a Double so partial hours are
                    ' kept; for example 90 lines at a 60-second interval give 5400 / 3600 = 1.5
                    ' hours.
                    Dim duration = (groupedEvent.Count() * ValvobexLogStatistics.LOG_FILE_LINE_INTERVAL_IN_SECONDS) / 3600
                    Dim finalWorktype As String
                    If groupedEvent.First.FinalWorkType = "VALVOBEX_PAUSE_AUTO" Then
                        Dim d As TimeSpan = TimeSpan.FromHours(duration)
                        ' TotalHours is floored instead of using Hours, so pauses longer than a
                        ' day are not wrapped; 25.5 hours reads 25:30:00.
                        finalWorktype = $"{CInt(Math.Floor(d.TotalHours)):00}:{d.Minutes:00}:{d.Seconds:00}"
                    Else
                        finalWorktype = groupedEvent.First().FinalWorkType
                    End If

                    ' The event starts at the group's first timestamp, and the flag passed after
                    ' duration marks VALVOBEX_PAUSE_AUTO groups, whose label is the formatted
                    ' duration instead of the work type.
                    eventsList.Add(New ValvobexLogDatabaseEventViewModel(New ValvobexLogEvent("", "", groupedEvent.First().TimeStamp,
                                        finalWorktype, "", "", "", "", duration, groupedEvent.First().FinalWorkType = "VALVOBEX_PAUSE_AUTO", "", False, Nothing), 0, False)
                    )
                Next

                splitDebugControl.eventsLayer.ValvobexLogEventViewModels = eventsList

                StackPanel.Children.Add(splitDebugControl)
                ' Il y a un conflit lors du découpage de date quand il y a beaucoup de données
                ' Conflit sur variable _AxisTimeMin/Max et _suspendAxisScalesChanged du chart AXE.
                ' Pour que l'axe change après avoir paramètré lowerValue et UpperValue il faut await
                Await Task.Delay(100)

                ' The handler reads StackPanel's children when it fires, so it reaches every chart
                ' added by then, including charts created after this one.
                AddHandler splitDebugControl.AxisScrollbar.ValueChanged, Sub(o, args)

                                                                             If Not isSynchronizing Then
                                                                                 Try
                                                                                     isSynchronizing = True

                                                                                     Dim axeScrollBar = DirectCast(o, C1AxisScrollbar)
                                                                                     ' The source chart is found from the scrollbar's
                                                                                     ' parent so it can be skipped while copying.
                                                                                     Dim sourceControl = axeScrollBar.Parent.FindVisualAncestor(Of UscSplitDebug)()

                                                                                     For Each splitDebugControl In StackPanel.Children.OfType(Of UscSplitDebug)()
                                                                                         If Not sourceControl.Equals(splitDebugControl) Then
                                                                                             ' Setting these raises ValueChanged on the target
                                                                                             ' scrollbar, and its handler returns at once because
                                                                                             ' isSynchronizing is already True.
                                                                                             splitDebugControl.AxisScrollbar.LowerValue = axeScrollBar.LowerValue
                                                                                             splitDebugControl.AxisScrollbar.UpperValue = axeScrollBar.UpperValue
                                                                                         End If
                                                                                     Next
                                                                                 Finally
                                                                                     ' Reset in Finally so an exception while copying
                                                                                     ' does not leave synchronization disabled for every
                                                                                     ' chart.
                                                                                     isSynchronizing = False
                                                                                 End Try
                                                                             End If
                                                                         End Sub
            Next


        End Sub
    End Class
End Namespace
