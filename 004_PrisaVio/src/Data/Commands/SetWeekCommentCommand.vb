' Opens a modal dialog to edit the comment of the week shown by a DataViewModel. It refuses when
' there is no week record, or when the week has Final approval and the IsMaxApprobationUnlocked
' setting is off.
Imports System.Windows
Imports System.Windows.Input

Namespace Data.Commands
    Public Class SetWeekCommentCommand
        Implements ICommand

        Private ReadOnly _dataViewModel As DataViewModel

        Sub New(dataViewModel As DataViewModel)
            _dataViewModel = dataViewModel
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Execute checks CanExecute itself, because CanExecuteChanged is never raised and a
            ' bound control can stay enabled after the state changes.
            If Not CanExecute(parameter) Then Exit Sub
            Try
                ' The dialog receives the week's DbWeekViewModel, and ShowDialog blocks until it
                ' closes.
                Dim commentWindow As New WndSetWeekComment(_dataViewModel.WeekViewModel.DbWeekViewModel)
                ' Setting Owner keeps the dialog above the main window.
                commentWindow.Owner = _dataViewModel.Window
                commentWindow.ShowDialog()
            Catch ex As ApplicationException
                ' ApplicationException messages are shown as plain information, and any other
                ' exception goes to the unexpected-error window.
                MessageBox.Show(_dataViewModel.Window, ex.Message, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, _dataViewModel.Window)
            End Try
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' Returns False when the view model or the week record is missing, or when the week is
            ' Final and IsMaxApprobationUnlocked is off; a Final week stays editable when that
            ' setting is on.
            If _dataViewModel Is Nothing OrElse _dataViewModel.WeekViewModel.DbWeekViewModel Is Nothing OrElse (_dataViewModel.WeekViewModel.DbWeekViewModel.Approbation = EvneTia.DbWeekApprobation.Final AndAlso Not My.Settings.IsMaxApprobationUnlocked) Then Return False
            Return True
        End Function
    End Class
End Namespace
