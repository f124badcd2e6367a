Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Data.Day.Map

Namespace Data.Day
    ''' <summary>
    ''' One day of a machine's week: its lines, events, statistics and waypoints, what the day
    ''' chart, the linear chart and the map draw of them, and the event selection the three views
    ''' and the grid share. DataViewModel is Nothing for a chart rendered for a report.
    ''' </summary>
    Public Class DayViewModel
        Implements INotifyPropertyChanged

#Region "Attributes"

        ''' <summary>
        ''' Builds one day's derived display data once, in the constructor: dial marks and battery
        ''' changes come from the lines that carry data, and map markers come from every line with
        ''' both coordinates. The commands are built there too, and each hands the currently
        ''' selected database events to the owning DataViewModel. SelectByTime and SelectEvents are
        ''' the only places that set IsSelected. They also update the map markers, notify the dial,
        ''' and raise the selection and zoom events. HourRangesToHighlight is recomputed on every
        ''' read from the events' current state.
        ''' </summary>
        Public ReadOnly Property Machine As LogMachine
        Public ReadOnly Property [Date] As Date
        Public ReadOnly Property Statistics As ValvobexLogStatistics
        Public ReadOnly Property DataViewModel As DataViewModel
        Public ReadOnly Property ValvobexLogLines As List(Of ValvobexLogLine)
        Public ReadOnly Property Waypoints As List(Of ValvobexLogWaypoint)
        Public ReadOnly Property ValvobexLogEventViewModels As List(Of ValvobexLogEventViewModel)
        ''' <summary>
        ''' Filled by OfType over the same list, so these are the same instances as in
        ''' ValvobexLogEventViewModels; only these take part in selection and highlighting.
        ''' </summary>
        Public ReadOnly Property ValvobexLogDatabaseEventViewModels As List(Of ValvobexLogDatabaseEventViewModel)
        Public ReadOnly Property Marks As List(Of Mark)
        Public ReadOnly Property BatteryEvents As List(Of BatteryEvent)
        Public ReadOnly Property MapMarkers As List(Of MapMarker)

        ''' <summary>
        ''' The same value as Date, under the name the grid compares with.
        ''' </summary>
        Public ReadOnly Property Day As Date
            Get
                Return [Date]
            End Get
        End Property

        ''' <summary>
        ''' Built anew on each read, so it always reflects the current IsSelected flags and callers
        ''' get their own list.
        ''' </summary>
        Public ReadOnly Property SelectedValvobexLogDatabaseEventViewModels As List(Of ValvobexLogDatabaseEventViewModel)
            Get
                Return ValvobexLogDatabaseEventViewModels.Where(Function(e) e.IsSelected).ToList
            End Get
        End Property

        Private _mapMarkerHighlight As MapMarker
        Public Property MapMarkerHighlight As MapMarker
            Get
                Return _mapMarkerHighlight
            End Get
            Set(value As MapMarker)
                _mapMarkerHighlight = value
                RaisePropertyChanged(NameOf(MapMarkerHighlight))
            End Set
        End Property

        Private _additionalHourRangesToHighlight As List(Of ChartControl.HourRangeHighlight)
        ''' <summary>
        ''' Ranges drawn on the dial besides the events'; Nothing draws none.
        ''' </summary>
        Public Property AdditionalHourRangesToHighlight As List(Of ChartControl.HourRangeHighlight)
            Get
                Return _additionalHourRangesToHighlight
            End Get
            Set(value As List(Of ChartControl.HourRangeHighlight))
                _additionalHourRangesToHighlight = value
                ' Notifies HourRangesToHighlight rather than this property, because the dial reads
                ' the combined list, which appends these ranges.
                RaisePropertyChanged(NameOf(HourRangesToHighlight))
            End Set
        End Property

        ''' <summary>
        ''' One range per database event on the dial: excluded events hatched, selected events
        ''' always drawn and on top, the others only under the pointer.
        ''' </summary>
        Public ReadOnly Property HourRangesToHighlight As List(Of ChartControl.HourRangeHighlight)
            Get
                ' Rebuilt on every read: event ranges come first in list order, and the additional
                ' ranges are appended after them.
                Dim ranges As New List(Of ChartControl.HourRangeHighlight)
                For Each e In ValvobexLogDatabaseEventViewModels
                    ' Every database event must have a TimeStamp, because Value is read
                    ' unconditionally; e.g. 08:30 lasting 1.5 h gives the range 8.5 to 10.0.
                    Dim from As Double = e.TimeStamp.Value.ToDecimalHours
                    If e.Approbation = ValvobexLogEventViewModel.ApprobationValues.Excluded Then
                        ranges.Add(New ChartControl.DisabledHourRangeHighlight(from, from + e.EventIntervalAsDecimalHours))
                    Else
                        ' Selection chooses blue over gray and flips the two flags that follow the
                        ' color.
                        ranges.Add(New ChartControl.HourRangeHighlight(from, from + e.EventIntervalAsDecimalHours, If(e.IsSelected, Colors.DodgerBlue, Colors.Gray), Not e.IsSelected, e.IsSelected))
                    End If
                Next
                If AdditionalHourRangesToHighlight IsNot Nothing Then ranges.AddRange(AdditionalHourRangesToHighlight)
                Return ranges
            End Get
        End Property

        Public ReadOnly Property EditStatisticsCommand As ICommand
        Public ReadOnly Property EditSelectedEventsCustomColumnCommand As ICommand
        Public ReadOnly Property SetSelectedEventsApprobationAsPaidCommand As ICommand
        Public ReadOnly Property SetSelectedEventsApprobationAsUnpaidCommand As ICommand
        Public ReadOnly Property SetSelectedEventsApprobationAsExcludedCommand As ICommand

