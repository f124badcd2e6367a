' Stand-in for ComponentOne's C1.WPF.DataGrid.Summaries (C1.WPF.DataGrid.Summaries.4.5.2.dll): summary rows, group rows
' with summaries and the aggregates a column carries. The program's own summary rows and aggregates derive from these;
' the grid makes its group rows of DataGridGroupWithSummaryRow, which shows the group's name and its aggregates.

Imports System.Collections.ObjectModel
Imports System.Globalization
Imports C1.WPF.DataGrid

Namespace C1.WPF.DataGrid.Summaries

    Public Class DataGridSummaryRow
        Inherits DataGridRow
    End Class

    ''' <summary>
    ''' A group row: the group's name (its DataItem) in the first shown column, and in a column that carries aggregates,
    ''' their results over the group's rows.
    ''' </summary>
    Public Class DataGridGroupWithSummaryRow
        Inherits DataGridGroupRow

        Protected Overrides Sub BindCellContent(cellContent As FrameworkElement, column As DataGridColumn)
            Dim cell = CType(cellContent, Panel)
            Dim aggregates = DataGridAggregate.GetAggregateFunctions(column)
            If aggregates IsNot Nothing Then
                For Each aggregate In aggregates.OfType(Of DataGridAggregateWithFormat)()
                    cell.Children.Add(aggregate.GetResult(Rows, column, True))
                Next
            ElseIf column.DisplayIndex = 0 Then
                cell.Children.Add(New TextBlock() With {.Text = String.Format("{0:D}", DataItem), .FontWeight = FontWeights.Bold})
            End If
        End Sub

    End Class

    Public Class DataGridAggregatesCollection
        Inherits ObservableCollection(Of DataGridAggregate)
    End Class

    Public MustInherit Class DataGridAggregate

        ''' <summary>
        ''' The aggregates of a column, attached to it (in XAML: DataGridAggregate.AggregateFunctions).
        ''' </summary>
        Public Shared ReadOnly AggregateFunctionsProperty As DependencyProperty = DependencyProperty.RegisterAttached("AggregateFunctions", GetType(DataGridAggregatesCollection), GetType(DataGridAggregate))

        Public Shared Function GetAggregateFunctions(column As DataGridColumn) As DataGridAggregatesCollection
            Return CType(column.GetValue(AggregateFunctionsProperty), DataGridAggregatesCollection)
        End Function

        Public Shared Sub SetAggregateFunctions(column As DataGridColumn, value As DataGridAggregatesCollection)
            column.SetValue(AggregateFunctionsProperty, value)
        End Sub

        Public MustOverride Function Compute(rows As DataGridRowCollection, column As DataGridColumn, recursive As Boolean) As Object

    End Class

    Public MustInherit Class DataGridAggregateWithFormat
        Inherits DataGridAggregate

        ''' <summary>
        ''' The computed value, written as the column's cells are (through its binding's converter), in a presenter a
        ''' summary cell can hold.
        ''' </summary>
        Public Function GetResult(rows As DataGridRowCollection, column As DataGridColumn, recursive As Boolean) As ContentPresenter
            Dim result = Compute(rows, column, recursive)
            Dim binding = TryCast(column, DataGridBoundColumn)?.Binding
            If binding?.Converter IsNot Nothing Then result = binding.Converter.Convert(result, GetType(String), binding.ConverterParameter, CultureInfo.InvariantCulture)
            Return New ContentPresenter() With {.Content = result}
        End Function

    End Class

End Namespace
