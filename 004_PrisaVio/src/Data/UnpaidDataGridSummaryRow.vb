' Fills each cell of a grid summary row that shows an unpaid-hours total. Any column with
' aggregate functions attached gets a value from this row's own unpaid aggregate over the parent
' rows, and the first displayed column otherwise gets the unpaid label. The value is formatted
' with the column's converter and invariant culture. It sits on a fixed dark red background built
' once and cached in a field. Unlike the paid row, no threshold check changes the color.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Data
Imports System.Globalization
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries
Imports DataGridColumn = C1.WPF.DataGrid.DataGridColumn
Imports DataGridBoundColumn = C1.WPF.DataGrid.DataGridBoundColumn

Namespace Data
Public Class UnpaidDataGridSummaryRow
    Inherits DataGridSummaryRow

    Private _aggregateFunction As UnpaidEventLengthAggregate
    ''' <summary>
    ''' Created lazily on the first cell with aggregates and reused for all later binds.
    ''' </summary>
    Private _defaultBackgroundBrush As SolidColorBrush


    Public Sub New()
        _aggregateFunction = New UnpaidEventLengthAggregate()
    End Sub

    Protected Overrides Function HasCellPresenter(ByVal column As DataGridColumn) As Boolean

        Return True

    End Function

    Protected Overrides Sub BindCellContent(cellContent As FrameworkElement, ByVal column As DataGridColumn)

        Dim cellPanel = CType(cellContent, StackPanel)

        cellPanel.VerticalAlignment = column.VerticalAlignment

        Dim aggregateFunctions = DataGridAggregate.GetAggregateFunctions(column)

        ' clear previous content
        cellPanel.Children.Clear()

        ' The attached aggregate functions are only tested for Nothing; the value itself always
        ' comes from this row's own aggregate.
        If aggregateFunctions IsNot Nothing Then

            If _defaultBackgroundBrush Is Nothing Then _
                _defaultBackgroundBrush = New SolidColorBrush(Colors.DarkRed)

            ' The background is set on the whole row presenter, so binding any aggregate column
            ' colors the entire row.
            Presenter.Background = _defaultBackgroundBrush

            Dim valueTextBlock = New TextBlock()
            valueTextBlock.HorizontalAlignment = column.HorizontalAlignment
            valueTextBlock.ClipToBounds = False

            Dim result = _aggregateFunction.Compute(ParentCollection, column, True)
            ' A bound column's own binding converter is used when present; unbound columns or
            ' those without one fall back to the numeric converter.
            Dim converter = If(TypeOf column Is DataGridBoundColumn AndAlso CType(column, DataGridBoundColumn).Binding.Converter IsNot Nothing, CType(column, DataGridBoundColumn).Binding.Converter, New DataGridNumericConverter())
            Dim format = If(TypeOf column Is DataGridBoundColumn, CType(column, DataGridBoundColumn).Format, Nothing)
            ' The invariant culture keeps the decimal separator the same whatever the user's
            ' locale.
            valueTextBlock.Text = CStr(converter.Convert(result, GetType(String), format, CultureInfo.InvariantCulture))
            valueTextBlock.HorizontalAlignment = column.HorizontalAlignment

            cellPanel.Children.Add(valueTextBlock)

        ElseIf column.DisplayIndex = 0 Then

            ' if the name column show the "Total" label
            Dim totalTextBlock = New TextBlock()
            totalTextBlock.Text = My.Resources.Resources.TotalUnpaid
            totalTextBlock.HorizontalAlignment = column.HorizontalAlignment
            totalTextBlock.ClipToBounds = False
            cellPanel.Children.Add(totalTextBlock)

        End If

    End Sub

End Class
End Namespace