#End Region

#Region "De/Constructor"

        Public Sub New(machine As LogMachine, day As Date, lines As List(Of ValvobexLogLine), events As List(Of ValvobexLogEventViewModel), statistics As ValvobexLogStatistics, waypoints As List(Of ValvobexLogWaypoint), dataViewModel As DataViewModel)
            Me.Machine = machine
            Me.Date = day
            Me.ValvobexLogLines = lines
            Me.ValvobexLogEventViewModels = events
            ' Same instances, so a flag set through either list is seen through both.
            Me.ValvobexLogDatabaseEventViewModels = events.OfType(Of ValvobexLogDatabaseEventViewModel).ToList
            Me.Statistics = statistics
            Me.Waypoints = waypoints
            Me.DataViewModel = dataViewModel

            ' One tick per logged line around the dial (15 degrees an hour), darker with more
            ' vibration; no-data fillers get none.
            Dim dataLines = lines.Where(Function(l) l.WorkType <> ValvobexLogStatistics.NO_DATA_WORK_TYPE).ToList
            ' Degrees are decimal hours times 15, e.g. 06:30 maps to 97.5; shake is clamped to
            ' 0..1, so 150 % gives 1 and a negative value gives 0.
            Marks = dataLines.Select(Function(l) New Mark(l.TimeStampAsDecimalHour * 15, Math.Max(0, Math.Min(1, l.ShakePercent / 100)))).ToList

            ' A battery event wherever the plugged-in state differs from the line before.
            BatteryEvents = New List(Of BatteryEvent)
            ' Starts at the second line so that each line is compared with its predecessor; fewer
            ' than two data lines give no events. No-data lines were removed, so a change across a
            ' gap is reported at the first line after it.
            For i = 1 To dataLines.Count - 1
                If dataLines(i).IsPluggedIn <> dataLines(i - 1).IsPluggedIn Then
                    BatteryEvents.Add(New BatteryEvent(dataLines(i).TimeStamp, dataLines(i).TimeStampAsDecimalHour, If(dataLines(i).IsPluggedIn, BatteryEvent.BatteryEventType.PluggedIn, BatteryEvent.BatteryEventType.OnBattery)))
                End If
            Next

            ' Uses all lines with both coordinates, fillers included; a marker is flagged when its
            ' time falls inside any excluded event.
            MapMarkers = lines.Where(Function(l) l.XCoord.HasValue AndAlso l.YCoord.HasValue).
                Select(Function(l) New MapMarker(l.XCoord.Value, l.YCoord.Value, l.TimeStamp, ValvobexLogDatabaseEventViewModels.Any(Function(e) e.Approbation = ValvobexLogEventViewModel.ApprobationValues.Excluded AndAlso IsInEvent(e, l.TimeStamp)))).ToList

            ' Each lambda reads the selection when it runs, not now; with a Nothing dataViewModel,
            ' CanExecute keeps the commands from running.
            EditStatisticsCommand = New Commands.EditStatisticsCommand(Me)
            EditSelectedEventsCustomColumnCommand = New SelectedEventsCommand(Me, Function(p) dataViewModel.EditCustomColumn(SelectedValvobexLogDatabaseEventViewModels.Cast(Of ValvobexLogEventViewModel).ToList, CType(p, CustomColumn)))
            SetSelectedEventsApprobationAsPaidCommand = New SelectedEventsCommand(Me, Function(p) dataViewModel.SetEventsApprobation(SelectedValvobexLogDatabaseEventViewModels, True))
            SetSelectedEventsApprobationAsUnpaidCommand = New SelectedEventsCommand(Me, Function(p) dataViewModel.SetEventsApprobation(SelectedValvobexLogDatabaseEventViewModels, False))
            SetSelectedEventsApprobationAsExcludedCommand = New SelectedEventsCommand(Me, Function(p) dataViewModel.SetEventsExcluded(SelectedValvobexLogDatabaseEventViewModels, True))
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Selects the events that overlap from..to; when both are the same instant, the event
        ''' holding it. Every other event of the day is unselected.
        ''' </summary>
        Public Sub SelectByTime(from As Date, [to] As Date)
            ' Overlap test: the event starts at or before to and ends after from. With from = to =
            ' 09:00, an event from 08:00 to 09:00 is not chosen, but one starting at 09:00 is.
            SelectEvents(ValvobexLogDatabaseEventViewModels.Where(Function(e) e.TimeStamp.Value <= [to] AndAlso from < e.TimeStamp.Value.AddHours(e.EventIntervalAsDecimalHours)).ToList)
        End Sub

        Public Sub SelectEvents(events As List(Of ValvobexLogDatabaseEventViewModel))
            For Each e In ValvobexLogDatabaseEventViewModels
                ' Events outside this day's list are ignored; every event that is not in the list
                ' is unselected.
                e.IsSelected = events.Contains(e)
            Next
            Dim selected = SelectedValvobexLogDatabaseEventViewModels
            For Each marker In MapMarkers
                ' A marker is selected when its time lies inside any selected event, using the
                ' same half-open rule as IsInEvent.
                marker.IsSelected = selected.Any(Function(e) IsInEvent(e, marker.TimeStamp))
            Next
            ' Needed because the getter depends on IsSelected, which changed without notifying
            ' this property.
            RaisePropertyChanged(NameOf(HourRangesToHighlight))
            RaiseEvent OnEventSelectionChanged(Me, EventArgs.Empty)
            ' Raised after the markers were updated, so handlers see the new marker selection.
            RaiseEvent ZoomToSelectedMarkers(Me, EventArgs.Empty)
        End Sub

        Public Sub Unselect()
            ' An empty list clears every event and marker and still raises both events.
            SelectEvents(New List(Of ValvobexLogDatabaseEventViewModel))
        End Sub

        ''' <summary>
        ''' Opens the day's comment and approver; OK saves the statistics and reloads the week.
        ''' </summary>
        Public Async Function EditStatistics() As Task
            ' Requires a DataViewModel, so this is not usable on a report chart.
            Dim editWindow As New WndEditStatistics(Statistics) With {.Owner = DataViewModel.Window}
            If Not editWindow.ShowDialog Then Return
            ' Saves the same Statistics instance that was handed to the dialog; cancelling returns
            ' before any database write.
            Await Database.UpdateStatistics({Statistics}.ToList)
            Await DataViewModel.Refresh()
        End Function

        Private Shared Function IsInEvent(e As ValvobexLogDatabaseEventViewModel, time As Date) As Boolean
            ' Start inclusive, end exclusive, so a time exactly at an event's end belongs to the
            ' event that follows.
            Return e.TimeStamp.Value <= time AndAlso time < e.TimeStamp.Value.AddHours(e.EventIntervalAsDecimalHours)
        End Function

        Private Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

        Public Event OnEventSelectionChanged As EventHandler
        Public Event ZoomToSelectedMarkers As EventHandler
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' A chart menu command on the day's selected events; it needs edit rights and a selection.
        ''' Errors are shown like the grid's.
        ''' </summary>
        Private Class SelectedEventsCommand
            Implements ICommand

            Private ReadOnly _dayViewModel As DayViewModel
            Private ReadOnly _execute As Func(Of Object, Task)

            Public Sub New(dayViewModel As DayViewModel, execute As Func(Of Object, Task))
                _dayViewModel = dayViewModel
                _execute = execute
            End Sub

            ''' <summary>
            ''' Forwarding to RequerySuggested lets WPF re-query CanExecute on input changes; the
            ''' empty RaiseEvent means the command never signals by itself.
            ''' </summary>
            Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
                AddHandler(value As EventHandler)
                    AddHandler CommandManager.RequerySuggested, value
                End AddHandler
                RemoveHandler(value As EventHandler)
                    RemoveHandler CommandManager.RequerySuggested, value
                End RemoveHandler
                RaiseEvent(sender As Object, e As EventArgs)
                End RaiseEvent
            End Event

            Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
                ' Short-circuits, so a report chart without a DataViewModel is refused before
                ' CanUserEdit is read.
                Return _dayViewModel.DataViewModel IsNot Nothing AndAlso _dayViewModel.DataViewModel.CanUserEdit AndAlso _dayViewModel.SelectedValvobexLogDatabaseEventViewModels.Any
            End Function

            Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
                ' Checked again because Execute can be invoked without a prior CanExecute call, or
                ' after the selection changed.
                If Not CanExecute(parameter) Then Return
                ' As an Async Sub, nothing can reach a caller, so every failure is handled here.
                Try
                    Await _execute(parameter)
                Catch ex As OperationCanceledException
                    MessageBox.Show(_dayViewModel.DataViewModel.Window, My.Resources.OperationCancelled, _dayViewModel.DataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As ApplicationException
                    MessageBox.Show(_dayViewModel.DataViewModel.Window, ex.Message, _dayViewModel.DataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As Exception
                    ' Any other exception goes to the unexpected-error window, owned by the main
                    ' window.
                    WndUnexpectedException.Show(ex, _dayViewModel.DataViewModel.Window)
                End Try
            End Sub
        End Class
    End Class
End Namespace
