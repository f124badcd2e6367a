' Sends the current week's events for the selected machine to the VALVOBEX portal. The constructor
' hooks the week's DbWeekViewModel so that changes to its Approbation re-query CanExecute, which
' defers to DataViewModel.CanExportToPortailVALVOBEX. Execute rejects one specific account name
' and builds the week's time window. It then collects events and time adjustments from
' ValvobexLogEventsView and awaits two PortailVALVOBEXManager calls in order before confirming
' success.
Imports System.Windows
Imports System.Windows.Input

Namespace Data.Commands
    Public Class ExportToPortailVALVOBEXCommand
        Implements ICommand

        Private ReadOnly _dataViewModel As DataViewModel

        Public Sub New(dataViewModel As DataViewModel)
            _dataViewModel = dataViewModel
            ' Subscribes to the DbWeekViewModel present at construction, so WeekViewModel and its
            ' DbWeekViewModel must already be set. An instance assigned later is not observed by
            ' this handler.
            AddHandler _dataViewModel.WeekViewModel.DbWeekViewModel.PropertyChanged,
                AddressOf OnDbWeekViewModel_PropertyChanged
        End Sub

        ' Deals with the case where CanExecute becomes false once saved the approbation
        Private Sub OnDbWeekViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = NameOf(EvneTia.DbWeekViewModel.Approbation) Then
                RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return _dataViewModel.CanExportToPortailVALVOBEX
        End Function

        Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
            Try
                ' The stored user name is lowered before comparing, so the account check ignores
                ' its casing.
                If My.Settings.PortailVALVOBEXUsername.ToLower = "admin@portal.example" Then
                    Throw New ApplicationException("Impossible d'exporter les données vers le portail en utilisant le compte admin@portal.example")
                End If

                Dim pStart As Date = _dataViewModel.WeekViewModel.Days.First
                ' The window ends one second before midnight after the last day; for example, days
                ' from Monday to Sunday at midnight give Sunday 23:59:59.
                Dim pEnd As Date = _dataViewModel.WeekViewModel.Days.Last.AddDays(1).AddSeconds(-1)
                Dim tz = Await EvneTia.SQLite.Database.GetTimeZoneAsync()

                ' Gathers approved events into a list
                Dim logEvents = _dataViewModel.ValvobexLogEventsView.
                    OfType(Of ValvobexLogDatabaseEventViewModel).
                    Where(Function(e) e.Approbation <> ValvobexLogEventViewModel.ApprobationValues.Excluded).
                    Select(Function(e) e.ValvobexLogEvent).
                    ToList

                ' Every time adjustment row is sent with no approbation filter, whereas the
                ' database events above pass whenever their approbation is anything other than
                ' Excluded.
                Dim adjustments = _dataViewModel.ValvobexLogEventsView.
                    OfType(Of ValvobexLogTimeAdjustmentEventViewModel).
                    Select(Function(e) e.ValvobexLogEventAdjustment).
                    ToList

                ' Work event settings are set before the export call, and each call is awaited, so
                ' the export starts only after the settings call completes.
                Await PortailVALVOBEXManager.SetWorkEventSettings(False)
                Await PortailVALVOBEXManager.ExportValvobexLogEvents(logEvents, adjustments, _dataViewModel.WeekViewModel.DbWeekViewModel.DbWeek, _dataViewModel.DbMachine, pStart, pEnd, tz, False)

                ' Reached only if both awaited calls complete without throwing.
                MessageBox.Show(_dataViewModel.Window, My.Resources.Resources.EventHasBeenInsertedIntoCloud, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As ApplicationException
                MessageBox.Show(_dataViewModel.Window, ex.Message, _dataViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, _dataViewModel.Window)
            End Try
        End Sub
    End Class
End Namespace
