' Runs the day view model's asynchronous statistics edit as a WPF command and shows any failure in
' dialogs owned by the data view model's window.
Imports System.Windows
Imports System.Windows.Input

Namespace Data.Day.Commands
    ''' <summary>
    ''' Edits a day's statistics. It is blocked once the week's approbation is Final.
    ''' </summary>
    Public Class EditStatisticsCommand : Implements ICommand
        Private ReadOnly _dayViewModel As DayViewModel

        Public Sub New(dayViewModel As DayViewModel)
            _dayViewModel = dayViewModel
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            If _dayViewModel.DataViewModel.WeekViewModel.DbWeekViewModel.Approbation = EvneTia.DbWeekApprobation.Final Then Return False
            Return True
        End Function

        Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Execute checks the rule again, so a direct call is also refused when CanExecute
            ' would return False.
            If Not CanExecute(parameter) Then Return
            ' A cancellation ends quietly. An ApplicationException shows its message in an
            ' information box titled like the window. Any other exception goes to the
            ' unexpected-exception window.
            Try
                Await _dayViewModel.EditStatistics
            Catch ex As OperationCanceledException
            Catch ex As ApplicationException
                MessageBox.Show(_dayViewModel.DataViewModel.Window, ex.Message, _dayViewModel.DataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, _dayViewModel.DataViewModel.Window)
            End Try
        End Sub
    End Class
End Namespace
