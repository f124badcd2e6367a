' Extends TextBlock so that long text is cut with an ellipsis, while a tooltip shows the full text
' wrapped at a width of 500. The tooltip content is rebuilt on initialization and again on every
' data context change. OnToolTipOpening suppresses the tooltip whenever the text fits.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace WPF
	Public Class AutoTooltipTextBlock
		Inherits TextBlock

		Private Sub AutoTooltipTextBlock_DataContextChanged() Handles Me.DataContextChanged
			Dim contentBlock As New TextBlock()
			contentBlock.TextWrapping = Windows.TextWrapping.Wrap

			Dim tooltipBinding As BindingExpression

			' Uses the ToolTip binding if there is one, otherwise the Text binding. After the
			' first run ToolTip holds a local StackPanel, which replaces any ToolTip binding, so
			' later runs fall back to the Text binding.
			tooltipBinding = GetBindingExpression(ToolTipProperty)
			If tooltipBinding Is Nothing Then
				tooltipBinding = GetBindingExpression(TextProperty)
			End If

			If tooltipBinding IsNot Nothing Then
				contentBlock.SetBinding(TextProperty, tooltipBinding.ParentBinding)
			End If

			Dim stackPanel As New StackPanel
			stackPanel.Children.Add(contentBlock)
			stackPanel.MaxWidth = 500 '- to match maximum width of the tooltip (from wpf)
			ToolTip = stackPanel

			TextTrimming = TextTrimming.CharacterEllipsis

		End Sub

		Protected Overrides Sub OnInitialized(e As EventArgs)
			Dim contentBlock As New TextBlock()
			contentBlock.TextWrapping = Windows.TextWrapping.Wrap

			Dim tooltipBinding As BindingExpression

			tooltipBinding = GetBindingExpression(ToolTipProperty)
			If tooltipBinding Is Nothing Then
				tooltipBinding = GetBindingExpression(TextProperty)
			End If

			If tooltipBinding IsNot Nothing Then
				contentBlock.SetBinding(TextProperty, tooltipBinding.ParentBinding)
			End If

			Dim stackPanel As New StackPanel
			stackPanel.Children.Add(contentBlock)
			stackPanel.MaxWidth = 500 '- to match maximum width of the tooltip (from wpf)
			ToolTip = stackPanel

			TextTrimming = TextTrimming.CharacterEllipsis

			MyBase.OnInitialized(e)
		End Sub

		Protected Overrides Sub OnToolTipOpening(e As ToolTipEventArgs)
			If Me.TextTrimming <> TextTrimming.None Then
				' Marking the event handled cancels the tooltip, so it opens only when the text is
				' cut. With no trimming set, it always opens.
				e.Handled = Not IsTextTrimmed()
			End If
		End Sub

		Private Function IsTextTrimmed() As Boolean
			' Measuring with unbounded space makes DesiredSize the untrimmed text width; for
			' example, 320 against an ActualWidth of 200 counts as trimmed.
			Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
			Return ActualWidth < DesiredSize.Width
		End Function

	End Class
End Namespace
