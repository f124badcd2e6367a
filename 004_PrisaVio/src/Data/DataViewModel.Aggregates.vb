' Totals event hours for grid summaries, counting only database events with a given approbation;
' the approved total also adds all time-adjustment hours. Each Compute filters the rows' data
' items with OfType, so other items are skipped and empty rows give zero.
Option Explicit On
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries

Namespace Data
Partial Public Class DataViewModel

End Class

Public Class UnpaidEventLengthAggregate
    Inherits DataGridAggregateWithFormat

    Public Overrides Function Compute(ByVal rows As DataGridRowCollection, ByVal column As DataGridColumn, recursive As Boolean) As Object
        ' Rows with any other approbation add 0, so an unpaid 1.5-hour row and a paid 2-hour row
        ' give 1.5.
        Return (From r In rows Select r.DataItem).OfType(Of ValvobexLogDatabaseEventViewModel).Sum(Function(e) If(e.Approbation = ValvobexLogEventViewModel.ApprobationValues.Unpaid, e.EventIntervalAsDecimalHours, 0))
    End Function
End Class

Public Class ApprovedEventLengthAggregate
    Inherits DataGridAggregateWithFormat

    Public Overrides Function Compute(ByVal rows As DataGridRowCollection, ByVal column As DataGridColumn, recursive As Boolean) As Object
        Dim DataItems = From r In rows Select r.DataItem
        Dim valvobexLogDatabaseEvents = DataItems.OfType(Of ValvobexLogDatabaseEventViewModel)
        Dim apprSum = valvobexLogDatabaseEvents.Sum(Function(e) If(e.Approbation = ValvobexLogEventViewModel.ApprobationValues.Paid, e.EventIntervalAsDecimalHours, 0))
        ' Adjustment hours are added regardless of approbation, so a paid 2-hour event plus a
        ' 0.5-hour adjustment gives 2.5.
        Dim valvobexLogTimeAdjustmentEvents = DataItems.OfType(Of ValvobexLogTimeAdjustmentEventViewModel)
        Dim timeAdjustment = valvobexLogTimeAdjustmentEvents.Sum(Function(e) e.EventIntervalAsDecimalHours)
        Return apprSum + timeAdjustment
    End Function
End Class
End Namespace
