Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Win32
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Data
Imports PrisaVio.WPF

''' <summary>
''' Exports the located log lines of the checked machines between two days, with the events that
''' cover them, as a shapefile (.shp) or a waypoint file (.geogsf).
''' </summary>
Public Class WndExportPoints
    Inherits DialogWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The list is replaced once the machines load, after the window is bound, so the setter raises
    ''' PropertyChanged to refresh the bindings.
    ''' </summary>
    Private _machines As List(Of CheckedItem(Of LogMachine))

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
    ''' Both days are included.
    ''' </summary>
    Public Property StartDate As Date? = Date.Today
    ''' <summary>
    ''' Nullable because the date pickers can be cleared.
    ''' </summary>
    Public Property EndDate As Date? = Date.Today

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Async Sub WndExportPoints_OnLoaded(sender As Object, e As RoutedEventArgs)
        Try
            ' Every machine starts unchecked and is sorted by name. The query runs after the
            ' window is shown.
            Machines = (Await Database.QueryLogMachines()).OrderBy(Function(m) m.Name).Select(Function(m) New CheckedItem(Of LogMachine)(m, False)).ToList()
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    Private Async Sub BtnExport_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim checkedMachines = Machines.Where(Function(m) m.IsChecked).Select(Function(m) m.Item).ToList()
            If Not checkedMachines.Any() Then _
                Throw New ApplicationException(My.Resources.MustSelectMachineExport)

            ' A cleared picker counts as today.
            Dim firstDay = If(StartDate, Date.Today)
            Dim lastDay = If(EndDate, Date.Today)

            ' The .shp filter is listed first. The default file name is the first and last day as
            ' yyyy-MM-dd, joined by an underscore.
            Dim dlgSaveFile As New SaveFileDialog With {
                .Filter = My.Resources.FichierShapefileShpShp & "|" & My.Resources.FichierGeoVALVOBEXGeogsf,
                .FileName = firstDay.ToString("yyyy-MM-dd") & "_" & lastDay.ToString("yyyy-MM-dd")
            }
            If IO.Directory.Exists(My.Settings.LastExportPathPoints) Then _
                dlgSaveFile.InitialDirectory = My.Settings.LastExportPathPoints

            If Not dlgSaveFile.ShowDialog(Me) Then _
                Return

            ' The window stays disabled for the rest of the export. Finally re-enables it on every
            ' path: success, cancel, message or error.
            IsEnabled = False

            ' Counting first stops an empty range before any file is written. The count is also
            ' handed to the chosen exporter.
            Dim countTask As New GetGsflogLineCountTask(checkedMachines, firstDay, lastDay, Me)
            Await countTask.Execute()
            If countTask.ResultCount = 0 Then _
                Throw New ApplicationException(My.Resources.NoDataToExport)

            ' Both exporters need every machine in both dictionaries, lines and events in time order.
            Dim linesByMachine = checkedMachines.ToDictionary(Function(m) m, Function(m) Database.QueryValvobexLogLinesWithGeometry(m, firstDay, lastDay))
            ' Events are queried once per day, both ends included. For example, a last day two
            ' days after the first gives TotalDays 2, so Range(0, 3) covers three days. SelectMany
            ' is deferred, so these queries run when the exporter reads them.
            Dim eventsByMachine = checkedMachines.ToDictionary(Function(m) m, Function(m) Enumerable.Range(0, CInt((lastDay - firstDay).TotalDays) + 1) _
                                                                                          .SelectMany(Function(i) Database.QueryValvobexLogEvents(m, firstDay.AddDays(i))))

            ' The extension is lower-cased first. Any extension other than .shp, including the
            ' .geogsf filter's, goes to the waypoint exporter.
            If IO.Path.GetExtension(dlgSaveFile.FileName).ToLower = ".shp" Then
                Await New ExportValvobexLogLinesToShapefile(linesByMachine, countTask.ResultCount, eventsByMachine, dlgSaveFile.FileName, Me).Execute()
            Else
                Await New ExportValvobexLogLinesToGeoValvobexTask(linesByMachine, countTask.ResultCount, eventsByMachine, dlgSaveFile.FileName, Me).Execute()
            End If

            ' The folder is remembered only after a successful export.
            My.Settings.LastExportPathPoints = IO.Path.GetDirectoryName(dlgSaveFile.FileName)
            MessageBox.Show(Me, My.Resources.OperationCompleted, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As OperationCanceledException
            ' A cancelled export shows a message; it is not treated as an error.
            MessageBox.Show(Me, My.Resources.OperationCancelled, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            IsEnabled = True
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
