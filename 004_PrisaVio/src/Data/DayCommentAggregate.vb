Imports C1.WPF.DataGrid.Summaries
Imports C1.WPF.DataGrid

Namespace Data
Public Class DayCommentAggregate
    Inherits DataGridAggregate

#Region " Overrides "

    Public Overrides Function Compute(rows As DataGridRowCollection, column As DataGridColumn, recursive As Boolean) As Object

        Dim source = (From r In rows Select r.DataItem).OfType(Of ValvobexLogDatabaseEventViewModel).FirstOrDefault

        ' Shows the comment of the first event's day. It is empty when no row holds a
        ' ValvobexLogDatabaseEventViewModel, and a DayViewModel with that date must exist.
        Return If(source Is Nothing, "", CType(rows.First.DataGrid.DataContext, DataViewModel).DayViewModels.FirstOrDefault(Function(d) d.Date = source.Date).Statistics.Comment)

    End Function

#End Region

End Class
End Namespace
