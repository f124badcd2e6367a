' Confirm button closes the window and reports acceptance to the code that opened it.
Imports System.Windows

Namespace Config
Public Class WndNewProjectDataToKeep

    Private Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)

        ' The caller's ShowDialog returns True; this only works when the window was opened with
        ' ShowDialog.
        Me.DialogResult = True
        Me.Close()

    End Sub

End Class
End Namespace
