Imports System.ComponentModel
Imports System.Windows
Imports C1.WPF
Imports System.Windows.Controls
Imports EvneTia
Imports Renci.SshNet.Sftp
Imports PrisaVio.FTP
Imports PrisaVio.WPF

Namespace Management
Public Class WndManageCloudProfiles
    Inherits DialogWindow
    Implements INotifyPropertyChanged

    Public ReadOnly Property EventsCloudProfilesViewModel As New CloudProfilesViewModel(ListProfile.Types.Event, Me)
    Public ReadOnly Property OperatorsCloudProfilesViewModel As New CloudProfilesViewModel(ListProfile.Types.Operator, Me)
    Public ReadOnly Property WorksitesCloudProfilesViewModel As New CloudProfilesViewModel(ListProfile.Types.Worksite, Me)
    Private _listFilesTask As Task(Of List(Of ISftpFile))

#Region "PropertyChangedEvent"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

    Public Sub New()
        InitializeComponent()
        ' Listing starts here so it runs while the window loads; its exceptions surface only when
        ' awaited in OnLoaded.
        _listFilesTask = FTP.FTPManager.GetFilesOnFtp("Listes")
    End Sub


    Private Sub BtnClose_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Async Sub WndManageCloudProfiles_OnLoaded(sender As Object, e As RoutedEventArgs)
        Try
            Dim files = Await _listFilesTask
            ' All three view models filter the same file list by their own type, and are loaded
            ' one after another.
            EventsCloudProfilesViewModel.LoadSftpFilesFromMatchingType(files)
            Await EventsCloudProfilesViewModel.LoadLocalItems()
            OperatorsCloudProfilesViewModel.LoadSftpFilesFromMatchingType(files)
            Await OperatorsCloudProfilesViewModel.LoadLocalItems()
            WorksitesCloudProfilesViewModel.LoadSftpFilesFromMatchingType(files)
            Await WorksitesCloudProfilesViewModel.LoadLocalItems()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            ' The spinner is hidden on success and on failure alike.
            CircularProgressBar.Visibility = Visibility.Collapsed
        End Try
    End Sub


End Class

End Namespace
