' Shows a dialog listing past imports and, for the chosen import, its files grouped by machine and
' then by week. On load, the history is read from the database and stored newest first. Setting
' the selected entry rebuilds the grouped files. PropertyChanged is raised whenever a list or the
' selection is replaced, so views watching them can refresh.
Imports System.ComponentModel
Imports System.Windows
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.WPF


Namespace Import
Public Class WndImportHistory
    Inherits DialogWindow
    Implements INotifyPropertyChanged

#Region "Properties"

    Private _importHistoryEntries As List(Of ImportHistoryEntry)
    Private _selectedImportEntry As ImportHistoryEntry
    Private _groupedFiles As List(Of MachineFileGroup)

#End Region

#Region "Data Properties"

    Public Property ImportHistoryEntries As List(Of ImportHistoryEntry)
        Get
            Return _importHistoryEntries
        End Get
        Set(value As List(Of ImportHistoryEntry))
            _importHistoryEntries = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ImportHistoryEntries)))
        End Set
    End Property

    Public Property SelectedImportEntry As ImportHistoryEntry
        Get
            Return _selectedImportEntry
        End Get
        Set(value As ImportHistoryEntry)
            _selectedImportEntry = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedImportEntry)))
            ' Setting the selection always recomputes GroupedFiles, and a selection of Nothing
            ' clears it to an empty list rather than leaving stale groups.
            UpdateGroupedFiles()
        End Set
    End Property

    Public Property GroupedFiles As List(Of MachineFileGroup)
        Get
            Return _groupedFiles
        End Get
        Set(value As List(Of MachineFileGroup))
            _groupedFiles = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(GroupedFiles)))
        End Set
    End Property

    Private Sub UpdateGroupedFiles()
        If SelectedImportEntry Is Nothing Then
            GroupedFiles = New List(Of MachineFileGroup)
            Return
        End If

        ' Machines are ordered by name ascending. A machine group is flagged when at least one of
        ' its files was imported into an approved week.
        GroupedFiles = SelectedImportEntry.ImportedFiles _
            .GroupBy(Function(f) f.MachineName) _
            .OrderBy(Function(g) g.Key) _
            .Select(Function(g) New MachineFileGroup(g.Key, CreateWeekGroups(g.ToList), g.Any(Function(f) f.ImportedIntoApprovedWeek))).ToList()
    End Sub

    Private Function CreateWeekGroups(files As List(Of ImportedFileInfo)) As List(Of WeekFileGroup)
        Dim weekGroups As New List(Of WeekFileGroup)

        ' Files whose name yields no date are dropped. Dates are sorted descending before GroupBy,
        ' which keeps source order, so entries within each week run newest first. Weeks are also
        ' ordered newest first by their start. Week boundaries depend on the configured
        ' FirstDayOfWeek and WeekNumberAjustment settings.
        For Each week In (From f In files Select File = f, FileDate = ValvobexLogFileInfo.FromFileName(f.FileName)?.Date Where FileDate.HasValue Order By FileDate.Value Descending).ToList().GroupBy(Function(item) LogWeek.FromDate(item.FileDate.Value, My.Settings.FirstDayOfWeek, My.Settings.WeekNumberAjustment)).OrderByDescending(Function(g) g.Key.Start)
            Dim label = week.Key.Label
            Dim files2 = week.Select(Function(g) New DateFileEntry(g.FileDate.Value, g.File.ImportedIntoApprovedWeek)).ToList()
            ' A week is flagged if any of its files was imported into an approved week.
            weekGroups.Add(New WeekFileGroup(label, files2, week.Any(Function(g) g.File.ImportedIntoApprovedWeek)))
        Next

        Return weekGroups
    End Function

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub BtnClose_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Async Sub WndImportHistory_OnLoaded(sender As Object, e As RoutedEventArgs)
        Try
            Await LoadImportHistory()

        Catch ex As ApplicationException
            ' ApplicationException messages appear as plain information, while any other exception
            ' goes to the unexpected-error window.
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    Private Async Function LoadImportHistory() As Task
        Dim entries = Await Database.ImportHistory.Query()
        Me.ImportHistoryEntries = entries.OrderByDescending(Function(e) e.Timestamp).ToList()
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
