' Fills each cell of a grid summary row that shows the overall hour total. Columns with aggregate
' functions attached show the element returned by this row's own total aggregate, and the first
' displayed column otherwise gets the "Total" label. Unlike the paid and unpaid rows, it does no
' formatting and applies no background of its own.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Summaries
Imports DataGridColumn = C1.WPF.DataGrid.DataGridColumn

Namespace Data
Public Class TotalDataGridSummaryRow
    Inherits DataGridSummaryRow

    Private _aggregateFunction As TotalEventLengthAggregate

    Public Sub New()

        _aggregateFunction = New TotalEventLengthAggregate()

    End Sub

    ''' <summary>
    ''' Returning True gives every column a cell, so columns without aggregates get an empty one.
    ''' </summary>
    Protected Overrides Function HasCellPresenter(ByVal column As DataGridColumn) As Boolean
        Return True
    End Function

    Protected Overrides Sub BindCellContent(cellContent As FrameworkElement, ByVal column As DataGridColumn)
        Dim cellPanel = CType(cellContent, StackPanel)

        cellPanel.VerticalAlignment = column.VerticalAlignment

        Dim aggregateFunctions = DataGridAggregate.GetAggregateFunctions(column)

        ' clear previous content
        cellPanel.Children.Clear()

        If aggregateFunctions IsNot Nothing Then

            ' get the result of the aggregate function

            Dim contentPresenter = _aggregateFunction.GetResult(ParentCollection, column, True)

            ' GetResult returns a ready element, so only its alignment is adjusted before it is
            ' added.
            contentPresenter.HorizontalAlignment = column.HorizontalAlignment

            cellPanel.Children.Add(contentPresenter)

        ElseIf column.DisplayIndex = 0 Then
            ' if the name column show the "Total" label
            Dim totalTextBlock = New TextBlock()
            totalTextBlock.Text = My.Resources.Resources.Total
            totalTextBlock.HorizontalAlignment = column.HorizontalAlignment
            totalTextBlock.ClipToBounds = False
            cellPanel.Children.Add(totalTextBlock)
        End If

    End Sub

End Class
End Namespace
