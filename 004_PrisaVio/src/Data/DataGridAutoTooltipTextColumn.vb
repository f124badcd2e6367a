Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Data
''' <summary>
''' A column for a datagrid that automatically adds a tooltip for string content that is too long and displays an ellipsis.
''' https://c1.grapecity.com/blogs/tail/2010/09/15/datagridtextcolumn-with-auto-tooltip-for-larger-texts/
''' </summary>
Public Class DataGridAutoTooltipTextColumn
    Inherits C1.WPF.DataGrid.DataGridTextColumn

    Public Sub New()

    End Sub

    Public Overrides Sub BindCellContent(cellContent As FrameworkElement, row As C1.WPF.DataGrid.DataGridRow)

        ' The default cell content is a TextBlock.  This cell content has been created in the CreateCellContent method below.
        Dim textBlock As TextBlock = DirectCast(cellContent, TextBlock)
        ' Long text is cut with an ellipsis, and the tooltip built below shows the full text.
        textBlock.TextTrimming = TextTrimming.CharacterEllipsis

        'this textblock and its binding is only created for tooltip
        Dim toolTipTextBlock As New TextBlock()
        toolTipTextBlock.TextWrapping = TextWrapping.Wrap

        'we create new Binding object with the same option as the binding of Content control
        Dim b As Binding = CopyBinding(Binding, Nothing)
        ' A row without a data item binds to an empty string instead of Nothing.
        b.Source = If(row.DataItem, "")
        ' OneWay, because the cell and the tooltip only display the value.
        b.Mode = BindingMode.OneWay

        'Ask the textblock to populate text from the dataitem
        If b IsNot Nothing Then
            textBlock.SetBinding(TextBlock.TextProperty, b)
            toolTipTextBlock.SetBinding(TextBlock.TextProperty, b)
        End If

        Dim toolTipStackPanel As New StackPanel()
        toolTipStackPanel.Children.Add(toolTipTextBlock)
        ' Tooltip text wraps at 500 units instead of growing as wide as the string.
        toolTipStackPanel.MaxWidth = 500

        'finally assign, textBlock now wraps and shows the entire text from the datasource
        textBlock.ToolTip = toolTipStackPanel

    End Sub

    Public Overrides Function CreateCellContent(row As C1.WPF.DataGrid.DataGridRow) As FrameworkElement

        ' BindCellContent casts the content to TextBlock, so this must keep returning a TextBlock.
        Return New TextBlock()

    End Function

    Public Overrides Function GetCellContentRecyclingKey(row As C1.WPF.DataGrid.DataGridRow) As Object

        ' Recycled cells share one key, so a reused cell is always a TextBlock as the cast
        ' requires.
        Return GetType(TextBlock)

    End Function

End Class
End Namespace
