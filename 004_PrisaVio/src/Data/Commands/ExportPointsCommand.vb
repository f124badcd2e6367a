' Exports one machine's logged points for the displayed week to a file the user picks, written as
' a shapefile or a .geogsf file depending on the extension. Execute shows a save dialog, deletes
' any existing file, counts and loads the geometry lines from the week's first day to its last,
' and gathers each day's events. It then hands both to the matching export task, keyed by machine.
' The window is disabled and the wait cursor shown for the whole run, and the Finally block
' restores both.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Win32
Imports EvneTia
Imports EvneTia.SQLite

Namespace Data.Commands
    Public Class ExportPointsCommand
        Implements ICommand

        ''' <summary>
        ''' The shared view model supplies the machine, the week and the owner window.
        ''' </summary>
        Private ReadOnly _dataViewModel As DataViewModel

        Sub New(dataViewModel As DataViewModel)
            _dataViewModel = dataViewModel
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        ''' <summary>
        ''' Always returns True, and CanExecuteChanged is never raised.
        ''' </summary>
        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        ''' <summary>
        ''' Every exception is caught inside, because an Async Sub gives the caller no task through
        ''' which to observe a failure.
        ''' </summary>
        Public Async Sub Execute(parameter As Object) Implements ICommand.Execute

            Try

                Dim dlg = New SaveFileDialog()
                dlg.Filter = My.Resources.FichierShapefileShpShp + "|" + My.Resources.FichierGeoVALVOBEXGeogsf
                ' The default name joins the first day of LogWeek, in yyyy-MM-dd form, with the
                ' machine name.
                dlg.FileName = _dataViewModel.WeekViewModel.LogWeek.Days.First().ToString("yyyy-MM-dd") + "_" + _dataViewModel.Machine.Name
                Dim res = dlg.ShowDialog(_dataViewModel.Window)
                ' Cancelling ends here, before anything is disabled, and returning inside Try
                ' still runs Finally, which only re-enables the window and clears the cursor.
                If res <> True Then Return

                _dataViewModel.Window.IsEnabled = False
                Mouse.OverrideCursor = Cursors.Wait

                ' The save dialog asks before overwriting, so deleting here means the export
                ' writes a fresh file, and a file that cannot be deleted becomes an
                ' ApplicationException shown as a plain message.
                If IO.File.Exists(dlg.FileName) Then
                    Try
                        IO.File.Delete(dlg.FileName)
                    Catch ex As Exception
                        Throw New ApplicationException(My.Resources.UnableToOverwriteTheExistingFile)
                    End Try
                End If

                ' Counting first lets an empty week stop before loading, and the count is passed
                ' on to the exporter; the date range comes from WeekViewModel.Days, while the file
                ' name used WeekViewModel.LogWeek.Days.
                Dim linesCount As Integer = Database.QueryValvobexLogLineWithGeometryCount(_dataViewModel.Machine, _dataViewModel.WeekViewModel.Days.First(), _dataViewModel.WeekViewModel.Days.Last())
                If linesCount = 0 Then
                    ' This is a plain Exception, not an ApplicationException, so its message goes
                    ' to the unexpected-error window.
                    Throw New Exception(My.Resources.NoDataToExport)
                End If
                Dim lines As IEnumerable(Of ValvobexLogLine) = Database.QueryValvobexLogLinesWithGeometry(_dataViewModel.Machine, _dataViewModel.WeekViewModel.Days.First(), _dataViewModel.WeekViewModel.Days.Last())
                Dim events As New List(Of ValvobexLogEvent)
                ' Events are queried day by day for every day of the week and collected into one
                ' list.
                For Each day As Date In _dataViewModel.WeekViewModel.Days
                    Dim dayEvents = Database.QueryValvobexLogEvents(_dataViewModel.Machine, day).ToList()
                    events.AddRange(dayEvents)
                Next

                ' The exporters take dictionaries keyed by machine, and this command fills each
                ' with a single entry.
                Dim logLinesPerMachine = New Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogLine))
                logLinesPerMachine(_dataViewModel.Machine) = lines
                Dim logEventsPerMachine = New Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogEvent))
                logEventsPerMachine(_dataViewModel.Machine) = events

                ' The extension is compared in lower case, so ".SHP" also matches, and any other
                ' extension throws NotSupportedException.
                If Path.GetExtension(dlg.FileName).ToLower = ".shp" Then
                    Await New ExportValvobexLogLinesToShapefile(logLinesPerMachine, linesCount, logEventsPerMachine, dlg.FileName, _dataViewModel.Window).Execute()
                ElseIf Path.GetExtension(dlg.FileName).ToLower = ".geogsf" Then
                    Await New ExportValvobexLogLinesToGeoValvobexTask(logLinesPerMachine, linesCount, logEventsPerMachine, dlg.FileName, _dataViewModel.Window).Execute()
                Else
                    Throw New NotSupportedException()
                End If

                ' Reached only when the export task finished without throwing.
                MessageBox.Show(_dataViewModel.Window, My.Resources.OperationCompleted, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)

            Catch ex As ApplicationException
                ' An ApplicationException carries a message meant for the user, so it is shown as
                ' information, not as an error.
                MessageBox.Show(_dataViewModel.Window, ex.Message, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, _dataViewModel.Window)
            Finally
                ' Runs after success, cancel or failure alike, so the window does not stay
                ' disabled.
                _dataViewModel.Window.IsEnabled = True
                Mouse.OverrideCursor = Nothing
            End Try

        End Sub
    End Class
End Namespace
