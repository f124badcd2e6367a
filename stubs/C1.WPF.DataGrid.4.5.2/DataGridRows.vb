' Stand-in for ComponentOne's C1.WPF.DataGrid rows and presenters (C1.WPF.DataGrid.4.5.2.dll): DataGridRow,
' DataGridGroupRow, DataGridRowCollection, DataGridCell and the row, cell and column-header presenters. The grid makes a
' DataGridRow for each item it shows and a group row for each group of items; a shown item row is a DataGridRowPresenter
' (WPF's DataGridRow) and a shown cell's element stands in a DataGridCellPresenter. Group and summary rows are drawn by the
' grid itself: their presenter shows their background and a cell under each shown column, which the row fills.

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace C1.WPF.DataGrid

    Public Class DataGridRow

        Private _dataItem As Object
        Private _presenter As DataGridRowPresenter

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The row of a grid that shows the given item at the given index.
        ''' </summary>
        Friend Sub New(dataGrid As C1DataGrid, dataItem As Object, index As Integer)
            Place(dataGrid, dataItem, index)
        End Sub

        ''' <summary>
        ''' Places the row in a grid: it shows the given item at the given index of the grid's Rows (-1 outside them), among
        ''' the rows of the given group row, in the given presenter where the grid draws the row itself.
        ''' </summary>
        Friend Sub Place(dataGrid As C1DataGrid, dataItem As Object, index As Integer, Optional parentGroup As DataGridGroupRow = Nothing, Optional presenter As DataGridRowPresenter = Nothing)
            _DataGrid = dataGrid
            _ParentCollection = dataGrid?.Rows
            _dataItem = dataItem
            _Index = index
            _ParentGroup = parentGroup
            Me.Presenter = presenter
            parentGroup?.Rows.Add(Me)
        End Sub

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property DataGrid As C1DataGrid
        Public ReadOnly Property ParentGroup As DataGridGroupRow
        Public ReadOnly Property ParentCollection As DataGridRowCollection

        ''' <summary>
        ''' The shown row, once the grid has shown it.
        ''' </summary>
        Public Property Presenter As DataGridRowPresenter
            Get
                Return _presenter
            End Get
            Friend Set(value As DataGridRowPresenter)
                _presenter = value
            End Set
        End Property

        Public Property Visibility As Visibility

        Public ReadOnly Property DataItem As Object
            Get
                Return GetDataItem()
            End Get
        End Property

        Protected Overridable Function GetDataItem() As Object
            Return _dataItem
        End Function

        Protected Overridable Function HasCellPresenter(column As DataGridColumn) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Fills a cell of this row; the grid's item rows leave this to their columns.
        ''' </summary>
        Protected Overridable Sub BindCellContent(cellContent As FrameworkElement, column As DataGridColumn)
        End Sub

        ''' <summary>
        ''' The cells of a row the grid draws itself: under each shown column, as wide as the column, a StackPanel that
        ''' BindCellContent fills where HasCellPresenter.
        ''' </summary>
        Friend Function CreateCells() As UIElement
            Dim cells As New StackPanel() With {.Orientation = Orientation.Horizontal}
            For Each column In DataGrid.Columns.Where(Function(c) c.Visibility = Visibility.Visible).OrderBy(Function(c) c.DisplayIndex)
                Dim cell As New StackPanel()
                Dim border As New Border() With {.Child = cell, .Padding = New Thickness(4, 2, 4, 2), .ClipToBounds = True}
                border.SetBinding(FrameworkElement.WidthProperty, New Binding(NameOf(column.ActualWidth)) With {.Source = column})
                If HasCellPresenter(column) Then BindCellContent(cell, column)
                cells.Children.Add(border)
            Next
            Return cells
        End Function

    End Class

    Public Class DataGridGroupRow
        Inherits DataGridRow

        Private _groupRowsVisibility As Visibility

        Public ReadOnly Property Rows As New DataGridRowCollection()

        ''' <summary>
        ''' Shows or hides the shown rows of the group's items.
        ''' </summary>
        Public Property GroupRowsVisibility As Visibility
            Get
                Return _groupRowsVisibility
            End Get
            Set(value As Visibility)
                _groupRowsVisibility = value
                For Each row In Rows.Where(Function(r) r.Presenter IsNot Nothing)
                    row.Presenter.Visibility = value
                Next
            End Set
        End Property

    End Class

    Public Class DataGridRowCollection
        Inherits ObservableCollection(Of DataGridRow)

        ''' <summary>
        ''' The row that shows the given data item, or Nothing.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(dataItem As Object) As DataGridRow
            Get
                Return Me.FirstOrDefault(Function(row) Equals(row.DataItem, dataItem))
            End Get
        End Property

        ''' <summary>
        ''' Replaces all rows, with a single Reset notification.
        ''' </summary>
        Friend Sub Reset(rows As IEnumerable(Of DataGridRow))
            Items.Clear()
            For Each row In rows
                Items.Add(row)
            Next
            OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Sub

    End Class

    Public Class DataGridCell
        Public Property Text As String
    End Class

    ''' <summary>
    ''' A shown row: the container the grid makes for each item, or the presenter of a row the grid draws itself, which
    ''' shows the row's background behind its Cells.
    ''' </summary>
    Public Class DataGridRowPresenter
        Inherits System.Windows.Controls.DataGridRow

        Friend Shared ReadOnly CellsProperty As DependencyProperty = DependencyProperty.Register("Cells", GetType(UIElement), GetType(DataGridRowPresenter))

        ''' <summary>
        ''' The template of a row the grid draws itself: a border with the row's background, around its Cells.
        ''' </summary>
        Friend Shared ReadOnly CellsTemplate As ControlTemplate = CreateCellsTemplate()

        Private Shared Function CreateCellsTemplate() As ControlTemplate
            Dim background As New FrameworkElementFactory(GetType(Border))
            background.SetValue(Border.BackgroundProperty, New TemplateBindingExtension(BackgroundProperty))
            Dim cells As New FrameworkElementFactory(GetType(ContentPresenter))
            cells.SetValue(ContentPresenter.ContentProperty, New TemplateBindingExtension(CellsProperty))
            background.AppendChild(cells)
            Return New ControlTemplate(GetType(DataGridRowPresenter)) With {.VisualTree = background}
        End Function

        Friend Property Cells As UIElement
            Get
                Return CType(GetValue(CellsProperty), UIElement)
            End Get
            Set(value As UIElement)
                SetValue(CellsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The grid the row is shown in.
        ''' </summary>
        Friend ReadOnly Property Grid As C1DataGrid
            Get
                Dim element As DependencyObject = Me
                Do Until element Is Nothing OrElse TypeOf element Is C1DataGrid
                    element = VisualTreeHelper.GetParent(element)
                Loop
                Return TryCast(element, C1DataGrid)
            End Get
        End Property

        Public Overridable ReadOnly Property Row As DataGridRow
            Get
                Return Grid?.Rows(Item)
            End Get
        End Property

        ''' <summary>
        ''' A click without Ctrl or Shift selects item rows alone, as WPF's grid does: the group rows are unselected.
        ''' </summary>
        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            If Keyboard.Modifiers = ModifierKeys.None Then Grid?.Selection.UnselectGroupRows()
            MyBase.OnPreviewMouseLeftButtonDown(e)
        End Sub
    End Class

    ''' <summary>
    ''' A shown group row: the header the grid shows above each group of items, styled by the grid's GroupRowStyle. It shows
    ''' its row's cells, highlighted while the row is selected; a click selects the group row alone, and a double click shows
    ''' or hides the group's item rows.
    ''' </summary>
    Public Class DataGridGroupRowPresenter
        Inherits DataGridRowPresenter

        Private _grid As C1DataGrid

        Public Sub New()
            Template = CellsTemplate
        End Sub

        ''' <summary>
        ''' The group row of the group whose header this is.
        ''' </summary>
        Public Overrides ReadOnly Property Row As DataGridRow
            Get
                Return Grid?.Rows(TryCast(DataContext, CollectionViewGroup)?.Name)
            End Get
        End Property

        Private Sub DataGridGroupRowPresenter_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            _grid = Grid
            AddHandler _grid.RowsBound, AddressOf Grid_RowsBound
            AddHandler _grid.SelectionChanged, AddressOf Grid_SelectionChanged
            Grid_RowsBound(_grid, EventArgs.Empty)
            Grid_SelectionChanged(_grid, Nothing)
        End Sub

        Private Sub DataGridGroupRowPresenter_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
            RemoveHandler _grid.RowsBound, AddressOf Grid_RowsBound
            RemoveHandler _grid.SelectionChanged, AddressOf Grid_SelectionChanged
        End Sub

        Private Sub Grid_RowsBound(sender As Object, e As EventArgs)
            Cells = Row?.CreateCells()
        End Sub

        Private Sub Grid_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs)
            If _grid.Selection.SelectedRows.Contains(Row) Then
                Background = SystemColors.HighlightBrush
                Foreground = SystemColors.HighlightTextBrush
            Else
                ClearValue(BackgroundProperty)
                ClearValue(ForegroundProperty)
            End If
        End Sub

        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            Grid.Selection.Clear()
            Grid.Selection.Add(Row, Row)
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim groupRow = CType(Row, DataGridGroupRow)
            groupRow.GroupRowsVisibility = If(groupRow.GroupRowsVisibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
        End Sub
    End Class

    ''' <summary>
    ''' A shown cell's element, with the column it belongs to.
    ''' </summary>
    Public Class DataGridCellPresenter
        Inherits ContentControl

        Public ReadOnly Property Column As DataGridColumn
        Public ReadOnly Property Cell As DataGridCell

        Friend Sub New(column As DataGridColumn, content As FrameworkElement)
            _Column = column
            Me.Content = content
        End Sub
    End Class

    Public Class DataGridColumnHeaderPresenter
        Inherits ContentControl

        Public ReadOnly Property Column As DataGridColumn
    End Class

End Namespace
