' Sums decimal-hour intervals for the total summary row. Database events count unless marked
' Excluded, time adjustment events always count, and other row items are ignored.
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries

Namespace Data
Public Class TotalEventLengthAggregate
    Inherits DataGridAggregateWithFormat

    Public Overrides Function Compute(rows As DataGridRowCollection, column As DataGridColumn, recursive As Boolean) As Object
        ' Example: 2.5 h approved, 1 h excluded and a 0.5 h adjustment give 3.0.
        Dim totalEventLength = rows.Select(Function(r) r.DataItem).OfType(Of ValvobexLogDatabaseEventViewModel)().Where(Function(e) e.Approbation <> ValvobexLogEventViewModel.ApprobationValues.Excluded).Sum(Function(e) e.EventIntervalAsDecimalHours) + rows.Select(Function(r) r.DataItem).OfType(Of ValvobexLogTimeAdjustmentEventViewModel)().Sum(Function(e) e.EventIntervalAsDecimalHours)

        Return totalEventLength
    End Function

End Class
End Namespace
