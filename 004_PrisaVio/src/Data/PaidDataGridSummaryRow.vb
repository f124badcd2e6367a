' Fills each cell of a grid summary row that shows an approved-hours total. Any column with
' aggregate functions attached gets a value from this row's own aggregate over the parent rows,
' formatted with the column's converter, on a tinted background. Otherwise the first displayed
' column gets a label. The tint comes from a resource looked up once and kept in a field. It turns
' dark red when the data context's machine weekly hours exceed the computed total by more than a
' configured threshold.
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
Public Class PaidDataGridSummaryRow
    Inherits DataGridSummaryRow

    Private _aggregateFunction As ApprovedEventLengthAggregate
    ''' <summary>
    ''' Cached brush built from the "PrimaryColor" resource; it stays Nothing, and the lookup is
    ''' retried on each bind, while that resource cannot be found.
    ''' </summary>
    Private _defaultBackgroundBrush As SolidColorBrush

    Public Sub New()
        _aggregateFunction = New ApprovedEventLengthAggregate()
    End Sub

    Protected Overrides Function HasCellPresenter(ByVal column As DataGridColumn) As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Runs once per column; the column's attached aggregate functions are only tested for Nothing,
    ''' and the value always comes from this row's own aggregate.
    ''' </summary>
    Protected Overrides Sub BindCellContent(cellContent As FrameworkElement, ByVal column As DataGridColumn)

        Dim cellPanel = CType(cellContent, StackPanel)

        cellPanel.VerticalAlignment = column.VerticalAlignment

        Dim aggregateFunctions = DataGridAggregate.GetAggregateFunctions(column)

        ' clear previous content
        cellPanel.Children.Clear()

        If aggregateFunctions IsNot Nothing Then

            If _defaultBackgroundBrush Is Nothing Then
                ' The resource must hold a Color, not a Brush, or the cast below throws.
                Dim lookup As Object = DataGrid.TryFindResource("PrimaryColor")
                If lookup IsNot Nothing Then
                    _defaultBackgroundBrush = New SolidColorBrush(CType(lookup, Color))
                End If
            End If

            ' Resetting the background on every bind clears a dark red left from an earlier result
            ' that passed the threshold.
            Presenter.Background = _defaultBackgroundBrush

            Dim valueTextBlock = New TextBlock()
            valueTextBlock.HorizontalAlignment = column.HorizontalAlignment
            valueTextBlock.ClipToBounds = False

            Dim result = _aggregateFunction.Compute(ParentCollection, column, True)
            ' A bound column's own binding converter wins so the total reads like the cells above
            ' it; every other case falls back to the numeric converter.
            Dim converter = If(TypeOf column Is DataGridBoundColumn AndAlso CType(column, DataGridBoundColumn).Binding.Converter IsNot Nothing, CType(column, DataGridBoundColumn).Binding.Converter, New DataGridNumericConverter())
            Dim format = If(TypeOf column Is DataGridBoundColumn, CType(column, DataGridBoundColumn).Format, Nothing)
            ' The invariant culture keeps the decimal separator independent of the user's locale.
            valueTextBlock.Text = CStr(converter.Convert(result, GetType(String), format, CultureInfo.InvariantCulture))

            If TypeOf DataGrid.DataContext Is DataViewModel Then
                Dim viewModel As DataViewModel = DirectCast(DataGrid.DataContext, DataViewModel)
                If viewModel.DbMachine IsNot Nothing Then
                    If viewModel.DbMachine.WeeklyHours.HasValue Then
                        ' Example: weekly hours 40, total 35.5 and threshold 4 give 4.5 > 4, so
                        ' the row turns dark red; a total of 37 gives 3 and keeps the default
                        ' tint.
                        If viewModel.DbMachine.WeeklyHours.Value - result > My.Settings.ExpectedVsApprovedWeeklyHoursThreshold Then
                            Presenter.Background = Brushes.DarkRed
                        End If
                    End If
                End If
            End If

            valueTextBlock.HorizontalAlignment = column.HorizontalAlignment

            cellPanel.Children.Add(valueTextBlock)

        ElseIf column.DisplayIndex = 0 Then

            ' if the name column show the "Total" label
            Dim totalTextBlock = New TextBlock()
            totalTextBlock.Text = My.Resources.Resources.TotalApproved
            totalTextBlock.HorizontalAlignment = column.HorizontalAlignment
            totalTextBlock.ClipToBounds = False
            cellPanel.Children.Add(totalTextBlock)

        End If

    End Sub

End Class
End Namespace
