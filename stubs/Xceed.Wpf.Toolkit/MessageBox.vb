' Stand-in for Xceed.Wpf.Toolkit.MessageBox (Xceed.Wpf.Toolkit.dll), the toolkit's styled message box. The stand-in shows
' WPF's own message box.

Namespace Xceed.Wpf.Toolkit

    Public NotInheritable Class MessageBox

        Public Shared Function Show(owner As Window, messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
            Return System.Windows.MessageBox.Show(owner, messageBoxText, caption, button, icon)
        End Function

    End Class

End Namespace
