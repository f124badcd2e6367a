' Stand-in for ComponentOne's C1.WPF.DataGrid.C1DataGrid (C1.WPF.DataGrid.4.5.2.dll), its selection, viewport and event
' arguments. WPF's own DataGrid: it shows a row per item of ItemsSource, selects rows (extended selection) and lets the
' cells of columns that are not read-only be edited. C1's members map onto it: Columns holds the C1 columns, which are WPF
' columns; Rows holds, in shown order, a group row per group of items (WPF's grouping, a GroupStyle whose header is the
' group row's presenter) followed by a DataGridRow per item; Selection holds the selected group rows and follows and sets
' WPF's selection of the items; the selection, column-reorder and column-generation events are raised with C1's
' arguments. BottomRows are shown under the item rows and bound again when the rows, the items' values or the columns
' change. The Viewport offsets have no counterpart in WPF's grid: they hold what the program sets.

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows.Threading

Namespace C1.WPF.DataGrid

    Public Enum DataGridSelectionMode
        ExtendedRows
        MultiRow
        MultiRange
    End Enum

    Public Enum DataGridAllowDragging
        None
        Rows
    End Enum

    Public Class C1DataGrid
        Inherits System.Windows.Controls.DataGrid

        ''' <summary>
        ''' C1's selection modes; each one selects rows as WPF's Extended mode does.
        ''' </summary>
        Public Shared Shadows ReadOnly SelectionModeProperty As DependencyProperty = DependencyProperty.Register("SelectionMode", GetType(DataGridSelectionMode), GetType(C1DataGrid))

        Public Event SelectionChanging As EventHandler(Of DataGridSelectionChangedEventArgs)
        Public Shadows Event SelectionChanged As EventHandler(Of DataGridSelectionChangedEventArgs)
        Public Shadows Event ColumnReordered As EventHandler(Of DataGridColumnEventArgs)
        Public Shadows Event AutoGeneratingColumn As EventHandler(Of DataGridAutoGeneratingColumnEventArgs)

        ''' <summary>
        ''' Raised when the summary rows have been bound again, for the group rows' presenters to bind their cells too.
        ''' </summary>
        Friend Event RowsBound As EventHandler

        ''' <summary>
        ''' The rows of groups: the Summaries assembly's group row, found by name since that assembly references this one.
        ''' </summary>
        Private Shared ReadOnly GroupRowType As Type = If(Type.GetType("C1.WPF.DataGrid.Summaries.DataGridGroupWithSummaryRow, C1.WPF.DataGrid.Summaries.4.5.2"), GetType(DataGridGroupRow))

        Private _bottomRowsPanel As StackPanel
        Private _watchedItems As New List(Of INotifyPropertyChanged)
        Private _isBindingRowsLater As Boolean

        Public Shadows ReadOnly Property Columns As New ObservableCollection(Of DataGridColumn)
        Public ReadOnly Property Rows As New DataGridRowCollection()
        Public ReadOnly Property Selection As DataGridSelection
        Public ReadOnly Property Viewport As New DataGridViewport()

        ''' <summary>
        ''' Summary rows shown below the data rows.
        ''' </summary>
        Public ReadOnly Property BottomRows As New DataGridRowCollection()

        ''' <summary>
        ''' Style of the group rows' presenters.
        ''' </summary>
        Public Property GroupRowStyle As Style
        Public Property AllowDragging As DataGridAllowDragging
        Public Property ShowColumnFooters As Boolean
        Public Property ShowRowFooters As Boolean

        Public Sub New()
            _Selection = New DataGridSelection(Me)
            ' As the stand-in had them: no row for a new item, and no row deleted by the Delete key.
            CanUserAddRows = False
            CanUserDeleteRows = False
            AddHandler Columns.CollectionChanged, AddressOf Columns_CollectionChanged
            AddHandler MyBase.Columns.CollectionChanged, AddressOf Columns_CollectionChanged
            ' A group of items shows as its group row's presenter above the items' rows.
            Dim groupRowPresenter As New FrameworkElementFactory(GetType(DataGridGroupRowPresenter))
            groupRowPresenter.SetBinding(StyleProperty, New Binding(NameOf(GroupRowStyle)) With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(C1DataGrid), 1)})
            GroupStyle.Add(New System.Windows.Controls.GroupStyle() With {.HeaderTemplate = New DataTemplate() With {.VisualTree = groupRowPresenter}})
        End Sub

        Public Shadows Property SelectionMode As DataGridSelectionMode
            Get
                Return CType(GetValue(SelectionModeProperty), DataGridSelectionMode)
            End Get
            Set(value As DataGridSelectionMode)
                SetValue(SelectionModeProperty, value)
            End Set
        End Property

        Public Property CanUserEditRows As Boolean
            Get
                Return Not IsReadOnly
            End Get
            Set(value As Boolean)
                IsReadOnly = Not value
            End Set
        End Property

        Public Property CanUserDelete As Boolean
            Get
                Return CanUserDeleteRows
            End Get
            Set(value As Boolean)
                CanUserDeleteRows = value
            End Set
        End Property

        ''' <summary>
        ''' The data items of the selected item rows, in row order.
        ''' </summary>
        Public Shadows ReadOnly Property SelectedItems As IList(Of Object)
            Get
                Return Selection.SelectedRows.Where(Function(row) Not TypeOf row Is DataGridGroupRow).Select(Function(row) row.DataItem).ToList()
            End Get
        End Property

        ''' <summary>
        ''' Keeps Columns and the shown columns the same: a C1 column added to or removed from either one is added to or
        ''' removed from the other, so the columns of the XAML and the program show, and the generated ones join Columns.
        ''' </summary>
        Private Sub Columns_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Dim other As IList = If(sender Is Columns, MyBase.Columns, Columns)
            For Each column In If(e.OldItems, New List(Of Object))
                other.Remove(column)
            Next
            For Each column In If(e.NewItems, New List(Of Object))
                If TypeOf column Is DataGridColumn AndAlso Not other.Contains(column) Then other.Add(column)
            Next
            BindRowsLater()
        End Sub

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DataGridRowPresenter()
        End Function

        ''' <summary>
        ''' The container is the item's row's Presenter, shown as its group row shows the group's rows.
        ''' </summary>
        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            Dim row = Rows(item)
            If row IsNot Nothing Then row.Presenter = CType(element, DataGridRowPresenter)
            CType(element, UIElement).Visibility = If(row?.ParentGroup?.GroupRowsVisibility, Visibility.Visible)
        End Sub

        ''' <summary>
        ''' Rows are made again once the grid has taken the change, so the selection it drops on the way is still reported
        ''' with the rows as they stood; the selected group rows are dropped with them. The summary rows then follow the new
        ''' rows and their items' values.
        ''' </summary>
        Protected Overrides Sub OnItemsChanged(e As NotifyCollectionChangedEventArgs)
            MyBase.OnItemsChanged(e)
            Selection.UnselectGroupRows()
            Dim newRows As New List(Of DataGridRow)
            AddRows(If(Items.Groups, CType(Items, IEnumerable)), Nothing, newRows)
            Rows.Reset(newRows)
            For Each item In _watchedItems
                RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
            Next
            _watchedItems = Rows.Select(Function(row) row.DataItem).OfType(Of INotifyPropertyChanged)().ToList()
            For Each item In _watchedItems
                AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
            Next
            BindRowsLater()
        End Sub

        ''' <summary>
        ''' Adds a row for each item, and for a group of items its group row followed by the rows of the group's items.
        ''' </summary>
        Private Sub AddRows(items As IEnumerable, parentGroup As DataGridGroupRow, newRows As List(Of DataGridRow))
            For Each item In items.Cast(Of Object)().Where(Function(i) i IsNot CollectionView.NewItemPlaceholder)
                Dim group = TryCast(item, CollectionViewGroup)
                Dim row = If(group Is Nothing, New DataGridRow(), CType(Activator.CreateInstance(GroupRowType), DataGridRow))
                row.Place(Me, If(group Is Nothing, item, group.Name), newRows.Count, parentGroup)
                newRows.Add(row)
                If group IsNot Nothing Then AddRows(group.Items, CType(row, DataGridGroupRow), newRows)
            Next
        End Sub

        Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            BindRowsLater()
        End Sub

        ''' <summary>
        ''' Binds the summary rows once the current changes are done, however many there are.
        ''' </summary>
        Private Sub BindRowsLater()
            If _isBindingRowsLater Then Return
            _isBindingRowsLater = True
            Dispatcher.BeginInvoke(New Action(AddressOf BindRows), DispatcherPriority.Background)
        End Sub

        ''' <summary>
        ''' Shows each summary row under the item rows, with the grid's rows as its ParentCollection: its DataItem is read,
        ''' then its cells are bound, and its Visibility shows or hides its line. The group rows' presenters follow.
        ''' </summary>
        Private Sub BindRows()
            _isBindingRowsLater = False
            If _bottomRowsPanel IsNot Nothing Then
                _bottomRowsPanel.Children.Clear()
                For Each row In BottomRows
                    Dim presenter As New DataGridRowPresenter() With {.Template = DataGridRowPresenter.CellsTemplate}
                    row.Place(Me, Nothing, -1, presenter:=presenter)
                    Dim dataItem = row.DataItem
                    presenter.Cells = row.CreateCells()
                    presenter.Visibility = row.Visibility
                    _bottomRowsPanel.Children.Add(presenter)
                Next
            End If
            RaiseEvent RowsBound(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The template's scroll viewer is docked above a panel for the summary rows.
        ''' </summary>
        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            Dim scrollViewer = TryCast(GetTemplateChild("DG_ScrollViewer"), ScrollViewer)
            Dim border = TryCast(scrollViewer?.Parent, Border)
            If border Is Nothing Then Return
            border.Child = Nothing
            _bottomRowsPanel = New StackPanel()
            DockPanel.SetDock(_bottomRowsPanel, Dock.Bottom)
            Dim panel As New DockPanel()
            panel.Children.Add(_bottomRowsPanel)
            panel.Children.Add(scrollViewer)
            border.Child = panel
            BindRowsLater()
        End Sub

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            RaiseSelectionChanged(e.RemovedItems.Cast(Of Object)().Select(Function(item) Rows(item)).Where(Function(row) row IsNot Nothing))
        End Sub

        ''' <summary>
        ''' Raises SelectionChanging and SelectionChanged, with the rows that are no longer selected.
        ''' </summary>
        Friend Sub RaiseSelectionChanged(removedRows As IEnumerable(Of DataGridRow))
            Dim removed As New DataGridCellsRange()
            removed.Rows.AddRange(removedRows)
            Dim args As New DataGridSelectionChangedEventArgs()
            args.RemovedRanges.Add(removed)
            RaiseEvent SelectionChanging(Me, args)
            RaiseEvent SelectionChanged(Me, args)
        End Sub

        Protected Overrides Sub OnColumnDisplayIndexChanged(e As System.Windows.Controls.DataGridColumnEventArgs)
            MyBase.OnColumnDisplayIndexChanged(e)
            BindRowsLater()
        End Sub

        Protected Overrides Sub OnColumnReordered(e As System.Windows.Controls.DataGridColumnEventArgs)
            MyBase.OnColumnReordered(e)
            RaiseEvent ColumnReordered(Me, New DataGridColumnEventArgs(TryCast(e.Column, DataGridColumn)))
        End Sub

        ''' <summary>
        ''' A generated column is a C1 column, a check box column for a Boolean property and a text column otherwise, named
        ''' after the property; the program's handler sees it before it is shown.
        ''' </summary>
        Protected Overrides Sub OnAutoGeneratingColumn(e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs)
            Dim column As DataGridBoundColumn = If(e.PropertyType Is GetType(Boolean), New DataGridCheckBoxColumn(), New DataGridTextColumn())
            column.Name = e.PropertyName
            column.Header = e.Column.Header
            column.Binding = If(TryCast(TryCast(e.Column, System.Windows.Controls.DataGridBoundColumn)?.Binding, Binding), New Binding(e.PropertyName))
            RaiseEvent AutoGeneratingColumn(Me, New DataGridAutoGeneratingColumnEventArgs(column))
            e.Column = column
            MyBase.OnAutoGeneratingColumn(e)
        End Sub

    End Class

    ''' <summary>
    ''' The selected rows of a C1DataGrid: the selected group rows, and the rows of the items WPF's grid has selected.
    ''' </summary>
    Public Class DataGridSelection

        Private ReadOnly _dataGrid As C1DataGrid
        Private ReadOnly _groupRows As New List(Of DataGridRow)

        Friend Sub New(dataGrid As C1DataGrid)
            _dataGrid = dataGrid
        End Sub

        Private ReadOnly Property SelectedItems As IList
            Get
                Return CType(_dataGrid, System.Windows.Controls.DataGrid).SelectedItems
            End Get
        End Property

        ''' <summary>
        ''' The selected rows, in row order.
        ''' </summary>
        Public ReadOnly Property SelectedRows As IList(Of DataGridRow)
            Get
                Return _dataGrid.Rows.Where(Function(row) _groupRows.Contains(row) OrElse SelectedItems.Contains(row.DataItem)).ToList()
            End Get
        End Property

        Public Sub Clear()
            UnselectGroupRows()
            _dataGrid.UnselectAll()
        End Sub

        ''' <summary>
        ''' Selects the rows from startRow to endRow of the grid's Rows, both included; a row that is not one of them, such as
        ''' a summary row, selects nothing.
        ''' </summary>
        Public Sub Add(startRow As DataGridRow, endRow As DataGridRow)
            Dim first = _dataGrid.Rows.IndexOf(startRow)
            Dim last = _dataGrid.Rows.IndexOf(endRow)
            If first < 0 OrElse last < 0 Then Return
            Dim groupRowsCount = _groupRows.Count
            For index = Math.Min(first, last) To Math.Max(first, last)
                Dim row = _dataGrid.Rows(index)
                If TypeOf row Is DataGridGroupRow Then
                    If Not _groupRows.Contains(row) Then _groupRows.Add(row)
                ElseIf Not SelectedItems.Contains(row.DataItem) Then
                    SelectedItems.Add(row.DataItem)
                End If
            Next
            If _groupRows.Count > groupRowsCount Then _dataGrid.RaiseSelectionChanged(New List(Of DataGridRow))
        End Sub

        ''' <summary>
        ''' Unselects the group rows, as a click on an item row or a change of the rows does.
        ''' </summary>
        Friend Sub UnselectGroupRows()
            If Not _groupRows.Any Then Return
            Dim removed = _groupRows.ToList()
            _groupRows.Clear()
            _dataGrid.RaiseSelectionChanged(removed)
        End Sub

    End Class

    ''' <summary>
    ''' The scroll position of a C1DataGrid.
    ''' </summary>
    Public Class DataGridViewport

        Public ReadOnly Property HorizontalOffset As Double
        Public ReadOnly Property VerticalOffset As Double

        Public Sub ScrollToHorizontalOffset(offset As Double)
            _HorizontalOffset = offset
        End Sub

        Public Sub ScrollToVerticalOffset(offset As Double)
            _VerticalOffset = offset
        End Sub

    End Class

    ''' <summary>
    ''' A block of selected rows, as the selection events report it.
    ''' </summary>
    Public Class DataGridCellsRange
        Public ReadOnly Property Rows As New List(Of DataGridRow)
    End Class

    Public Class DataGridSelectionChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property RemovedRanges As New List(Of DataGridCellsRange)
    End Class

    Public Class DataGridColumnEventArgs
        Inherits EventArgs

        Public ReadOnly Property Column As DataGridColumn

        Public Sub New(column As DataGridColumn)
            _Column = column
        End Sub
    End Class

    Public Class DataGridAutoGeneratingColumnEventArgs
        Inherits DataGridColumnEventArgs

        Public Sub New(column As DataGridColumn)
            MyBase.New(column)
        End Sub
    End Class

End Namespace
