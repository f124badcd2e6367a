' Exports the selected machine's week to an Excel workbook. It checks that a week and a machine
' are selected, proposes a file name, and asks for a destination through a save dialog. It then
' awaits Report.ReportManager.ExportToExcel, remembers the folder and opens the file. The owning
' window is disabled for the whole operation and re-enabled in the Finally block. Failures are
' routed by exception type either to an information box or to the unexpected-error window.
Imports Microsoft.Win32
Imports EvneTia
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Namespace Data.Commands
    Public Class ExportToExcelCommand
        Implements ICommand

        Private ReadOnly _dataViewModel As DataViewModel

        Public Sub New(dataViewModel As DataViewModel)
            _dataViewModel = dataViewModel
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        ''' <summary>
        ''' Async Sub, so the caller is not blocked. Exceptions raised in the Try body, including
        ''' those after the Await, are handled by the Catch blocks here rather than reaching the
        ''' caller.
        ''' </summary>
        Public Async Sub Execute(parameter As Object) Implements ICommand.Execute

            Try
                If _dataViewModel.WeekViewModel Is Nothing Then
                    Throw New ApplicationException(My.Resources.Resources.MustSelectWeekExport)
                End If

                If _dataViewModel.Machine Is Nothing Then
                    Throw New ApplicationException(My.Resources.Resources.MustSelectMachineExport)
                End If

                _dataViewModel.Window.IsEnabled = False

                ' The default name joins the week label and the machine name; for example, label
                ' W12 and machine P1 give W12_P1.xlsx.
                Dim OutputFileName = _dataViewModel.WeekViewModel.Label & "_" & _dataViewModel.Machine.Name & ".xlsx"

                If (Not String.IsNullOrEmpty(My.Settings.LastMachineExportPath)) AndAlso
                    System.IO.Directory.Exists(My.Settings.LastMachineExportPath) Then
                    ' Only the file name part of the returned path is kept, because the dialog's
                    ' FileName takes a name, not a folder.
                    OutputFileName = System.IO.Path.GetFileName(File.GetUniqueOutputPath(System.IO.Path.Combine(My.Settings.LastMachineExportPath, OutputFileName)))
                End If

                If My.Settings.UseCustomTemplate Then
                    ' The extension follows the custom template, so with a template ending in
                    ' .xlsm the name becomes W12_P1.xlsm.
                    OutputFileName = Path.ChangeExtension(OutputFileName, Path.GetExtension(My.Settings.CustomTemplatePath))
                End If

                Dim frm As New SaveFileDialog With {
                .FileName = OutputFileName,
                .Filter = My.Resources.Resources.ExcelFileFilter
                }
                If Not frm.ShowDialog(_dataViewModel.Window) Then
                    ' Exit Sub inside the Try still runs the Finally block, so the window is
                    ' re-enabled when the dialog is dismissed.
                    Exit Sub
                End If

                Await Report.ReportManager.ExportToExcel(New LogMachine() {_dataViewModel.Machine}.ToList, _dataViewModel.WeekViewModel.LogWeek, frm.FileName, _dataViewModel.Window)
                ' Saved only after the export completes, so a failed or cancelled export keeps the
                ' previous folder.
                My.Settings.LastMachineExportPath = Path.GetDirectoryName(frm.FileName)
                Process.Start(frm.FileName)
            Catch ex As OperationCanceledException
                ' A cancellation raised during the export is reported as information, not as an
                ' unexpected error.
                MessageBox.Show(_dataViewModel.Window, My.Resources.Resources.OperationCancelled, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As ApplicationException
                MessageBox.Show(_dataViewModel.Window, ex.Message, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, _dataViewModel.Window)
            Finally
                _dataViewModel.Window.IsEnabled = True
            End Try
        End Sub

    End Class
End Namespace
