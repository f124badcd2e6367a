' Adds a summary row to a C1 data grid that shows a machine's expected weekly hours when the
' grid's DataContext is a DataViewModel whose DbMachine has WeeklyHours. GetDataItem, run by the
' base row, sets the row's Visibility. BindCellContent then fills each cell: columns with
' aggregate functions get the hours text, and otherwise the first displayed column gets the
' TotalExpected label. Both methods read the same view model from the grid's DataContext.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries
Imports PrisaVio.Converters

Namespace Data

    Public Class ExpectedDataGridSummaryRow
        Inherits DataGridSummaryRow

        ''' <summary>
        ''' One converter instance is reused for every cell this row binds.
        ''' </summary>
        Private _converter As DecimalHoursToStringConverter = New DecimalHoursToStringConverter()

        Protected Overrides Function GetDataItem() As Object
            ' With any other DataContext the row keeps its current Visibility and only defers to
            ' the base item.
            If Not TypeOf DataGrid.DataContext Is DataViewModel Then Return MyBase.GetDataItem()

            Dim viewModel As DataViewModel = DirectCast(DataGrid.DataContext, DataViewModel)

            If viewModel?.DbMachine IsNot Nothing Then
                If viewModel.DbMachine.WeeklyHours.HasValue Then
                    Visibility = Visibility.Visible
                Else
                    Visibility = Visibility.Collapsed
                End If
            Else
                Visibility = Visibility.Collapsed
            End If

            Return MyBase.GetDataItem()

        End Function

        ''' <summary>
        ''' Returning True gives every column a cell presenter, so BindCellContent runs for each
        ''' column, not only the aggregated ones.
        ''' </summary>
        Protected Overrides Function HasCellPresenter(column As C1.WPF.DataGrid.DataGridColumn) As Boolean
            Return True
        End Function

        Protected Overrides Sub BindCellContent(cellContent As FrameworkElement, column As C1.WPF.DataGrid.DataGridColumn)

            ' The presenter content is expected to be a StackPanel, and the Clear below drops text
            ' from an earlier binding so a rebound cell does not show two TextBlocks.
            Dim cell = DirectCast(cellContent, StackPanel)
            cell.VerticalAlignment = column.VerticalAlignment
            Dim functions As DataGridAggregatesCollection = DataGridAggregate.GetAggregateFunctions(column)
            cell.Children.Clear()

            ' A first column that also has aggregate functions takes this branch and shows the
            ' hours, not the label; a column with aggregates but no WeeklyHours gets an empty
            ' TextBlock.
            If functions IsNot Nothing Then
                Dim textBlock As TextBlock = New TextBlock()
                If TypeOf DataGrid.DataContext Is DataViewModel Then
                    Dim viewModel = DirectCast(DataGrid.DataContext, DataViewModel)
                    If viewModel?.DbMachine IsNot Nothing Then
                        If viewModel.DbMachine.WeeklyHours.HasValue Then
                            textBlock.Text = CStr(_converter.Convert(viewModel.DbMachine.WeeklyHours.Value, GetType(String), Nothing, CultureInfo.InvariantCulture))
                        End If
                    End If
                End If
                textBlock.HorizontalAlignment = column.HorizontalAlignment
                cell.Children.Add(textBlock)
            ElseIf column.DisplayIndex = 0 Then
                Dim textBlock = New TextBlock()
                textBlock.Text = My.Resources.TotalExpected
                textBlock.HorizontalAlignment = column.HorizontalAlignment
                textBlock.ClipToBounds = False
                cell.Children.Add(textBlock)
            End If

        End Sub

    End Class

End Namespace
