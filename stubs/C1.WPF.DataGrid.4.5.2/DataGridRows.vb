' Stand-in for ComponentOne's C1.WPF.DataGrid rows and presenters (C1.WPF.DataGrid.4.5.2.dll): DataGridRow,
' DataGridGroupRow, DataGridRowCollection, DataGridCell and the row, cell and column-header presenters. The grid makes a
' DataGridRow for each item it shows; a shown row is a DataGridRowPresenter (WPF's DataGridRow) and a shown cell's
' element stands in a DataGridCellPresenter. Group rows are never made: they hold what the program sets.

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace C1.WPF.DataGrid

    Public Class DataGridRow

        Private ReadOnly _dataItem As Object

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The row of a grid that shows the given item at the given index.
        ''' </summary>
        Friend Sub New(dataGrid As C1DataGrid, dataItem As Object, index As Integer)
            _DataGrid = dataGrid
            _ParentCollection = dataGrid?.Rows
            _dataItem = dataItem
            _Index = index
        End Sub

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property DataGrid As C1DataGrid
        Public ReadOnly Property ParentGroup As DataGridGroupRow
        Public ReadOnly Property ParentCollection As DataGridRowCollection
        Public ReadOnly Property Presenter As DataGridRowPresenter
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

    End Class

    Public Class DataGridGroupRow
        Inherits DataGridRow

        Public ReadOnly Property Rows As New DataGridRowCollection()
        Public Property GroupRowsVisibility As Visibility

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
    ''' A shown row: the container the grid makes for each item.
    ''' </summary>
    Public Class DataGridRowPresenter
        Inherits System.Windows.Controls.DataGridRow

        Public ReadOnly Property Row As DataGridRow
            Get
                Return TryCast(ItemsControl.ItemsControlFromItemContainer(Me), C1DataGrid)?.Rows(Item)
            End Get
        End Property
    End Class

    Public Class DataGridGroupRowPresenter
        Inherits DataGridRowPresenter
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
