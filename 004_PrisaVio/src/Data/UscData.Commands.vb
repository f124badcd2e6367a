' Provides the commands the data grid's menus and buttons bind to, plus a converter for
' user-defined columns. Each command's CanExecute checks the shape of the grid selection, and its
' execute override forwards to a method on the owning UscData. Group rows stand for days. Item
' checks look at the event view models in SelectedItems. Edit commands first run the inherited
' EditCommand check. The statistics command only needs a non-empty selection. The converter reads
' per-event metadata by column name for display.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

Imports C1.WPF.DataGrid

Imports EvneTia


Namespace Data
Partial Public Class UscData
    Inherits UserControl


#Region "Commands"

    Partial Private Class AutoSplitDayCommandInner
        Inherits EditCommand

        ''' <summary>
        ''' Forwards splitting of the selected interval to the owning control and adds no selection
        ''' rule of its own here.
        ''' </summary>
        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.AutoSplitSelectedInterval()
        End Function
    End Class

    Private Class AddAdjustmentCommandInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub


        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            ' Requiring exactly one row keeps the Single call below from throwing on an empty or
            ' multiple selection.
            If Not Me._dataGrid.Selection.SelectedRows.Count = 1 Then
                Return False
            End If

            Dim selectedRow = Me._dataGrid.Selection.SelectedRows.Single()

            ' Only a group row can produce a day through GetDayFromDataGridRow, so event rows are
            ' refused here.
            If Not TypeOf selectedRow Is DataGridGroupRow Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Descends through each group's first child until it reaches an event view model and
        ''' returns that event's Date. For example, a day group whose first row is an event row
        ''' returns that event's date. A nested group is followed the same way. An empty group, or a
        ''' leaf row of another type, yields Nothing.
        ''' </summary>
        Private Function GetDayFromDataGridRow(dataGridRow As C1.WPF.DataGrid.DataGridRow) As Date?
            If TypeOf dataGridRow Is DataGridGroupRow Then
                If DirectCast(dataGridRow, DataGridGroupRow).Rows.Any() Then
                    Return GetDayFromDataGridRow(DirectCast(dataGridRow, DataGridGroupRow).Rows.First())
                End If
                Return Nothing
            End If

            Dim logEvent = TryCast(dataGridRow.DataItem, ValvobexLogEventViewModel)
            If logEvent IsNot Nothing Then
                Return logEvent.Date
            End If

            Return Nothing
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            ' CanExecute has already ensured a single group row, but Single still throws if the
            ' selection changed between the check and the call.
            Dim selectedDate = GetDayFromDataGridRow(Me._dataGrid.Selection.SelectedRows.Single())

            ' Value assumes the group yielded a day, meaning its first row leads to a
            ' ValvobexLogEventViewModel.
            Await _uscData.AddAdjustment(selectedDate.Value)
        End Function
    End Class

    Private Class EditSelectedEventsApprobationInner
        Inherits EditCommand

        ''' <summary>
        ''' Fixed at construction, so one class can back both a true and a false approbation
        ''' command.
        ''' </summary>
        Private ReadOnly _approbation As Boolean
        Public Sub New(uscData As UscData,
                       approbation As Boolean
                       )
            MyBase.New(uscData)

            Me._approbation = approbation
        End Sub


        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            ' Any selected group row enables the command, whatever else is selected alongside it.
            If Me._dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow).Any Then
                Return True
            End If

            ' Without a group row, at least one selected database event is required. A selection
            ' holding no group row and no database event leaves the command disabled.
            If Me._dataGrid.SelectedItems.OfType(Of ValvobexLogDatabaseEventViewModel).Any() Then
                Return True
            End If

            Return False
        End Function


        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.SetSelectedRowsApprobation(_approbation)
        End Function
    End Class

    Private Class SetSelectedEventsExcludedInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)

        End Sub


        ''' <summary>
        ''' Uses the same enabling rule as the approbation command: a group row or a database event.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            If Me._dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow).Any Then
                Return True
            End If

            If Me._dataGrid.SelectedItems.OfType(Of ValvobexLogDatabaseEventViewModel).Any() Then
                Return True
            End If

            Return False
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.SetSelectedRowsExcluded()
        End Function
    End Class

    Private Class RemoveTimeAdjustmentEventCommandInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean

            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            ' At least one selected time-adjustment item enables removal, and other selected items
            ' do not block it.
            Return Me._dataGrid.SelectedItems.OfType(Of ValvobexLogTimeAdjustmentEventViewModel).Any()
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.RemoveSelectedTimeAdjustment()
        End Function
    End Class

    Private Class ModifyTimeAdjustmentEventCommandInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean

            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            ' Counts only time-adjustment items, so one adjustment selected with two ordinary
            ' events gives a count of 1 and enables the command. Two adjustments give 2 and
            ' disable it.
            Return Me._dataGrid.SelectedItems.OfType(Of ValvobexLogTimeAdjustmentEventViewModel).Count() = 1
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.ModifySelectedTimeAdjustment()
        End Function
    End Class

    Private Class ResetDayCommandInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean

            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            ' AndAlso short-circuits, so Single is evaluated only when exactly one row is
            ' selected.
            Return Me._dataGrid.Selection.SelectedRows.Count = 1 AndAlso TypeOf Me._dataGrid.Selection.SelectedRows.Single() Is DataGridGroupRow
        End Function


        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.ResetSelectedDay()
        End Function

    End Class

    Private Class EditDayStatisticsCommandInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If
            Return Me._dataGrid.Selection.SelectedRows.Count = 1 AndAlso TypeOf Me._dataGrid.Selection.SelectedRows.Single() Is DataGridGroupRow
        End Function

        ''' <summary>
        ''' The edit runs synchronously, so an already completed task is returned to satisfy the
        ''' async signature.
        ''' </summary>
        Protected Overrides Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            _uscData.EditSelectedDayStatistics()
            Return Task.CompletedTask
        End Function
    End Class

    ''' <summary>
    ''' Derives from ExceptionHandlingCommand rather than EditCommand, so the EditCommand gate is
    ''' not applied. Any selected row enables it.
    ''' </summary>
    Private Class ShowSelectedEventStatisticsCommandInner
        Inherits ExceptionHandlingCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub


        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Me._dataGrid.Selection.SelectedRows.Any()
        End Function

        Protected Overrides Function ExecuteWithExceptionHandling(parameter As Object) As Task
            Me._uscData.ShowSelectedEventsStatistics()
            Return Task.CompletedTask
        End Function
    End Class

    Public Class CustomColumnValueConverter
        Implements IValueConverter

        ''' <summary>
        ''' Returns Nothing for any value that is not an event view model, so such rows show an
        ''' empty cell.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not TypeOf (value) Is ValvobexLogEventViewModel Then
                Return Nothing
            End If

            ' The binding must pass a CustomColumn as ConverterParameter, or the DirectCast
            ' throws.
            Dim customColumn = DirectCast(parameter, CustomColumn)
            Dim res As Object = Nothing

            ' When Metadata is null the lookup is skipped and res stays Nothing. A missing key
            ' leaves it Nothing as well.
            DirectCast(value, ValvobexLogEventViewModel).Metadata?.TryGetValue(customColumn.Name, res)

            ' A Boolean column shows False instead of a blank when the event has no value, giving
            ' the cell a definite state.
            If customColumn.Type = CustomColumn.CustomColumnType.Boolean AndAlso res Is Nothing Then
                res = False
            End If

            Return res
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' The conversion is one-way, so the binding must not write values back.
            Throw New NotImplementedException()
        End Function
    End Class


#End Region

End Class
End Namespace
