' Code-behind for a grid user control that follows its DataViewModel. When the data context
' changes, it moves its event subscriptions to the new model, caches the current day model and
' rebuilds the user-defined columns. Custom columns are generated from the model's CustomColumns
' list and tagged "custom" so the next rebuild can remove them. They are reordered from display
' indices kept in application settings, which are written back whenever columns are reordered or
' redefined. Refreshing and Refreshed bracket a reload to keep the vertical scroll position,
' context menus set their check marks from the selected events when shown, and a double-click on a
' named cell starts editing the selection for that column.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports PrisaVio.Data.Day
Imports EvneTia
Imports EvneTia.SQLite
Imports System.Linq
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Shell
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries
Imports ContextMenu = System.Windows.Controls.ContextMenu
Imports MenuItem = System.Windows.Controls.MenuItem

Namespace Data

    Partial Public Class UscData
        Inherits System.Windows.Controls.UserControl

        Private Sub UscData_OnDataContextChanged(sender As Object,
                                                 e As DependencyPropertyChangedEventArgs)
            ' Handlers are detached from the previous model before the new one is attached, so a
            ' replaced model no longer drives this control; either value may be Nothing or another
            ' type, and then that side is skipped.
            If TypeOf e.OldValue Is DataViewModel Then
                Dim OldViewModel As DataViewModel = CType(e.OldValue, DataViewModel)
                RemoveHandler OldViewModel.Refreshing, AddressOf DataViewModel_Refreshing
                RemoveHandler OldViewModel.Refreshed, AddressOf DataViewModel_Refreshed
                RemoveHandler OldViewModel.PropertyChanged, AddressOf DataViewModel_PropertyChanged
            End If
            If TypeOf e.NewValue Is DataViewModel Then
                Dim NewViewModel As DataViewModel = CType(e.NewValue, DataViewModel)
                AddHandler NewViewModel.Refreshing, AddressOf DataViewModel_Refreshing
                AddHandler NewViewModel.Refreshed, AddressOf DataViewModel_Refreshed
                AddHandler NewViewModel.PropertyChanged, AddressOf DataViewModel_PropertyChanged
            End If

            ' Two distinct model instances count as the same data when both the machine and the
            ' logged week are equal, e.g. switching away and back to the same machine and week; if
            ' either side is not a DataViewModel the flag stays False.
            Dim isReloadingSameViewModel As Boolean = False
            If TypeOf e.OldValue Is DataViewModel AndAlso TypeOf e.NewValue Is DataViewModel Then
                Dim OldViewModel As DataViewModel = CType(e.OldValue, DataViewModel)
                Dim NewViewModel As DataViewModel = CType(e.NewValue, DataViewModel)

                isReloadingSameViewModel = OldViewModel.Machine.Equals(NewViewModel.Machine) AndAlso
                                           OldViewModel.WeekViewModel.LogWeek.Equals(NewViewModel.WeekViewModel.LogWeek)
            End If
            _isReloadingSameViewModel = isReloadingSameViewModel

            ' With no current model the ?. yields Nothing for the cache, and RefreshCustomColumns
            ' then only removes the old custom columns.
            _currentDayViewModel = DataViewModel?.CurrentDayViewModel
            RefreshCustomColumns()

        End Sub

        Private Sub RefreshCustomColumns()
            Try
                Debug.Print("RefreshCustomColumns")
                ' Both offsets are read before the column set is rebuilt and are reapplied at the
                ' end, so adding or removing columns keeps the scroll position. Without a viewport
                ' they fall back to 0 and nothing is scrolled.
                Dim scrollOffsetHorizontal As Double = If(dataGrid.Viewport?.HorizontalOffset, 0)
                Dim scrollOffsetVertical As Double = If(dataGrid.Viewport?.VerticalOffset, 0)

                Dim viewModel As DataViewModel = DataViewModel

                ' Only generated columns carry the "custom" tag, so fixed columns survive; ToList
                ' snapshots them because the collection is modified inside the loop.
                For Each col As DataGridColumn In dataGrid.Columns.Where(Function(c) c.Tag = "custom").ToList()
                    dataGrid.Columns.Remove(col)
                Next

                ' Leaving here also skips the scroll restore at the end, since no columns were
                ' added.
                If viewModel Is Nothing Then
                    Exit Sub
                End If

                For Each columnDefinition As CustomColumn In viewModel.CustomColumns
                    ' Each column gets its own binding whose converter receives the column
                    ' definition as parameter, so one shared converter serves every custom column
                    ' and can tell which one it is converting for.
                    Dim valueBinding As New Binding()
                    valueBinding.Converter = _customColumnValueConverter
                    valueBinding.ConverterParameter = columnDefinition
                    Select Case columnDefinition.Type
                        Case CustomColumn.CustomColumnType.Text
                            dataGrid.Columns.Add(
                                New DataGridTextColumn() With {.Header = columnDefinition.Name,
                                                               .Name = columnDefinition.Name,
                                                               .Tag = "custom",
                                                               .Binding = valueBinding})
                        Case CustomColumn.CustomColumnType.Numeric
                            dataGrid.Columns.Add(
                                New DataGridNumericColumn() With {.Header = columnDefinition.Name,
                                                                  .Name = columnDefinition.Name,
                                                                  .Tag = "custom",
                                                                  .Binding = valueBinding})
                        Case CustomColumn.CustomColumnType.Boolean
                            dataGrid.Columns.Add(
                                New DataGridCheckBoxColumn() With {.Header = columnDefinition.Name,
                                                                   .Name = columnDefinition.Name,
                                                                   .Tag = "custom",
                                                                   .Binding = valueBinding,
                                                                   .AllowNull = False})
                        ' An unknown type throws here; the general handler below reports it, and
                        ' columns added before it stay in the grid.
                        Case Else
                            Throw New NotSupportedException()
                    End Select
                Next

                ' Saved entries map column position to display position: entry i is the
                ' DisplayIndex for the column at Index i, as written by SaveColumnsOrder. For
                ' saved "2","0","1" and three columns, column 0 is shown third and columns 1 and 2
                ' first and second; a fourth column with no entry keeps its default place, and a
                ' stored value of 3 or more is skipped. A non-numeric entry makes Integer.Parse
                ' throw into the general handler.
                If My.Settings.DataColumnIndices IsNot Nothing _
                        AndAlso My.Settings.DataColumnIndices.OfType(Of String)().Any() Then
                    Dim indices = My.Settings.DataColumnIndices.OfType(Of String)().Select(Function(i) Integer.Parse(i))
                    For Each column As DataGridColumn In dataGrid.Columns
                        If indices.Count() >= column.Index + 1 AndAlso indices(column.Index) < dataGrid.Columns.Count Then
                            column.DisplayIndex = indices(column.Index)
                        End If
                    Next
                End If

                dataGrid.Viewport?.ScrollToHorizontalOffset(scrollOffsetHorizontal)
                dataGrid.Viewport?.ScrollToVerticalOffset(scrollOffsetVertical)

            Catch ex As Database.DatabaseNotSetException
                ' ignore, creating a new database
            Catch ex As Database.DatabaseMissingException
                ' ignore, closing file
            Catch ex As Exception
                ' Any other failure is shown to the user, owned by the main window, instead of
                ' escaping the event handler.
                WndUnexpectedException.Show(ex, Application.Current.MainWindow)
            End Try
        End Sub

        Private Sub DataViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' CurrentDayViewModel only refreshes the cache; CustomColumns rebuilds the column set
            ' and then saves the resulting order, so the stored indices match the new column
            ' count.
            If e.PropertyName = "CurrentDayViewModel" Then
                _currentDayViewModel = DataViewModel.CurrentDayViewModel
            ElseIf e.PropertyName = "CustomColumns" Then
                RefreshCustomColumns()
                SaveColumnsOrder()
            End If
        End Sub

        ''' <summary>
        ''' Marks the coming reload as one of the same data and remembers the vertical offset;
        ''' DataViewModel_Refreshed scrolls back to it, so the two events must fire in this order
        ''' for a reload to keep the position.
        ''' </summary>
        Private Sub DataViewModel_Refreshing(sender As Object, e As EventArgs)
            _isReloadingSameViewModel = True
            _scrollOffset = dataGrid.Viewport.VerticalOffset
        End Sub

        Private Sub DataViewModel_Refreshed(sender As Object, e As EventArgs)
            dataGrid.Viewport.ScrollToVerticalOffset(_scrollOffset)
        End Sub

        Private Sub DataGrid_OnColumnReordered(sender As Object, e As DataGridColumnEventArgs)
            SaveColumnsOrder()
        End Sub

        ''' <summary>
        ''' Writes one entry per column in Columns order holding that column's DisplayIndex as text,
        ''' e.g. if the column at Index 0 is dragged to the end of three columns, its entry becomes
        ''' "2". RefreshCustomColumns reads the entries back in the same layout.
        ''' </summary>
        Private Sub SaveColumnsOrder()
            Dim displayIndices As New StringCollection()
            For Each i As Integer In dataGrid.Columns.Select(Function(c) c.DisplayIndex)
                displayIndices.Add(i.ToString())
            Next
            My.Settings.DataColumnIndices = displayIndices
        End Sub

        Private Sub DayContextMenu_OnIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
            ' Runs only when the menu becomes visible; hiding it leaves the check marks unchanged.
            If Not e.NewValue = False Then
                Dim menu As ContextMenu = CType(sender, ContextMenu)

                Dim selectedRows As New List(Of DataGridRow)
                selectedRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow))
                ' Selected summary group rows contribute the rows they contain, so selecting a
                ' group counts all of its events alongside individually selected rows.
                selectedRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow)().SelectMany(Function(r) r.Rows))

                Dim selectedEvents As IEnumerable(Of ValvobexLogEventViewModel) = _
                        selectedRows.Select(Function(r) r.DataItem).OfType(Of ValvobexLogEventViewModel)()
                ' Single requires exactly one item with this name in the menu, otherwise it
                ' throws. Because All is True for an empty sequence, a selection with no event
                ' rows checks both items.
                Dim menuDayPaid As MenuItem = menu.Items.OfType(Of MenuItem).Single(
                    Function(item) item.Name = "menuDayPaid")
                menuDayPaid.IsChecked = selectedEvents.All(
                    Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Paid)
                Dim menuDayUnpaid As MenuItem = menu.Items.OfType(Of MenuItem).Single(
                    Function(item) item.Name = "menuDayUnpaid")
                menuDayUnpaid.IsChecked = selectedEvents.All(
                    Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Unpaid)
            End If
        End Sub

        Private Sub DatabaseEventContextMenu_OnIsVisibleChanged(sender As Object,
                                                                e As DependencyPropertyChangedEventArgs)
            ' Same selection gathering as the day menu, with a third state for excluded events.
            If Not e.NewValue = False Then
                Dim menu As ContextMenu = CType(sender, ContextMenu)

                Dim selectedRows As New List(Of DataGridRow)
                selectedRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow))
                selectedRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow)().SelectMany(Function(r) r.Rows))

                Dim selectedEvents As IEnumerable(Of ValvobexLogEventViewModel) =
                        selectedRows.Select(Function(r) r.DataItem).OfType(Of ValvobexLogEventViewModel)()
                Dim menuEventPaid As MenuItem = menu.Items.OfType(Of MenuItem).Single(
                    Function(item) item.Name = "menuEventPaid")
                menuEventPaid.IsChecked = selectedEvents.All(
                    Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Paid)
                Dim menuEventUnpaid As MenuItem = menu.Items.OfType(Of MenuItem).Single(
                    Function(item) item.Name = "menuEventUnpaid")
                menuEventUnpaid.IsChecked = selectedEvents.All(
                    Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Unpaid)
                ' As with Paid and Unpaid, Excluded is checked only when every selected event has
                ' that approbation, or when no event is selected.
                Dim menuEventExcluded As MenuItem = menu.Items.OfType(Of MenuItem).Single(
                    Function(item) item.Name = "menuEventExcluded")
                menuEventExcluded.IsChecked = selectedEvents.All(
                    Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Excluded)
            End If
        End Sub

        ''' <summary>
        ''' Runs each time the menu loads, so custom items from an earlier load are removed first;
        ''' this avoids duplicates and picks up changes to the column definitions.
        ''' </summary>
        Private Sub DatabaseEventContextMenu_OnLoaded(sender As Object, e As RoutedEventArgs)
            Dim menu As ContextMenu = CType(sender, ContextMenu)

            For Each customColumnMenuItem As MenuItem In _
                    menu.Items.OfType(Of MenuItem).Where(Function(m) m.Tag = "custom").ToList()
                ' Remove menu items from last call
                menu.Items.Remove(customColumnMenuItem)
            Next

            Dim viewModel = Me.DataViewModel
            If viewModel IsNot Nothing Then
                ' Custom items go directly after the item tagged "menuItemComment", in the order
                ' of CustomColumns; e.g. with that item at position 3 and two custom columns, they
                ' land at 4 and 5 and later items shift down. Single throws if no item, or more
                ' than one, carries that tag.
                Dim index As Integer = menu.Items.IndexOf(menu.Items.OfType(Of MenuItem).Single(
                        Function(i) i.Tag = "menuItemComment")) + 1
                For Each columnDefinition As CustomColumn In viewModel.CustomColumns
                    Dim newItem As New MenuItem() With {.Header = columnDefinition.Name,
                                                        .Tag = "custom"}
                    ' Each item runs the shared edit command with its column definition as
                    ' parameter, so the command receives the custom column it was opened for.
                    newItem.Command = EditSelectedEventsCustomColumnCommand
                    newItem.CommandParameter = columnDefinition
                    AddHandler newItem.Click, Sub(o, args)
                                              End Sub
                    menu.Items.Insert(index, newItem)
                    index += 1
                Next
            End If
        End Sub

        Private Sub DataGrid_OnMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
            If DataViewModel IsNot Nothing AndAlso DataViewModel.CanUserEdit Then
                ' Hit testing yields the innermost visual under the pointer; walking up its
                ' parents to a DataGridCellPresenter finds the cell it belongs to, or ends at
                ' Nothing when the click was outside any cell.
                Dim obj As DependencyObject = VisualTreeHelper.GetParent(dataGrid.InputHitTest(e.GetPosition(dataGrid)))
                Do Until obj Is Nothing OrElse TypeOf obj Is DataGridCellPresenter
                    obj = VisualTreeHelper.GetParent(obj)
                Loop
                Dim cell As DataGridCellPresenter = obj
                ' Only named columns react to a double-click; custom columns are named after their
                ' definition, so that name is what is passed to EditSelectedRows.
                If cell IsNot Nothing AndAlso Not String.IsNullOrEmpty(cell.Column.Name) Then
                    RunWithExceptionHandling(Function() EditSelectedRows(cell.Column.Name))
                End If
            End If
        End Sub

    End Class
End Namespace
