' Menu command handlers for the data grid: each reads the current grid selection, narrows it to
' event view models or to one day group, and passes the work to DataViewModel's async operations.
' Selected group summary rows are expanded into their child rows, so selecting a day header acts
' on every event under it. The row-collection handler restores selection by row index after the
' grid rebuilds its rows. It relies on _lastDataGridRowCount, _lastDataGridRowsSelectedIndices,
' _isReloadingSameViewModel and _suppressSelectionChanging, fields shared with the rest of the
' class.
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input

Namespace Data
Partial Public Class UscData
    Inherits System.Windows.Controls.UserControl

    Private Async Function EditSelectedRowsOperator() As Task
        Dim selectedRows As New List(Of DataGridRow)
        selectedRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow))
        ' A row selected both directly and through its group appears twice in this list; items
        ' that are not event view models are dropped by OfType below.
        selectedRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow).SelectMany(Function(r) CType(r, DataGridGroupRow).Rows))
        Dim eventViewModels = (From r In selectedRows Select r.DataItem).OfType(Of ValvobexLogEventViewModel).ToList()
        If eventViewModels.Any Then
            Await DataViewModel.EditEventsOperator(eventViewModels)
        End If
    End Function

    Private Async Function EditSelectedRowsClient() As Task
        Dim selectedRows As New List(Of DataGridRow)
        selectedRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow))
        selectedRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow).SelectMany(Function(r) CType(r, DataGridGroupRow).Rows))
        Dim eventViewModels = (From r In selectedRows Select r.DataItem).OfType(Of ValvobexLogEventViewModel).ToList()
        If eventViewModels.Any Then
            Await DataViewModel.EditEventsClient(eventViewModels)
        End If
    End Function

    ''' <summary>
    ''' hour is forwarded unchanged to SplitEvent, Nothing included.
    ''' </summary>
    Private Async Function SplitSelectedRow(Optional ByVal hour As Double? = Nothing) As Task
        If dataGrid.SelectedItems.Count = 1 Then
            Dim eventVm = dataGrid.SelectedItems.OfType(Of ValvobexLogEventViewModel).FirstOrDefault()
            If eventVm Is Nothing Then
                Return
            End If

            ' The item must also be the database subtype, otherwise CType throws.
            Await DataViewModel.SplitEvent(CType(eventVm, ValvobexLogDatabaseEventViewModel), hour)
        End If
    End Function

    Private Async Function MergeSelectedRows() As Task
        If dataGrid.SelectedItems.Count >= 2 Then
            Dim eventVms = dataGrid.SelectedItems.OfType(Of ValvobexLogDatabaseEventViewModel).ToList()
            ' Only database events count, so two selected items where one is not a database event
            ' do nothing.
            If eventVms.Count < 2 Then
                Return
            End If
            Await DataViewModel.MergeEvents(eventVms)
        End If
    End Function

    Private Async Function ResetSelectedDay() As Task
        ' Exactly one selected group row is required; anything else returns silently.
        If dataGrid.Selection.SelectedRows.Count <> 1 OrElse Not TypeOf dataGrid.Selection.SelectedRows.Single Is DataGridGroupRow Then
            Return
        End If

        Dim group = CType(dataGrid.Selection.SelectedRows.Single, DataGridGroupRow)
        Dim events = (From r In group.Rows Select r.DataItem).OfType(Of ValvobexLogEventViewModel)

        ' OrElse short-circuits, so the confirmation only appears when the group holds events;
        ' answering No cancels.
        If Not events.Any OrElse MessageBox.Show(Me.GetParentWindow, My.Resources.SelectedDayRecalculated, My.Resources.Reset, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
            Return
        End If

        ' The wait cursor covers the whole await, and Finally restores it even if ResetDay throws.
        Mouse.OverrideCursor = Cursors.Wait
        Try
            ' The date of the group's first event identifies the day to reset.
            Await DataViewModel.ResetDay(events.First.Date)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Function

    Public Async Function AutoSplitSelectedInterval() As Task
        Dim interval = GetIntervalFromDataGridRows(dataGrid.Selection.SelectedRows)
        If Not interval.HasValue Then
            Return
        End If

        ' With no interval from the selection nothing happens; otherwise both tuple items go to
        ' the dialog in order.
        Await DataViewModel.ShowAutoSplitIntervalDialog(interval.Value.Item1, interval.Value.Item2)
    End Function

    Private Async Sub DataGridRows_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' Restoration runs when the row count changed or when this is not a reload of the same
        ' view model.
        If dataGrid.Rows.Count <> _lastDataGridRowCount OrElse Not _isReloadingSameViewModel Then
            Try
                _suppressSelectionChanging = True
                ' Yielding lets the grid finish applying the collection change before rows are
                ' reselected; the suppress flag stays True across the delay and every re-add.
                Await Task.Delay(1)
                For Each selectedIndex In _lastDataGridRowsSelectedIndices.ToList()
                    ' Saved indices beyond the new row count are skipped, e.g. with 5 rows a saved
                    ' index 7 is dropped.
                    If selectedIndex < dataGrid.Rows.Count Then
                        dataGrid.Selection.Add(dataGrid.Rows(selectedIndex), dataGrid.Rows(selectedIndex))
                    End If
                Next
            Finally
                ' Cleared in Finally so a failed reselection never leaves selection changes
                ' suppressed.
                _suppressSelectionChanging = False
            End Try
        End If
    End Sub

End Class
End Namespace
