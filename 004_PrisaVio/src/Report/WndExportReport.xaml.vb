Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Win32
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.WPF

Namespace Report
    ''' <summary>
    ''' Exports a week of the checked machines to Excel, either as the week report or as raw data.
    ''' </summary>
    Public Class WndExportReport
        Inherits DialogWindow
        Implements INotifyPropertyChanged

        Private _machines As List(Of CheckedItem(Of LogMachine))
        Private _weeks As List(Of LogWeek)
        ''' <summary>
        ''' Every machine's stored dates, filled at load; it gives both the week list and the days
        ''' of a raw-data export.
        ''' </summary>
        Private _machineDates As Dictionary(Of LogMachine, List(Of Date))

        Public Property Machines As List(Of CheckedItem(Of LogMachine))
            Get
                Return _machines
            End Get
            Set(value As List(Of CheckedItem(Of LogMachine)))
                _machines = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Machines)))
            End Set
        End Property

        ''' <summary>
        ''' The weeks in which any machine has data, newest first.
        ''' </summary>
        Public Property Weeks As List(Of LogWeek)
            Get
                Return _weeks
            End Get
            Set(value As List(Of LogWeek))
                _weeks = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Weeks)))
            End Set
        End Property

        ''' <summary>
        ''' Bound from the view without notification; Export refuses to run while it is Nothing.
        ''' </summary>
        Public Property SelectedWeek As LogWeek

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Dates are queried one machine at a time, so loading takes longer as the project holds
        ''' more machines.
        ''' </summary>
        Private Async Sub WndExportReport_OnLoaded(sender As Object, e As RoutedEventArgs)
            Try
                _machineDates = New Dictionary(Of LogMachine, List(Of Date))
                For Each machine In (Await Database.QueryLogMachines()).OrderBy(Function(m) m.Name)
                    _machineDates(machine) = Await Database.QueryDates(machine)
                Next

                Machines = _machineDates.Keys.Select(Function(m) New CheckedItem(Of LogMachine)(m, False)).ToList()
                ' Each stored date is turned into its week using the first-day and week-number
                ' settings, Distinct keeps one entry per equal week, and the newest week comes
                ' first.
                Weeks = _machineDates.Values.SelectMany(Function(d) d) _
                                     .Select(Function(d) LogWeek.FromDate(d, My.Settings.FirstDayOfWeek, My.Settings.WeekNumberAjustment)) _
                                     .Distinct() _
                                     .OrderByDescending(Function(w) w.Start).ToList()
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Me)
            End Try
        End Sub

        Private Sub BtnReport_OnClick(sender As Object, e As RoutedEventArgs)
            Export(False)
        End Sub

        Private Sub BtnRawData_OnClick(sender As Object, e As RoutedEventArgs)
            Export(True)
        End Sub

        ''' <summary>
        ''' The raw data holds only the days each machine has in the week; the report holds the whole
        ''' week.
        ''' </summary>
        Private Async Sub Export(rawData As Boolean)
            Try
                Dim checkedMachines = Machines.Where(Function(m) m.IsChecked).Select(Function(m) m.Item).ToList()
                ' The ApplicationException thrown for a missing choice ends up as an information
                ' message in the handler below.
                If Not checkedMachines.Any() Then _
                    Throw New ApplicationException(My.Resources.MustSelectMachineExport)

                If SelectedWeek Is Nothing Then _
                    Throw New ApplicationException(My.Resources.MustSelectWeekExport)

                ' The file is named after the week's label, for example the label with .xlsx
                ' added.
                Dim outputFileName = SelectedWeek.Label & ".xlsx"
                ' A custom template sets the report's extension, as in the week's own export.
                If Not rawData AndAlso My.Settings.UseCustomTemplate Then _
                    outputFileName = IO.Path.ChangeExtension(outputFileName, IO.Path.GetExtension(My.Settings.CustomTemplatePath))

                Dim dlgSaveFile As New SaveFileDialog With {
                    .FileName = outputFileName,
                    .Filter = My.Resources.ExcelFileFilter
                }
                ' The last folder used is offered again, but only while it still exists.
                If IO.Directory.Exists(My.Settings.LastExportPath) Then _
                    dlgSaveFile.InitialDirectory = My.Settings.LastExportPath

                If Not dlgSaveFile.ShowDialog(Me) Then _
                    Return

                ' The window stays disabled until the export ends, so the buttons cannot start a
                ' second export.
                IsEnabled = False

                If rawData Then
                    ' Where is evaluated lazily, so the week is copied into a local first; the
                    ' filter then uses the week chosen here even if SelectedWeek changes before
                    ' the export reads it. A machine with two stored days in this week sends only
                    ' those two.
                    Dim week = SelectedWeek
                    Await ReportManager.ExportRawDataToExcel(checkedMachines.ToDictionary(Function(m) m, Function(m) _machineDates(m).Where(Function(d) week.Days.Contains(d))), dlgSaveFile.FileName)
                Else
                    ' The report takes the whole week for every checked machine, and it is also
                    ' given this window.
                    Await ReportManager.ExportToExcel(checkedMachines, SelectedWeek, dlgSaveFile.FileName, Me)
                End If

                ' Remembered for the next save dialog.
                My.Settings.LastExportPath = IO.Path.GetDirectoryName(dlgSaveFile.FileName)
                ' Opens the exported file in the program the system associates with its extension.
                Process.Start(dlgSaveFile.FileName)
            Catch ex As OperationCanceledException
                MessageBox.Show(Me, My.Resources.OperationCancelled, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As ApplicationException
                MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Me)
            Finally
                ' Re-enabled after success, failure or cancel alike.
                IsEnabled = True
            End Try
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
