Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace WPF
    ''' <summary>
    ''' Attached text box helpers: with AutoWatermark, Watermark is shown greyed while the box is
    ''' empty; with ClearTextButton, Escape clears the text.
    ''' </summary>
    Public Class TextboxHelper
        ''' <summary>
        ''' AutoWatermark and Watermark share OnWatermarkChanged, so a change to either one
        ''' re-evaluates the background. The watermark shows only when AutoWatermark is True and
        ''' Watermark is not empty.
        ''' </summary>
        Public Shared ReadOnly AutoWatermarkProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("AutoWatermark", GetType(Boolean), GetType(TextboxHelper), New PropertyMetadata(False, AddressOf OnWatermarkChanged))
        Public Shared ReadOnly WatermarkProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Watermark", GetType(String), GetType(TextboxHelper), New PropertyMetadata(Nothing, AddressOf OnWatermarkChanged))
        ''' <summary>
        ''' No button is added to the box; setting this to True only makes Escape clear the text.
        ''' </summary>
        Public Shared ReadOnly ClearTextButtonProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ClearTextButton", GetType(Boolean), GetType(TextboxHelper), New PropertyMetadata(False, AddressOf OnClearTextButtonChanged))

        Public Shared Function GetAutoWatermark(box As TextBox) As Boolean
            Return CBool(box.GetValue(AutoWatermarkProperty))
        End Function
        Public Shared Sub SetAutoWatermark(box As TextBox, value As Boolean)
            box.SetValue(AutoWatermarkProperty, value)
        End Sub
        Public Shared Function GetWatermark(box As TextBox) As String
            Return CStr(box.GetValue(WatermarkProperty))
        End Function
        Public Shared Sub SetWatermark(box As TextBox, value As String)
            box.SetValue(WatermarkProperty, value)
        End Sub
        Public Shared Function GetClearTextButton(box As TextBox) As Boolean
            Return CBool(box.GetValue(ClearTextButtonProperty))
        End Function
        Public Shared Sub SetClearTextButton(box As TextBox, value As Boolean)
            box.SetValue(ClearTextButtonProperty, value)
        End Sub

        Private Shared Sub OnWatermarkChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = CType(d, TextBox)
            ' Removing before adding keeps at most one TextChanged handler per box, however often
            ' either property changes. The handler stays attached when AutoWatermark turns False;
            ' ShowWatermark then clears the background.
            RemoveHandler box.TextChanged, AddressOf ShowWatermark
            AddHandler box.TextChanged, AddressOf ShowWatermark
            ' Called directly so the new value takes effect at once, without waiting for the text
            ' to change; e is Nothing here, and ShowWatermark never reads it.
            ShowWatermark(box, Nothing)
        End Sub

        ''' <summary>
        ''' The watermark is a text brush painted as the background, left aligned like the text.
        ''' </summary>
        Private Shared Sub ShowWatermark(sender As Object, e As TextChangedEventArgs)
            Dim box = CType(sender, TextBox)
            If GetAutoWatermark(box) AndAlso Not String.IsNullOrEmpty(GetWatermark(box)) AndAlso String.IsNullOrEmpty(box.Text) Then
                ' Stretch.None keeps the grey text at its natural size instead of scaling it to
                ' fill the box.
                box.Background = New VisualBrush(New TextBlock With {.Text = GetWatermark(box), .Foreground = Brushes.Gray}) With {
                    .Stretch = Stretch.None, .AlignmentX = AlignmentX.Left}
            Else
                ' ClearValue drops the local brush, so the background comes back from the style or
                ' theme. Any Background set locally on the box is dropped with it.
                box.ClearValue(Control.BackgroundProperty)
            End If
        End Sub

        Private Shared Sub OnClearTextButtonChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = CType(d, TextBox)
            ' Same remove-then-add pattern; a change to False only removes the handler.
            RemoveHandler box.PreviewKeyDown, AddressOf ClearOnEscape
            If CBool(e.NewValue) Then AddHandler box.PreviewKeyDown, AddressOf ClearOnEscape
        End Sub

        Private Shared Sub ClearOnEscape(sender As Object, e As KeyEventArgs)
            ' Clear raises TextChanged, so a watermarked box shows its watermark again. The key is
            ' not marked handled, so Escape still routes on.
            If e.Key = Key.Escape Then CType(sender, TextBox).Clear()
        End Sub
    End Class
End Namespace
