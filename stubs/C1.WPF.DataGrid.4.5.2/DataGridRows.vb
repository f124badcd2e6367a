' Stand-in for ComponentOne's C1.WPF.DataGrid rows and presenters (C1.WPF.DataGrid.4.5.2.dll): DataGridRow,
' DataGridGroupRow, DataGridRowCollection, DataGridCell and the row, cell and column-header presenters. They hold what the
' program reads; the stand-in grid makes no rows from its items.

Imports System.Collections.ObjectModel

Namespace C1.WPF.DataGrid

    Public Class DataGridRow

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

        ''' <summary>
        ''' The item the row shows; the stand-in binds no rows to items.
        ''' </summary>
        Protected Overridable Function GetDataItem() As Object
            Return Nothing
        End Function

        Protected Overridable Function HasCellPresenter(column As DataGridColumn) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Fills a cell of this row; the stand-in has no cells to fill.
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

    End Class

    Public Class DataGridCell
        Public Property Text As String
    End Class

    Public Class DataGridRowPresenter
        Inherits Control

        Public ReadOnly Property Row As DataGridRow
    End Class

    Public Class DataGridGroupRowPresenter
        Inherits DataGridRowPresenter
    End Class

    Public Class DataGridCellPresenter
        Inherits ContentControl

        Public ReadOnly Property Column As DataGridColumn
        Public ReadOnly Property Cell As DataGridCell
    End Class

    Public Class DataGridColumnHeaderPresenter
        Inherits ContentControl

        Public ReadOnly Property Column As DataGridColumn
    End Class

End Namespace
