' Code-behind of a waypoint control: the constructor sets the border colour, the time as 24-hour
' HH:mm (for example 14:05) and a label; a single click shows its popup, and ClosePopup hides it.
Imports System.Windows.Controls

Namespace Data.Day.Map
Public Class UscWaypoint

    Public Sub New(ByVal color As System.Windows.Media.Color, ByVal timeStamp As Date, ByVal label As String)
        Me.InitializeComponent()
        border.Background = New Windows.Media.SolidColorBrush(color)
        lblTimeStamp.Content = timeStamp.ToString("HH:mm")
        lblLabel.Text = label
    End Sub

    Private Sub Border_OnMouseUp(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        If e.ClickCount = 1 Then
            popup.Visibility = Windows.Visibility.Visible
            ' Stops the click from also reaching parent elements.
            e.Handled = True
        End If
    End Sub

    Public Sub ClosePopup()
        popup.Visibility = Windows.Visibility.Collapsed
    End Sub

End Class
End Namespace
