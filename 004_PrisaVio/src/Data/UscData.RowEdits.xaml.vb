' Turns a column-based edit request on the data grid into a bulk edit of the selected log events.
' EditSelectedRows picks a handler from the column name. Each handler collects the selected event
' view models from dataGrid and passes them to the matching edit method on DataViewModel, which
' makes the actual change. The comment, type and worksite handlers also include every row under a
' selected group summary row, while the custom-column handler reads only dataGrid.SelectedItems.
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries
Imports NetTopologySuite
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO
Imports EvneTia
Namespace Data
Partial Public Class UscData
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' The Event column edits the event type. A name with no fixed case is looked up among
    ''' DataViewModel.CustomColumns, and a name found nowhere does nothing.
    ''' </summary>
    Private Async Function EditSelectedRows(columnName As String) As Task
        Select Case columnName
            Case "Event"
                Await EditSelectedRowsType()
            Case "Worksite"
                Await EditSelectedRowsWorksite()
            Case "Operator"
                Await EditSelectedRowsOperator()
            Case "Client"
                Await EditSelectedRowsClient()
            Case "Comment"
                Await EditSelectedRowsComment()
            Case Else
                ' Any stops the Single call below from throwing when no column matches, but Single
                ' still needs the name to belong to exactly one column.
                If DataViewModel IsNot Nothing AndAlso DataViewModel.CustomColumns.Any(Function(existingColumn) existingColumn.Name = columnName) Then
                    Await EditSelectedRowCustomColumn(DataViewModel.CustomColumns.Single(Function(existingColumn) existingColumn.Name = columnName))
                End If
        End Select
    End Function

    Private Async Function EditSelectedRowsComment() As Task
        Dim selectedItems As New List(Of DataGridRow)
        ' Rows selected directly come first, then the child rows of each selected group, so
        ' selecting a group summary row edits the whole group.
        selectedItems.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow))
        Dim selectedGroupRows = dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow)()
        selectedItems.AddRange(selectedGroupRows.SelectMany(Function(r As DataGridGroupWithSummaryRow) r.Rows))
        ' OfType drops any DataItem that is not an event view model, including Nothing. An empty
        ' result skips the DataViewModel call.
        Dim selectedViewModels As List(Of ValvobexLogEventViewModel) = selectedItems.Select(Function(selectedRow) selectedRow.DataItem).OfType(Of ValvobexLogEventViewModel).ToList
        If selectedViewModels.Any Then Await DataViewModel.EditEventsComment(selectedViewModels)
    End Function

    Private Async Function EditSelectedRowCustomColumn(customColumn As CustomColumn) As Task
        Dim selectedData As List(Of ValvobexLogEventViewModel) = dataGrid.SelectedItems.OfType(Of ValvobexLogEventViewModel).ToList
        ' No edit starts unless at least one event is selected and a column was given.
        If selectedData.Any AndAlso customColumn IsNot Nothing Then Await DataViewModel.EditCustomColumn(selectedData, customColumn)
    End Function

    ''' <summary>
    ''' Gathers the selection the same way as EditSelectedRowsComment and differs only in the
    ''' DataViewModel method it calls.
    ''' </summary>
    Private Async Function EditSelectedRowsType() As Task
        Dim selectedItems As New List(Of DataGridRow)
        selectedItems.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow))
        Dim selectedGroupRows = dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow)()
        selectedItems.AddRange(selectedGroupRows.SelectMany(Function(r As DataGridGroupWithSummaryRow) r.Rows))
        Dim selectedViewModels As List(Of ValvobexLogEventViewModel) = selectedItems.Select(Function(selectedRow) selectedRow.DataItem).OfType(Of ValvobexLogEventViewModel).ToList
        If selectedViewModels.Any Then Await DataViewModel.EditEventsType(selectedViewModels)
    End Function

    ''' <summary>
    ''' Uses the same selection gathering as the comment and type handlers, then edits the worksite.
    ''' </summary>
    Private Async Function EditSelectedRowsWorksite() As Task
        Dim selectedItems As New List(Of DataGridRow)
        selectedItems.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow))
        Dim selectedGroupRows = dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow)()
        selectedItems.AddRange(selectedGroupRows.SelectMany(Function(r As DataGridGroupWithSummaryRow) r.Rows))
        Dim selectedViewModels As List(Of ValvobexLogEventViewModel) = selectedItems.Select(Function(selectedRow) selectedRow.DataItem).OfType(Of ValvobexLogEventViewModel).ToList
        If selectedViewModels.Any Then Await DataViewModel.EditEventsWorksite(selectedViewModels)
    End Function

End Class
End Namespace
