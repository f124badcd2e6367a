' Approves the current week. It validates the events, shows WndSetWeekVerification for the week's
' DbWeekViewModel, and, if that dialog is confirmed, triggers the portal export command. Errors
' are split by exception type between an information box and the unexpected-error window.
Imports EvneTia
Imports System.Windows
Imports System.Windows.Input

Namespace Data.Commands
    Public Class SetWeekApprobationCommand
        Implements ICommand

        Private ReadOnly _dataViewModel As DataViewModel

        Public Sub New(dataViewModel As DataViewModel)
            _dataViewModel = dataViewModel
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Execute re-checks CanExecute itself, so a direct call on a locked Final week does
            ' nothing.
            If CanExecute(parameter) Then
                Try
                    ' Verify events
                    _dataViewModel.ValidateEvents()
                    ' Verifies pre-existing approbation
                    Dim wndSetWeekVerification As New WndSetWeekVerification(_dataViewModel.WeekViewModel.DbWeekViewModel) With {.Owner = _dataViewModel.Window}
                    ' ShowDialog must return True and the portal account must not be the excluded
                    ' one. The comparison is in lower case, matching the check in the export
                    ' command.
                    If wndSetWeekVerification.ShowDialog AndAlso My.Settings.PortailVALVOBEXUsername.ToLower <> "admin@portal.example" Then
                        If _dataViewModel.ExportToPortailVALVOBEXCommand.CanExecute(Nothing) Then
                            ' The export command's Execute is an Async Sub with its own error
                            ' handling, so it returns at its first Await. Its failures are
                            ' reported by that command, not by the Catch blocks here.
                            _dataViewModel.ExportToPortailVALVOBEXCommand.Execute(Nothing)
                        End If
                    End If
                Catch cancelEx As OperationCanceledException
                    MessageBox.Show(_dataViewModel.Window, My.Resources.Resources.OperationCancelled, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As ApplicationException
                    MessageBox.Show(_dataViewModel.Window, ex.Message, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As Exception
                    WndUnexpectedException.Show(ex, _dataViewModel.Window)
                End Try
            End If
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' A week at DbWeekApprobation.Final is locked unless the IsMaxApprobationUnlocked
            ' setting is on.
            Return _dataViewModel IsNot Nothing AndAlso
            _dataViewModel.WeekViewModel.DbWeekViewModel IsNot Nothing AndAlso
           (_dataViewModel.WeekViewModel.DbWeekViewModel.Approbation <> DbWeekApprobation.Final OrElse My.Settings.IsMaxApprobationUnlocked)
        End Function
    End Class
End Namespace
