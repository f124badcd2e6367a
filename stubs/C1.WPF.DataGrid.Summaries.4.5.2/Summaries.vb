' Stand-in for ComponentOne's C1.WPF.DataGrid.Summaries (C1.WPF.DataGrid.Summaries.4.5.2.dll): summary rows, group rows
' with summaries and the aggregates a column carries. The program's own summary rows and aggregates derive from these.

Imports System.Collections.ObjectModel
Imports C1.WPF.DataGrid

Namespace C1.WPF.DataGrid.Summaries

    Public Class DataGridSummaryRow
        Inherits DataGridRow
    End Class

    Public Class DataGridGroupWithSummaryRow
        Inherits DataGridGroupRow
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
        ''' The computed value, in a presenter a summary cell can hold.
        ''' </summary>
        Public Function GetResult(rows As DataGridRowCollection, column As DataGridColumn, recursive As Boolean) As ContentPresenter
            Return New ContentPresenter() With {.Content = Compute(rows, column, recursive)}
        End Function

    End Class

End Namespace
