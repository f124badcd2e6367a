' Dialog for the auto-split settings: OK writes the user control's five bound values back to their
' sources and closes with a True result, while Cancel only closes.
Imports System.Windows

Namespace Config
Public Class WndAutoSplitSettings

  Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)
    ' Each binding is pushed explicitly, so Cancel leaves the sources unchanged.
    uscAutoSplitSettings.GetBindingExpression(UscAutoSplitSettings.PauseDetectionTypeProperty).UpdateSource()
    uscAutoSplitSettings.GetBindingExpression(UscAutoSplitSettings.MaximumShakeProperty).UpdateSource()
    uscAutoSplitSettings.GetBindingExpression(UscAutoSplitSettings.MaximumSpeedProperty).UpdateSource()
    uscAutoSplitSettings.GetBindingExpression(UscAutoSplitSettings.PaidUnpaidDependingOnPausesDetectedProperty).UpdateSource()
    uscAutoSplitSettings.GetBindingExpression(UscAutoSplitSettings.MinimumIntervalProperty).UpdateSource()

    ' ShowDialog's caller receives True here, and False after Cancel.
    DialogResult = True
    Close()
  End Sub

  Private Sub BtnCancel_OnClick(sender As Object, e As RoutedEventArgs)
    Close()
  End Sub

End Class
End Namespace
