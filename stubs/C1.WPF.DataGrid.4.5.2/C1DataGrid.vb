' Stand-in for ComponentOne's C1.WPF.DataGrid.C1DataGrid (C1.WPF.DataGrid.4.5.2.dll), its selection, viewport and event
' arguments. WPF's own DataGrid: it shows a row per item of ItemsSource, selects rows (extended selection) and lets the
' cells of columns that are not read-only be edited. C1's members map onto it: Columns holds the C1 columns, which are WPF
' columns; Rows holds one DataGridRow per shown item; Selection and SelectedItems follow and set WPF's selection; the
' selection, column-reorder and column-generation events are raised with C1's arguments. Group rows, BottomRows and the
' Viewport offsets have no counterpart in WPF's grid: they hold what the program sets.

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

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
        ''' The data items of the selected rows, in row order.
        ''' </summary>
        Public Shadows ReadOnly Property SelectedItems As IList(Of Object)
            Get
                Return Selection.SelectedRows.Select(Function(row) row.DataItem).ToList()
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
        End Sub

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DataGridRowPresenter()
        End Function

        ''' <summary>
        ''' Rows are made again once the grid has taken the change, so the selection it drops on the way is still reported
        ''' with the rows as they stood.
        ''' </summary>
        Protected Overrides Sub OnItemsChanged(e As NotifyCollectionChangedEventArgs)
            MyBase.OnItemsChanged(e)
            Rows.Reset(Items.Cast(Of Object)().Where(Function(item) item IsNot CollectionView.NewItemPlaceholder).Select(Function(item, index) New DataGridRow(Me, item, index)))
        End Sub

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            Dim removed As New DataGridCellsRange()
            removed.Rows.AddRange(e.RemovedItems.Cast(Of Object)().Select(Function(item) Rows(item)).Where(Function(row) row IsNot Nothing))
            Dim args As New DataGridSelectionChangedEventArgs()
            args.RemovedRanges.Add(removed)
            RaiseEvent SelectionChanging(Me, args)
            RaiseEvent SelectionChanged(Me, args)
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
    ''' The selected rows of a C1DataGrid: the rows of the items WPF's grid has selected.
    ''' </summary>
    Public Class DataGridSelection

        Private ReadOnly _dataGrid As C1DataGrid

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
                Return _dataGrid.Rows.Where(Function(row) SelectedItems.Contains(row.DataItem)).ToList()
            End Get
        End Property

        Public Sub Clear()
            _dataGrid.UnselectAll()
        End Sub

        ''' <summary>
        ''' Selects the rows from startRow to endRow, both included.
        ''' </summary>
        Public Sub Add(startRow As DataGridRow, endRow As DataGridRow)
            For index = Math.Min(startRow.Index, endRow.Index) To Math.Max(startRow.Index, endRow.Index)
                Dim item = _dataGrid.Rows(index).DataItem
                If Not SelectedItems.Contains(item) Then SelectedItems.Add(item)
            Next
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
