Imports System.Windows
Imports Microsoft.Win32
Imports EvneTia.SQLite

Namespace Import
    ''' <summary>
    ''' Lists the log and waypoint files chosen on disk and imports them once confirmed.
    ''' </summary>
    Public Class WndImportData
        Inherits WPF.DialogWindow

        Public ReadOnly Property FileNames As List(Of String)

        ''' <summary>
        ''' Set when the import brought machines the project did not have yet, so that they can be
        ''' set up next.
        ''' </summary>
        Public Property ShowMachinesWindowOnClose As Boolean

        Public Sub New(fileNames As IEnumerable(Of String))
            _FileNames = fileNames.ToList()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' The chosen files, or none when the dialog is cancelled.
        ''' </summary>
        Public Shared Function ShowOpenFileDialog(owner As Window) As IEnumerable(Of String)
            Dim dlgOpenFile As New OpenFileDialog With {
                .Filter = My.Resources.ValvobexLogFileFilter,
                .Multiselect = True
            }

            If Not dlgOpenFile.ShowDialog(owner) Then _
                Return New String() {}

            Return dlgOpenFile.FileNames
        End Function

        ''' <summary>
        ''' Imports the files into the project, lists the files that failed, writes the import
        ''' history of the others, and tells whether the files brought machines the project did not
        ''' have yet.
        ''' </summary>
        Friend Shared Async Function ImportFiles(files As List(Of String), owner As Window) As Task(Of Boolean)
            Dim machinesBefore = Await Database.QueryLogMachines()

            ' Date.MinValue imports every day the files hold.
            Dim importTask As New ImportValvobexLogTask(files, Await Database.GetTimeZoneAsync(), owner, Date.MinValue, False)
            Await importTask.Execute()

            If importTask.ImportErrors.Any() Then
                Dim importErrorsWindow As New WndImportErrors(importTask.ImportErrors) With {
                    .Owner = owner
                }
                importErrorsWindow.ShowDialog()
            End If

            Await ImportHistory.Log(files.Except(importTask.ImportErrors.Keys).Select(Function(f) IO.Path.GetFileName(f)).ToList())

            Return (Await Database.QueryLogMachines()).Except(machinesBefore).Any()
        End Function

        ''' <summary>
        ''' An Async Sub hands no task back, so errors are shown here and the window stays open.
        ''' </summary>
        Private Async Sub BtnImport_OnClick(sender As Object, e As RoutedEventArgs)
            Try
                IsEnabled = False
                ShowMachinesWindowOnClose = Await ImportFiles(FileNames, Me)
                DialogResult = True
            Catch ex As OperationCanceledException
                MessageBox.Show(Me, My.Resources.OperationCancelled, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As ApplicationException
                MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Me)
            Finally
                IsEnabled = True
            End Try
        End Sub

    End Class
End Namespace
