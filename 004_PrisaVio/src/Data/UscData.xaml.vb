' Code-behind for a user control that shows log events in a grouped data grid and keeps the grid's
' row selection in step with the day view models of its DataViewModel. Selection flows both ways:
' a grid selection change picks the current day and selects its events, and a day's
' OnEventSelectionChanged event selects the matching rows back in the grid. Boolean flags stop
' each direction from re-entering the other while it runs. Helper methods read the selected rows,
' expanding group rows into their child rows, to edit day statistics, show event statistics or
' compute a time interval. The exposed command objects each receive this control.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries
Imports EvneTia
Imports PrisaVio.Data.Day
Imports Xceed.Wpf.Toolkit

Namespace Data

    Partial Public Class UscData
        Inherits UserControl

#Region "Attributes"

        Private _isReloadingSameViewModel = True
        ''' <summary>
        ''' Evaluated from DataContext on each read, returning Nothing instead of throwing when the
        ''' context is of another type.
        ''' </summary>
        Public ReadOnly Property DataViewModel As DataViewModel
            Get
                Return If(TypeOf DataContext Is DataViewModel, CType(DataContext, DataViewModel), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' WithEvents makes the Handles clause on DayViewModel_OnEventSelectionChanged follow
        ''' whatever day view model is assigned here, detaching from the previous one.
        ''' </summary>
        Private WithEvents _currentDayViewModel As DayViewModel

        ''' <summary>
        ''' Set while the grid selection is being rewritten from the day view model, so
        ''' DataGrid_SelectionChanged ignores the grid events that this rewrite raises.
        ''' </summary>
        Private _suppressSelectionEvents As Boolean = False
        ''' <summary>
        ''' Set while grid selection is pushed into the view model, so the resulting
        ''' OnEventSelectionChanged does not write back into the grid.
        ''' </summary>
        Private _suppressSelectionChanged As Boolean = False
        ''' <summary>
        ''' When True, DataGrid_OnSelectionChanging keeps the previously recorded count and indices.
        ''' </summary>
        Private _suppressSelectionChanging As Boolean = False
        ''' <summary>
        ''' Snapshot taken before each selection change: the grid row count and the indices of the
        ''' rows being deselected.
        ''' </summary>
        Private _lastDataGridRowCount As Integer
        Private _lastDataGridRowsSelectedIndices As New List(Of Integer)

        Private _customColumnValueConverter As New CustomColumnValueConverter
        Private _scrollOffset As Double = 0

#End Region

#Region "De/Constructor"

        Public Sub New()
            InitializeComponent()
            ' Change notifications from the grid's rows collection go to
            ' DataGridRows_CollectionChanged.
            AddHandler dataGrid.Rows.CollectionChanged, AddressOf DataGridRows_CollectionChanged
        End Sub

        ''' <summary>
        ''' Mirrors the day's IsSelected flags into the grid. It clears the grid selection, selects
        ''' each row whose item is selected, expands the row's group so it shows, and scrolls to the
        ''' first selected event in the first column. It is skipped while the grid is pushing its
        ''' own selection into the view model.
        ''' </summary>
        Private Sub DayViewModel_OnEventSelectionChanged(sender As Object, e As EventArgs) Handles _currentDayViewModel.OnEventSelectionChanged
            If Not _suppressSelectionChanged Then
                Try
                    ' Set before clearing, because Clear and Add raise grid selection events that
                    ' would otherwise be fed back to the view model.
                    _suppressSelectionEvents = True
                    Dim selectedEvents = _currentDayViewModel.ValvobexLogDatabaseEventViewModels.Where(Function(gsflogEvent) gsflogEvent.IsSelected).ToList
                    ' Deferred query: rows are looked up by data item only when the loop below
                    ' enumerates them.
                    Dim rowsToSelect = selectedEvents.Select(Function(gsflogEventViewModel) dataGrid.Rows(gsflogEventViewModel))
                    dataGrid.Selection.Clear()

                    If rowsToSelect.Any Then

                        For Each rowToSelect As DataGridRow In rowsToSelect
                            If rowToSelect.ParentGroup IsNot Nothing Then
                                ' A row inside a collapsed group cannot be shown selected, so its
                                ' group is expanded first.
                                rowToSelect.ParentGroup.GroupRowsVisibility = Visibility.Visible
                            End If
                            ' Passing the same row as start and end selects just that row.
                            dataGrid.Selection.Add(rowToSelect, rowToSelect)
                        Next

                        ' Only reached with at least one selected event, so First has an element.
                        dataGrid.ScrollIntoView(selectedEvents.First, dataGrid.Columns.First)

                    End If

                Finally
                    ' Reset in Finally so an exception cannot leave grid selection events ignored
                    ' for good.
                    _suppressSelectionEvents = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Gives the menu item this control as its DataContext so its bindings can reach the
        ''' command properties declared below.
        ''' </summary>
        Private Sub FrameworkElement_OnLoaded(sender As Object, e As RoutedEventArgs)
            CType(sender, MenuItem).DataContext = Me
        End Sub

        ''' <summary>
        ''' Records state before the selection changes; e.g. deselecting rows 3 and 4 in a 10-row
        ''' grid stores count 10 and indices 3 and 4.
        ''' </summary>
        Private Sub DataGrid_OnSelectionChanging(sender As Object, e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs)
            If Not _suppressSelectionChanging Then
                _lastDataGridRowCount = dataGrid.Rows.Count
                _lastDataGridRowsSelectedIndices.Clear()
                _lastDataGridRowsSelectedIndices.AddRange(e.RemovedRanges.SelectMany(Function(r) r.Rows).Select(Function(r2) r2.Index))
            End If
        End Sub

        ''' <summary>
        ''' Pushes the grid selection into the view model. It first clears extra hour highlights on
        ''' every day, then collects dates from selected group rows, database events and time
        ''' adjustment events. The day of the first collected date becomes current and gets the
        ''' selected events that belong to it; Intersect drops selected events from other days.
        ''' </summary>
        Private Sub DataGrid_SelectionChanged(sender As Object, e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs)

            If Not _suppressSelectionEvents Then
                Try


                    ' Blocks the OnEventSelectionChanged echo that SelectEvents would otherwise
                    ' send back into the grid.
                    _suppressSelectionChanged = True

                    If DataViewModel Is Nothing Then
                        ' Return inside Try still runs Finally, so the flag is reset.
                        Return
                    End If

                    For Each day As DayViewModel In DataViewModel.DayViewModels
                        day.AdditionalHourRangesToHighlight = Nothing
                    Next

                    If dataGrid.Selection.SelectedRows.Any Then

                        Dim selectedDates As List(Of Date) = New List(Of Date)
                        Dim selectedEvents As List(Of ValvobexLogDatabaseEventViewModel) = New List(Of ValvobexLogDatabaseEventViewModel)
                        For Each row As DataGridRow In dataGrid.Selection.SelectedRows
                            If TypeOf row Is DataGridGroupWithSummaryRow Then
                                ' A group row carries its group key as DataItem, which is cast to
                                ' Date here.
                                Dim rowDate As Date = CType(CType(row, DataGridGroupWithSummaryRow).DataItem, Date)
                                selectedDates.Add(rowDate)
                            ElseIf row.DataItem IsNot Nothing AndAlso TypeOf row.DataItem Is ValvobexLogDatabaseEventViewModel Then
                                ' Time adjustment events below add only their date and are never
                                ' passed to SelectEvents.
                                selectedEvents.Add(row.DataItem)
                                selectedDates.Add(DirectCast(row.DataItem, ValvobexLogDatabaseEventViewModel).Date)
                            ElseIf row.DataItem IsNot Nothing AndAlso TypeOf row.DataItem Is ValvobexLogTimeAdjustmentEventViewModel Then
                                selectedDates.Add(DirectCast(row.DataItem, ValvobexLogTimeAdjustmentEventViewModel).Date)
                            End If
                        Next

                        ' Only rows of other item types were selected, so no day is made current.
                        If Not selectedDates.Any Then
                            DataViewModel.CurrentDayViewModel = Nothing
                        Else

                            Dim selectedDate = selectedDates.First
                            ' Matches on the calendar date, dropping the time of day from the
                            ' selected value.
                            Dim day = DataViewModel.DayViewModels.FirstOrDefault(Function(d) d.Day = selectedDate.Date)

                            ' The current day is switched before SelectEvents so the events are
                            ' applied to the new day.
                            If DataViewModel.CurrentDayViewModel Is Nothing OrElse Not DataViewModel.CurrentDayViewModel.Equals(day) Then
                                DataViewModel.CurrentDayViewModel = day
                                DataViewModel.CurrentDayViewModel.SelectEvents(selectedEvents.Intersect(DataViewModel.CurrentDayViewModel.ValvobexLogDatabaseEventViewModels).ToList)
                            ElseIf DataViewModel.CurrentDayViewModel.Equals(day) Then
                                DataViewModel.CurrentDayViewModel.SelectEvents(selectedEvents.Intersect(DataViewModel.CurrentDayViewModel.ValvobexLogDatabaseEventViewModels).ToList)
                            End If
                        End If

                    End If


                Finally
                    _suppressSelectionChanged = False
                End Try
            End If
        End Sub


        ''' <summary>
        ''' Right-clicking a row that is not selected makes it the only selection so context menu
        ''' commands act on it; right-clicking inside the existing selection keeps that selection.
        ''' </summary>
        Private Sub DataGrid_OnContextMenuOpening(ByVal sender As Object, ByVal e As ContextMenuEventArgs)

            Dim originalSource As FrameworkElement = e.OriginalSource

            Dim row = GetRow(originalSource)

            If row IsNot Nothing AndAlso Not dataGrid.Selection.SelectedRows.Contains(row.Row) Then
                dataGrid.Selection.Clear()
                dataGrid.Selection.Add(row.Row, row.Row)
            End If

        End Sub


        ''' <summary>
        ''' Walks up the visual tree from the clicked element until a row presenter is found,
        ''' returning Nothing once GetParent runs out of parents.
        ''' </summary>
        Private Function GetRow(ByVal frameworkElement As FrameworkElement) As DataGridRowPresenter
            If TypeOf frameworkElement Is DataGridRowPresenter Then
                Return CType(frameworkElement, DataGridRowPresenter)
            ElseIf frameworkElement Is Nothing Then
                Return Nothing
            Else
                Return GetRow(CType(VisualTreeHelper.GetParent(frameworkElement), FrameworkElement))
            End If
        End Function

        ''' <summary>
        ''' Runs the day statistics command only when exactly one group row is selected. The day is
        ''' found from the date of the group's first event, and nothing happens when the group has
        ''' no event or no day matches.
        ''' </summary>
        Private Sub EditSelectedDayStatistics()
            If dataGrid.Selection.SelectedRows.Count = 1 AndAlso Not dataGrid.Selection.SelectedRows.Single Is Nothing AndAlso TypeOf dataGrid.Selection.SelectedRows.Single Is DataGridGroupRow Then
                Dim dataItem As DataGridGroupRow = dataGrid.Selection.SelectedRows.Single
                Dim gsflogEventsViewModel = dataItem.Rows.Select(Function(r) r.DataItem).OfType(Of ValvobexLogEventViewModel)()

                If gsflogEventsViewModel.Any Then
                    Dim selectedDate As DateTime = gsflogEventsViewModel.First.Date
                    Dim day = DataViewModel.DayViewModels.FirstOrDefault(Function(dv) dv.Day = selectedDate.Date)

                    If day IsNot Nothing Then
                        day.EditStatisticsCommand.Execute(Nothing)
                    End If

                End If

            End If
        End Sub

        ''' <summary>
        ''' Expands selected group rows into their child rows, keeps only database event items, and
        ''' passes them to ShowEventsStatistics when there is at least one.
        ''' </summary>
        Private Sub ShowSelectedEventsStatistics()

            If dataGrid.Selection.SelectedRows.Any() Then

                Dim selectedRows = New List(Of DataGridRow)
                For Each row As DataGridRow In dataGrid.Selection.SelectedRows
                    If TypeOf row Is DataGridGroupRow Then
                        selectedRows.AddRange(CType(row, DataGridGroupRow).Rows)
                    Else
                        selectedRows.Add(row)
                    End If
                Next

                Dim gsflogEventsViewModel = selectedRows.Select(Function(r) r.DataItem).OfType(Of ValvobexLogDatabaseEventViewModel)().ToList

                If gsflogEventsViewModel.Any() Then
                    DataViewModel.ShowEventsStatistics(gsflogEventsViewModel)
                End If


            End If
        End Sub

        ''' <summary>
        ''' Returns the earliest TimeStamp and the latest end among database event rows, recursing
        ''' into group rows, where the end is TimeStamp plus EventIntervalAsDecimalHours. E.g.
        ''' events at 08:00 lasting 1.5 h and at 09:00 lasting 0.25 h give (08:00, 09:30). Returns
        ''' Nothing when no event row is found.
        ''' </summary>
        Private Function GetIntervalFromDataGridRows(dataGridRows As IEnumerable(Of DataGridRow)) As (DateTime, DateTime)?
            Dim min As Nullable(Of DateTime) = Nothing
            Dim max As Nullable(Of DateTime) = Nothing

            For Each dataGridRow In dataGridRows
                If TypeOf dataGridRow Is DataGridGroupRow Then

                    ' Empty groups are skipped, so they cannot widen or reset the interval.
                    If DirectCast(dataGridRow, DataGridGroupRow).Rows.Any Then
                        Dim interval = GetIntervalFromDataGridRows(DirectCast(dataGridRow, DataGridGroupRow).Rows)
                        If interval.HasValue Then

                            ' Each bound is merged on its own: a smaller child start replaces min,
                            ' and an unset min takes the child start.
                            If min.HasValue AndAlso interval.Value.Item1 < min Then min = interval.Value.Item1
                            If Not min.HasValue Then min = interval.Value.Item1

                            If max.HasValue AndAlso interval.Value.Item2 > max Then max = interval.Value.Item2
                            If Not max.HasValue Then max = interval.Value.Item2

                        End If
                    End If

                ElseIf TypeOf dataGridRow.DataItem Is ValvobexLogDatabaseEventViewModel Then

                    Dim gelvm As ValvobexLogEventViewModel = dataGridRow.DataItem
                    If min.HasValue AndAlso gelvm.TimeStamp < min Then min = gelvm.TimeStamp
                    If Not min.HasValue Then min = gelvm.TimeStamp

                    ' Converts fractional hours into a time span, so 0.25 becomes fifteen minutes.
                    Dim end_ As Date = gelvm.TimeStamp.Value.AddHours(gelvm.EventIntervalAsDecimalHours)
                    If max.HasValue AndAlso end_ > max Then max = end_
                    If Not max.HasValue Then max = gelvm.TimeStamp.Value.AddHours(gelvm.EventIntervalAsDecimalHours)

                End If
            Next
            If Not min.HasValue OrElse Not max.HasValue Then Return Nothing
            Return (min.Value, max.Value)
        End Function

        ''' <summary>
        ''' Each command object is built once with this control when the control is constructed, and
        ''' the menu bindings reach it through this property.
        ''' </summary>
        Public ReadOnly Property EditSelectedEventCommentCommand As ICommand = New EditSelectedEventCommentCommandInner(Me)

        Public ReadOnly Property EditSelectedEventsTypeCommand As ICommand = New EditSelectedEventsTypeCommandInner(Me)

        Public ReadOnly Property EditSelectedEventsWorksiteCommand As ICommand = New EditSelectedEventsWorksiteCommandInner(Me)

        Public ReadOnly Property EditSelectedEventsOperatorCommand As ICommand = New EditSelectedEventsOperatorCommandInner(Me)

        Public ReadOnly Property EditSelectedEventsClientCommand As ICommand = New EditSelectedEventsClientCommandInner(Me)

        Public ReadOnly Property EditSelectedEventsCustomColumnCommand As ICommand = New EditSelectedEventsCustomColumnCommandInner(Me)

        Public ReadOnly Property SplitSelectedEventCommand As ICommand = New SplitSelectedEventCommandInner(Me)

        Public ReadOnly Property MergeSelectedEventsCommand As ICommand = New MergeSelectedEventsCommandInner(Me)

        ''' <summary>
        ''' Approved and unpaid share one command class and differ only in the Boolean passed to it.
        ''' </summary>
        Public ReadOnly Property SetEventsApprovedCommand As ICommand = New EditSelectedEventsApprobationInner(Me, True)

        Public ReadOnly Property SetEventsUnpaidCommand As ICommand = New EditSelectedEventsApprobationInner(Me, False)

        Public ReadOnly Property SetEventsExcludedCommand As ICommand = New SetSelectedEventsExcludedInner(Me)

        Public ReadOnly Property ModifyTimeAdjustmentEventCommand As ICommand = New ModifyTimeAdjustmentEventCommandInner(Me)

        Public ReadOnly Property RemoveTimeAdjustmentEventCommand As ICommand = New RemoveTimeAdjustmentEventCommandInner(Me)

        Public ReadOnly Property AutoSplitDayCommand As ICommand = New AutoSplitDayCommandInner(Me)

        Public ReadOnly Property AddAdjustmentCommand As ICommand = New AddAdjustmentCommandInner(Me)

        Public ReadOnly Property ResetDayCommand As ICommand = New ResetDayCommandInner(Me)

        Public ReadOnly Property EditDayStatisticsCommand As ICommand = New EditDayStatisticsCommandInner(Me)

        Public ReadOnly Property ShowSelectedEventStatisticsCommand As ICommand = New ShowSelectedEventStatisticsCommandInner(Me)

#End Region


        Public Event RequestRefresh As EventHandler


    End Class
End Namespace
