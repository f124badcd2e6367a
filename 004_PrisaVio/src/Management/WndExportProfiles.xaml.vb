Imports System.ComponentModel
Imports System.Windows
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.WPF

Namespace Management
    ''' <summary>
    ''' Writes the checked list profiles as .list files into a chosen folder.
    ''' </summary>
    Public Class WndExportProfiles
        Inherits DialogWindow
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Each stored profile is wrapped unchecked, so nothing is exported unless the user checks
        ''' it.
        ''' </summary>
        Public Property EventsProfiles As List(Of CheckedItem(Of ListProfile))
        Public Property OperatorsProfiles As List(Of CheckedItem(Of ListProfile))
        Public Property WorksitesProfiles As List(Of CheckedItem(Of ListProfile))

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Async Sub WndExportProfiles_OnLoaded(sender As Object, e As RoutedEventArgs)
            Try
                ' The three kinds are queried one after another, and no list is set if any query
                ' fails.
                EventsProfiles = (Await Database.EventsProfiles.Query()).Select(Function(p) New CheckedItem(Of ListProfile)(p, False)).ToList()
                OperatorsProfiles = (Await Database.OperatorsProfiles.Query()).Select(Function(p) New CheckedItem(Of ListProfile)(p, False)).ToList()
                WorksitesProfiles = (Await Database.WorksitesProfiles.Query()).Select(Function(p) New CheckedItem(Of ListProfile)(p, False)).ToList()
                ' Nothing names every property.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Nothing))
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' The folder dialog is asked for first; with no folder chosen nothing is written.
        ''' </summary>
        Private Sub BtnExport_OnClick(sender As Object, e As RoutedEventArgs)
            Try
                Dim folderDialog As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog()
                ' ShowDialog returns a nullable Boolean, and comparing with True treats both False
                ' and Nothing as a cancel.
                If folderDialog.ShowDialog(Me) <> True Then _
                    Return

                ' Each kind has its own export method, and all of them write into the same chosen
                ' folder.
                For Each profile In EventsProfiles.Where(Function(p) p.IsChecked)
                    ListProfile.ExportEvents(folderDialog.SelectedPath, profile.Item)
                Next
                For Each profile In OperatorsProfiles.Where(Function(p) p.IsChecked)
                    ListProfile.ExportOperators(folderDialog.SelectedPath, profile.Item)
                Next
                For Each profile In WorksitesProfiles.Where(Function(p) p.IsChecked)
                    ListProfile.ExportWorksites(folderDialog.SelectedPath, profile.Item)
                Next

                ' Shown only after every checked profile is written; when one export throws, those
                ' already written stay in the folder and the window stays open.
                MessageBox.Show(Me, My.Resources.OperationCompleted, Title, MessageBoxButton.OK, MessageBoxImage.Information)
                DialogResult = True
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Raised once after loading, with Nothing as the name, because the three profile lists do
        ''' not raise it themselves.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
