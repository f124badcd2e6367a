Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.FTP

Namespace Import
    ''' <summary>
    ''' Shows the cloud's log and waypoint files in the groups Recent, Waypoints and Archive, then
    ''' downloads and imports the checked ones.
    ''' </summary>
    Public Class WndImportCloud
        Inherits WPF.DialogWindow
        Implements INotifyPropertyChanged

        Private _groups As List(Of ValvobexLogFtpEntry)

        ''' <summary>
        ''' One folder entry per group, whose checks cascade to its files.
        ''' </summary>
        Public Property Groups As List(Of ValvobexLogFtpEntry)
            Get
                Return _groups
            End Get
            Set(value As List(Of ValvobexLogFtpEntry))
                _groups = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Groups)))
            End Set
        End Property

        ''' <summary>
        ''' Set when the import brought machines the project did not have yet.
        ''' </summary>
        Public Property ShowMachinesWindowOnClose As Boolean

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Async Sub WndImportCloud_OnLoaded(sender As Object, e As RoutedEventArgs)
            Try
                Mouse.OverrideCursor = Cursors.Wait

                ' Only the files an import can read are offered, as the automatic download does.
                Dim files = (Await FTPManager.GetValvobexLogFilesOnFTP()).Where(Function(f) ValvobexLogFileInfo.GSFLOG_FILE_EXTENSIONS.Contains(IO.Path.GetExtension(f.FileName).ToLower) _
                                                                                   OrElse f.FileName.ToLower.EndsWith(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX.ToLower))

                Groups = files.GroupBy(Function(f) f.GroupDisplayIndex) _
                              .OrderBy(Function(g) g.Key) _
                              .Select(Function(g) New ValvobexLogFtpEntry(g.First().Group, g.First().Group, 0, Date.MinValue, True, g.ToList())).ToList()
            Catch ex As ApplicationException
                MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Close()
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Me)
                Close()
            Finally
                Mouse.OverrideCursor = Nothing
            End Try
        End Sub

        Private Async Sub BtnDownload_OnClick(sender As Object, e As RoutedEventArgs)
            Try
                Dim chosenFiles = Groups.SelectMany(Function(g) g.Entries).Where(Function(f) If(f.IsChecked, False)).ToList()
                If Not chosenFiles.Any() Then _
                    Return

                IsEnabled = False

                Dim downloadTask As New FTPDownloadTask(chosenFiles.Select(Function(f) f.FullPath).ToList(), FTPManager.GetFtpDownloadPath(), Me)
                Await downloadTask.Execute()

                ShowMachinesWindowOnClose = Await WndImportData.ImportFiles(downloadTask.OutputPaths, Me)

                ' Recorded as the automatic download does, so it does not fetch these files again.
                Await Database.ImportedFiles.Add(chosenFiles.Select(Function(f) New ImportedFile(f.FileName, f.FileSize)).ToList())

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

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
