' Stand-in for ComponentOne's C1.WPF.DataGrid.C1DataGrid (C1.WPF.DataGrid.4.5.2.dll), its selection, viewport and event
' arguments. A plain control: it holds what the program sets and reads, and draws, scrolls and selects nothing itself.

Imports System.Collections.ObjectModel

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
        Inherits Control

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(C1DataGrid))
        Public Shared ReadOnly AutoGenerateColumnsProperty As DependencyProperty = DependencyProperty.Register("AutoGenerateColumns", GetType(Boolean), GetType(C1DataGrid), New PropertyMetadata(True))
        Public Shared ReadOnly CanUserAddRowsProperty As DependencyProperty = DependencyProperty.Register("CanUserAddRows", GetType(Boolean), GetType(C1DataGrid))
        Public Shared ReadOnly CanUserDeleteProperty As DependencyProperty = DependencyProperty.Register("CanUserDelete", GetType(Boolean), GetType(C1DataGrid))
        Public Shared ReadOnly CanUserEditRowsProperty As DependencyProperty = DependencyProperty.Register("CanUserEditRows", GetType(Boolean), GetType(C1DataGrid))
        Public Shared ReadOnly HeadersVisibilityProperty As DependencyProperty = DependencyProperty.Register("HeadersVisibility", GetType(DataGridHeadersVisibility), GetType(C1DataGrid))
        Public Shared ReadOnly SelectionModeProperty As DependencyProperty = DependencyProperty.Register("SelectionMode", GetType(DataGridSelectionMode), GetType(C1DataGrid))
        Public Shared ReadOnly AllowDraggingProperty As DependencyProperty = DependencyProperty.Register("AllowDragging", GetType(DataGridAllowDragging), GetType(C1DataGrid))
        Public Shared ReadOnly ClipboardCopyModeProperty As DependencyProperty = DependencyProperty.Register("ClipboardCopyMode", GetType(DataGridClipboardCopyMode), GetType(C1DataGrid))
        Public Shared ReadOnly FrozenColumnCountProperty As DependencyProperty = DependencyProperty.Register("FrozenColumnCount", GetType(Integer), GetType(C1DataGrid))
        Public Shared ReadOnly ShowColumnFootersProperty As DependencyProperty = DependencyProperty.Register("ShowColumnFooters", GetType(Boolean), GetType(C1DataGrid))
        Public Shared ReadOnly ShowRowFootersProperty As DependencyProperty = DependencyProperty.Register("ShowRowFooters", GetType(Boolean), GetType(C1DataGrid))
        Public Shared ReadOnly GridLinesVisibilityProperty As DependencyProperty = DependencyProperty.Register("GridLinesVisibility", GetType(DataGridGridLinesVisibility), GetType(C1DataGrid))

        Public Event SelectionChanging As EventHandler(Of DataGridSelectionChangedEventArgs)
        Public Event SelectionChanged As EventHandler(Of DataGridSelectionChangedEventArgs)
        Public Event ColumnReordered As EventHandler(Of DataGridColumnEventArgs)
        Public Event AutoGeneratingColumn As EventHandler(Of DataGridAutoGeneratingColumnEventArgs)

        Public ReadOnly Property Columns As New ObservableCollection(Of DataGridColumn)
        Public ReadOnly Property Rows As New DataGridRowCollection()
        Public ReadOnly Property Selection As New DataGridSelection()
        Public ReadOnly Property Viewport As New DataGridViewport()

        ''' <summary>
        ''' Summary rows shown below the data rows.
        ''' </summary>
        Public ReadOnly Property BottomRows As New DataGridRowCollection()

        ''' <summary>
        ''' Styles of the data rows' and the group rows' presenters.
        ''' </summary>
        Public Property RowStyle As Style
        Public Property GroupRowStyle As Style

        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property AutoGenerateColumns As Boolean
            Get
                Return CBool(GetValue(AutoGenerateColumnsProperty))
            End Get
            Set(value As Boolean)
                SetValue(AutoGenerateColumnsProperty, value)
            End Set
        End Property

        Public Property CanUserAddRows As Boolean
            Get
                Return CBool(GetValue(CanUserAddRowsProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanUserAddRowsProperty, value)
            End Set
        End Property

        Public Property CanUserDelete As Boolean
            Get
                Return CBool(GetValue(CanUserDeleteProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanUserDeleteProperty, value)
            End Set
        End Property

        Public Property CanUserEditRows As Boolean
            Get
                Return CBool(GetValue(CanUserEditRowsProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanUserEditRowsProperty, value)
            End Set
        End Property

        Public Property HeadersVisibility As DataGridHeadersVisibility
            Get
                Return CType(GetValue(HeadersVisibilityProperty), DataGridHeadersVisibility)
            End Get
            Set(value As DataGridHeadersVisibility)
                SetValue(HeadersVisibilityProperty, value)
            End Set
        End Property

        Public Property SelectionMode As DataGridSelectionMode
            Get
                Return CType(GetValue(SelectionModeProperty), DataGridSelectionMode)
            End Get
            Set(value As DataGridSelectionMode)
                SetValue(SelectionModeProperty, value)
            End Set
        End Property

        Public Property AllowDragging As DataGridAllowDragging
            Get
                Return CType(GetValue(AllowDraggingProperty), DataGridAllowDragging)
            End Get
            Set(value As DataGridAllowDragging)
                SetValue(AllowDraggingProperty, value)
            End Set
        End Property

        Public Property ClipboardCopyMode As DataGridClipboardCopyMode
            Get
                Return CType(GetValue(ClipboardCopyModeProperty), DataGridClipboardCopyMode)
            End Get
            Set(value As DataGridClipboardCopyMode)
                SetValue(ClipboardCopyModeProperty, value)
            End Set
        End Property

        Public Property FrozenColumnCount As Integer
            Get
                Return CInt(GetValue(FrozenColumnCountProperty))
            End Get
            Set(value As Integer)
                SetValue(FrozenColumnCountProperty, value)
            End Set
        End Property

        Public Property ShowColumnFooters As Boolean
            Get
                Return CBool(GetValue(ShowColumnFootersProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowColumnFootersProperty, value)
            End Set
        End Property

        Public Property ShowRowFooters As Boolean
            Get
                Return CBool(GetValue(ShowRowFootersProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowRowFootersProperty, value)
            End Set
        End Property

        Public Property GridLinesVisibility As DataGridGridLinesVisibility
            Get
                Return CType(GetValue(GridLinesVisibilityProperty), DataGridGridLinesVisibility)
            End Get
            Set(value As DataGridGridLinesVisibility)
                SetValue(GridLinesVisibilityProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The data items of the selected rows.
        ''' </summary>
        Public ReadOnly Property SelectedItems As IList(Of Object)
            Get
                Return Selection.SelectedRows.Select(Function(row) row.DataItem).ToList()
            End Get
        End Property

        Public ReadOnly Property SelectedItem As Object
            Get
                Return SelectedItems.FirstOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' The stand-in draws no rows, so there is nothing to scroll to.
        ''' </summary>
        Public Sub ScrollIntoView(item As Object, column As DataGridColumn)
        End Sub

        ''' <summary>
        ''' The stand-in has no cell editors, so there is no pending edit to commit.
        ''' </summary>
        Public Sub CommitEdit()
        End Sub

    End Class

    ''' <summary>
    ''' The selected rows of a C1DataGrid.
    ''' </summary>
    Public Class DataGridSelection

        Private ReadOnly _selectedRows As New List(Of DataGridRow)

        Public ReadOnly Property SelectedRows As IList(Of DataGridRow)
            Get
                Return _selectedRows
            End Get
        End Property

        Public Sub Clear()
            _selectedRows.Clear()
        End Sub

        ''' <summary>
        ''' Selects the range from startRow to endRow. The stand-in lays out no rows in between, so it keeps the two ends.
        ''' </summary>
        Public Sub Add(startRow As DataGridRow, endRow As DataGridRow)
            _selectedRows.Add(startRow)
            If endRow IsNot startRow Then _selectedRows.Add(endRow)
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
