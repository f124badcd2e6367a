' Applies approval, exclusion and time-adjustment actions to the rows selected in the grid by
' handing them to the data view model. Selected items are collected from plain rows and from
' grouped summary rows, whose child rows are flattened in. They are then narrowed to the event
' view model type that the call expects. RunWithExceptionHandling wraps such async work and turns
' failures into dialogs.
Imports System.Windows
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries
Imports EvneTia


Namespace Data
    Partial Public Class UscData
        Inherits System.Windows.Controls.UserControl

        Public Async Sub RunWithExceptionHandling(task As Func(Of Task))
            Try
                Await task.Invoke()

            Catch ex As OperationCanceledException
                ' Cancellation is reported as information, not treated as an error.
                Windows.MessageBox.Show(Application.Current.MainWindow, My.Resources.OperationCancelled, Application.Current.MainWindow.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As ApplicationException
                ' The exception text is shown to the user as it stands.
                Windows.MessageBox.Show(Application.Current.MainWindow, ex.Message, Application.Current.MainWindow.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Application.Current.MainWindow)
            End Try
        End Sub

        Private Async Function SetSelectedRowsApprobation(approved As Boolean) As Task
            Dim originalRows = New List(Of DataGridRow)()
            originalRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow)())
            ' A selected group adds all of its child rows, and rows are not de-duplicated here.
            originalRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow)().SelectMany(Function(g) g.Rows))
            ' Data items of any other type, such as time-adjustment rows, are dropped by OfType.
            Dim listToEdit = originalRows.Select(Function(r) r.DataItem).OfType(Of ValvobexLogDatabaseEventViewModel)().ToList()
            Await DataViewModel.SetEventsApprobation(listToEdit, approved)
        End Function

        Private Async Function SetSelectedRowsExcluded() As Task
            Dim originalRows = New List(Of DataGridRow)()
            originalRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridRow)())
            originalRows.AddRange(dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupWithSummaryRow)().SelectMany(Function(g) g.Rows))
            Dim listToEdit = originalRows.Select(Function(r) r.DataItem).OfType(Of ValvobexLogDatabaseEventViewModel)().ToList()
            ' The flag is always True, so this path only excludes and never re-includes.
            Await DataViewModel.SetEventsExcluded(listToEdit, True)
        End Function

        Public Async Function AddAdjustment(day As Date) As Task
            Await DataViewModel.AddAdjustment(day)
        End Function

        Private Async Function RemoveSelectedTimeAdjustment() As Task
            ' Only plain selected rows are read here; selected group rows contribute nothing.
            Dim list = dataGrid.Selection.SelectedRows.OfType(Of DataGridRow)().Select(Function(r) r.DataItem).OfType(Of ValvobexLogTimeAdjustmentEventViewModel)().Select(Function(a) a.ValvobexLogEventAdjustment).ToList()
            ' An empty selection returns without calling the view model.
            If Not list.Any() Then
                Return
            End If

            Await DataViewModel.DeleteAdjustments(list)
        End Function

        Private Async Function ModifySelectedTimeAdjustment() As Task
            Dim list = dataGrid.Selection.SelectedRows.OfType(Of DataGridRow)().Select(Function(r) r.DataItem).OfType(Of ValvobexLogTimeAdjustmentEventViewModel)().ToList()
            If Not list.Any() Then
                Return
            End If

            ' Single throws if two or more adjustment rows are selected, so exactly one must be
            ' selected.
            Await DataViewModel.ModifyAdjustment(list.Single.ValvobexLogEventAdjustment)
        End Function

    End Class
End Namespace
