Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace WPF
    ''' <summary>
    ''' Brushes and styles shared by windows that take them with x:Static, from the system colours.
    ''' </summary>
    Public Class WpfStyles
        ''' <summary>
        ''' Each brush is read once, when the class is first used.
        ''' </summary>
        Public Shared ReadOnly Property WindowBackground As Brush = SystemColors.WindowBrush
        Public Shared ReadOnly Property WindowForegroundBrush As Brush = SystemColors.WindowTextBrush
        Public Shared ReadOnly Property SelectedCellBrush As Brush = SystemColors.HighlightBrush
        Public Shared ReadOnly Property DefaultButton As Style = CreateDefaultButton()

        ''' <summary>
        ''' The button style adds 10 units of horizontal padding and no vertical padding. Sealing it
        ''' makes the shared instance read-only for every window that uses it.
        ''' </summary>
        Private Shared Function CreateDefaultButton() As Style
            Dim style As New Style(GetType(Button))
            style.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(10, 0, 10, 0)))
            style.Seal()
            Return style
        End Function
    End Class
End Namespace
