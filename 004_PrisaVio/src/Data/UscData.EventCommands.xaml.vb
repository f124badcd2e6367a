' Defines the context-menu commands that edit events selected in the owning control's data grid.
' Each command first defers to the base EditCommand.CanExecute. It then checks the shape of the
' current selection through the inherited _dataGrid. The execute override awaits the matching
' UscData method on _uscData, so the grid-side work of changing type, worksite, operator or
' client, splitting, merging or auto-splitting stays in the control. Split and merge require an
' exact selection shape, while the attribute edits accept any event or group row.
Imports C1.WPF.DataGrid
Imports EvneTia
Imports PrisaVio.Data

Namespace Data
Partial Public Class UscData
    Inherits System.Windows.Controls.UserControl

    Partial Private Class EditSelectedEventsTypeCommandInner
        Inherits EditCommand
        ''' <summary>
        ''' Awaits the owner's type edit, so the command finishes only when EditSelectedRowsType
        ''' finishes.
        ''' </summary>
        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.EditSelectedRowsType()
        End Function
    End Class

    Private Class EditSelectedEventsWorksiteCommandInner
        Inherits EditCommand
        Public Sub New(owner As UscData)
            MyBase.New(owner)
        End Sub

        ''' <summary>
        ''' Enabled when the base allows it and the selection holds at least one group row or one
        ''' event view model. Group rows are found through Selection.SelectedRows and events through
        ''' SelectedItems, because a group header is a grid row rather than a data item.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            Dim selectedGroupRows = _dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow)()
            If selectedGroupRows.Any() Then
                Return True
            End If

            Dim selectedEventRows = _dataGrid.SelectedItems.OfType(Of ValvobexLogEventViewModel)()
            If selectedEventRows.Any() Then
                Return True
            End If

            Return False
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            ' Any group rows in the selection reach EditSelectedRowsWorksite as well, because
            ' CanExecute accepts them.
            Await _uscData.EditSelectedRowsWorksite()
        End Function
    End Class

    Private Class EditSelectedEventsOperatorCommandInner
        Inherits EditCommand
        Public Sub New(owner As UscData)
            MyBase.New(owner)
        End Sub

        ''' <summary>
        ''' Uses the same rule as the worksite command: a selected group row or event view model
        ''' enables the operator edit.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            Dim selectedGroupRows = _dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow)()
            If selectedGroupRows.Any() Then
                Return True
            End If

            Dim selectedEventRows = _dataGrid.SelectedItems.OfType(Of ValvobexLogEventViewModel)()
            If selectedEventRows.Any() Then
                Return True
            End If

            Return False
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.EditSelectedRowsOperator()
        End Function
    End Class

    Private Class EditSelectedEventsClientCommandInner
        Inherits EditCommand
        Public Sub New(owner As UscData)
            MyBase.New(owner)
        End Sub

        ''' <summary>
        ''' Uses the same rule as the worksite and operator commands, gating the client edit on a
        ''' group row or an event in the selection.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            Dim selectedGroupRows = _dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow)()
            If selectedGroupRows.Any() Then
                Return True
            End If

            Dim selectedEventRows = _dataGrid.SelectedItems.OfType(Of ValvobexLogEventViewModel)()
            If selectedEventRows.Any() Then
                Return True
            End If

            Return False
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.EditSelectedRowsClient()
        End Function
    End Class

    Private Class SplitSelectedEventCommandInner
        Inherits EditCommand
        Public Sub New(owner As UscData)
            MyBase.New(owner)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            Dim selectedEvents = _dataGrid.SelectedItems
            ' Splitting needs exactly one selected item; an empty selection or several items
            ' disable the command.
            If selectedEvents.Count() <> 1 Then
                Return False
            End If

            Return True
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            ' Stays Nothing unless the menu opened over one of the two chart types, and
            ' SplitSelectedRow then receives no split time.
            Dim toSplit As Nullable(Of Double)

            ' The parameter must be the ContextMenu itself; another type throws here, and Nothing
            ' fails when PlacementTarget is read.
            Dim toSplitContextMenu = DirectCast(parameter, System.Windows.Controls.ContextMenu)
            If TypeOf toSplitContextMenu.PlacementTarget Is Day.ChartControl Then
                ' Gives the point where the menu was opened, so the split falls at the time under
                ' the cursor rather than the current mouse position.
                Dim openLocation = WPF.TrackBehavior.GetOpenLocation(toSplitContextMenu)

                toSplit = DirectCast(toSplitContextMenu.PlacementTarget, Day.ChartControl).GetDecimalHourFromPoint(openLocation)
            ElseIf TypeOf toSplitContextMenu.PlacementTarget Is C1.WPF.Chart.C1FlexChart Then
                Dim openLocation As System.Windows.Point = WPF.TrackBehavior.GetOpenLocation(toSplitContextMenu)

                Dim chart = DirectCast(toSplitContextMenu.PlacementTarget, C1.WPF.Chart.C1FlexChart)
                ' ConvertBack turns the pixel X into an axis value, which is read as an OLE
                ' Automation date. For example, a value with fraction .5 means noon of that day.
                Dim splitTime = Date.FromOADate(chart.AxisX.ConvertBack(openLocation.X))

                toSplit = splitTime.ToDecimalHours()
            Else
                toSplit = Nothing
            End If

            Await _uscData.SplitSelectedRow(toSplit)
        End Function
    End Class

    Private Class MergeSelectedEventsCommandInner
        Inherits EditCommand
        Public Sub New(owner As UscData)
            MyBase.New(owner)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            Dim selectedEvents = _dataGrid.SelectedItems
            ' All returns True on an empty selection, so the count check below is what rejects
            ' zero items.
            If Not selectedEvents.All(Function(i) TypeOf i Is ValvobexLogDatabaseEventViewModel) Then
                Return False
            End If

            ' A merge needs at least two database events.
            If _dataGrid.SelectedItems.Count() < 2 Then
                Return False
            End If

            ' A selected group header would pull in a whole group, so any group row disables
            ' merging.
            Dim selectedAnyGroupRows = _dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow)().Any()
            If selectedAnyGroupRows Then
                Return False
            End If

            ' Row indices keep the selection's order, and the contiguity test relies on that
            ' order.
            Dim selectedRowIndices = _dataGrid.Selection.SelectedRows.Select(Function(r) r.Index)

            ' The predicate holds when the next index is exactly one more than the previous one.
            ' Splitting runs where it fails, 3,4,5 stays one group while 3,4,7 gives two, and two
            ' groups disable the merge.
            Dim selectedRowsGroupedWithLinq = selectedRowIndices _
                .GroupWhile(Function(i1, i2) i2 - i1 = 1)
            Dim selectedRowsAreContiguous = (selectedRowsGroupedWithLinq.Count() <= 1)

            If Not selectedRowsAreContiguous Then
                Return False
            End If

            Return True
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.MergeSelectedRows()
        End Function
    End Class

    Partial Private Class AutoSplitDayCommandInner
        Inherits EditCommand
        Public Sub New(owner As UscData)
            MyBase.New(owner)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then
                Return False
            End If

            ' Collects each distinct day across the selection. Repeated days are skipped, and rows
            ' whose day can't be resolved are ignored.
            Dim allDaysOfSelectedRows = New List(Of Date)
            For Each selectedRow In _dataGrid.Selection.SelectedRows
                Dim dayFromRow = GetDayFromDataGridRow(selectedRow)
                If dayFromRow.HasValue AndAlso
                   Not allDaysOfSelectedRows.Contains(dayFromRow.Value) Then
                    allDaysOfSelectedRows.Add(dayFromRow.Value)
                End If
            Next

            ' Auto-split works on a single day, so an empty selection or rows that span several
            ' days disable it.
            If allDaysOfSelectedRows.Count <> 1 Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Resolves a row to its day. A group row defers recursively to its first child, so nested
        ''' groups descend to their first leaf. An empty group, or a data item that isn't an event
        ''' view model, yields Nothing.
        ''' </summary>
        Private Function GetDayFromDataGridRow(row As C1.WPF.DataGrid.DataGridRow) As Date?
            If TypeOf row Is C1.WPF.DataGrid.DataGridGroupRow Then
                Dim groupRow = DirectCast(row, C1.WPF.DataGrid.DataGridGroupRow)

                If groupRow.Rows.Any() Then
                    Return GetDayFromDataGridRow(groupRow.Rows.First)
                Else
                    Return Nothing
                End If
            ElseIf TypeOf row.DataItem Is ValvobexLogEventViewModel Then
                Dim valvobexDatabaseEvent = DirectCast(row.DataItem, ValvobexLogEventViewModel)
                Return valvobexDatabaseEvent.Date
            Else
                Return Nothing
            End If
        End Function
    End Class

End Class
End Namespace
