Imports System.Globalization
Imports System.Windows.Input
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Data
Imports PrisaVio.TreeView
Imports PrisaVio.WPF

''' <summary>
''' The main view: the contractor, supervisor, machine and week tree on the left, and for the
''' selected week the data grid above the day chart, the linear chart and the map.
''' </summary>
Public Class UscMain

#Region "Attributes"

    Private _machineItems As New List(Of MachineTreeViewItem)
    Private _dbMachines As New List(Of DbMachine)

    ''' <summary>
    ''' The choices of every contractor's supervisor filter: all (Nothing) first, then each
    ''' supervisor.
    ''' </summary>
    Public ReadOnly Property SupervisorChoices As New List(Of LabeledItem(Of Supervisor))

#End Region

#Region "De/Constructor"

    Public Sub New()
        InitializeComponent()

        treeColumn.Width = New GridLength(My.Settings.WeekColumnWidth)
        ' DockSettings holds the day panes' height and selected tab as "height;tab"; anything else,
        ' such as an empty reset layout, keeps the defaults.
        Dim dock = If(My.Settings.DockSettings, "").Split(";"c)
        Dim paneHeight As Double, selectedTab As Integer
        If dock.Length = 2 AndAlso Double.TryParse(dock(0), NumberStyles.Float, CultureInfo.InvariantCulture, paneHeight) AndAlso Integer.TryParse(dock(1), NumberStyles.Integer, CultureInfo.InvariantCulture, selectedTab) Then
            dayRow.Height = New GridLength(paneHeight)
            tabDay.SelectedIndex = selectedTab
        Else
            tabDay.SelectedIndex = 0
        End If

        cboSortType.ItemsSource = [Enum].GetValues(GetType(SortType))
        cboSortType.SelectedItem = My.Settings.MachineTreeViewSortType
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reloads the tree from the database, and the open week if one is shown. Hidden machines are
    ''' left out; machines without a contractor or supervisor are grouped under an unnamed item.
    ''' </summary>
    Public Async Sub Refresh()
        Try
            Dim hiddenMachines = Await Database.HiddenMachines.Query()
            Dim dbWeeks = Database.QueryDbWeeks()
            _dbMachines = Await Database.QueryDbMachines()

            SupervisorChoices.Clear()
            SupervisorChoices.Add(New LabeledItem(Of Supervisor)(Nothing, My.Resources.Tous))
            For Each supervisor In Await Database.Supervisors.Query()
                SupervisorChoices.Add(New LabeledItem(Of Supervisor)(supervisor, supervisor.Name))
            Next

            _machineItems = New List(Of MachineTreeViewItem)
            For Each machine In (Await Database.QueryLogMachines()).Where(Function(m) Not hiddenMachines.Any(Function(h) h.MachineName = m.Name))
                Dim dates = Await Database.QueryDates(machine)
                Dim weekViewModels As New List(Of WeekViewModel)
                For Each week In dates.Select(Function(d) LogWeek.FromDate(d, My.Settings.FirstDayOfWeek, My.Settings.WeekNumberAjustment)).Distinct().OrderByDescending(Function(w) w.Start)
                    ' Stored weeks are keyed as the Excel export reads them; a week never stored
                    ' starts as not approved.
                    Dim year = week.Start.Year
                    Dim weekNumber = LogWeek.GetWeekNumberFromDate(week.Start, My.Settings.FirstDayOfWeek, 0)
                    Dim dbWeek = If(dbWeeks.FirstOrDefault(Function(w) w.Machine.Equals(machine) AndAlso w.Year = year AndAlso w.WeekNumber = weekNumber),
                                    New DbWeek(machine, year, weekNumber, False, DbWeekApprobation.NotApproved, Nothing, Nothing))
                    weekViewModels.Add(New WeekViewModel(week, New DbWeekViewModel(dbWeek)))
                Next
                Dim machineItem As New MachineTreeViewItem(machine, weekViewModels, If(dates.Any, dates.Max, CType(Nothing, Date?)))
                ' Faded like the weeks grouped as older: no data in the last 21 days.
                machineItem.IsFaded = Not dates.Any OrElse (Date.Now - dates.Max).TotalDays > 21
                machineItem.Approbation = weekViewModels.FirstOrDefault?.DbWeekViewModel.Approbation
                AddHandler machineItem.ApprobationRefreshNeeded, Sub(sender, args) machineItem.Approbation = weekViewModels.First.DbWeekViewModel.Approbation
                _machineItems.Add(machineItem)
            Next

            Dim contractorItems As New List(Of ContractorTreeViewItem)
            For Each contractorGroup In _machineItems.GroupBy(Function(i) GetDbMachine(i.Machine)?.Contractor?.ID).OrderBy(Function(g) g.Key Is Nothing).ThenBy(Function(g) GetDbMachine(g.First.Machine)?.Contractor?.Name)
                Dim supervisorItems As New List(Of SupervisorTreeViewItem)
                For Each supervisorGroup In contractorGroup.GroupBy(Function(i) GetDbMachine(i.Machine)?.Supervisor?.ID).OrderBy(Function(g) g.Key Is Nothing).ThenBy(Function(g) GetDbMachine(g.First.Machine)?.Supervisor?.Name)
                    Dim supervisorItem As New SupervisorTreeViewItem(GetDbMachine(supervisorGroup.First.Machine)?.Supervisor, supervisorGroup.ToList)
                    supervisorGroup.ToList.ForEach(Sub(i) i.ParentNode = supervisorItem)
                    supervisorItems.Add(supervisorItem)
                Next
                Dim contractorItem As New ContractorTreeViewItem(GetDbMachine(contractorGroup.First.Machine)?.Contractor, supervisorItems)
                supervisorItems.ForEach(Sub(i) i.ParentNode = contractorItem)
                contractorItems.Add(contractorItem)
            Next
            treeView.ItemsSource = contractorItems

            Dim dataViewModel = TryCast(uscData.DataContext, DataViewModel)
            If dataViewModel IsNot Nothing Then Await dataViewModel.Refresh()

        Catch ex As Database.DatabaseNotSetException
            ' ignore, no database chosen yet
        Catch ex As Database.DatabaseMissingException
            ' ignore, the database is being replaced
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Window.GetWindow(Me))
        End Try
    End Sub

    ''' <summary>
    ''' Saves the tree width, and the day panes' height and selected tab, to the settings; the
    ''' caller saves the settings.
    ''' </summary>
    Public Sub SaveLayout()
        My.Settings.WeekColumnWidth = treeColumn.ActualWidth
        My.Settings.DockSettings = String.Format(CultureInfo.InvariantCulture, "{0};{1}", dayRow.ActualHeight, tabDay.SelectedIndex)
    End Sub

    Private Function GetDbMachine(machine As LogMachine) As DbMachine
        Return _dbMachines.FirstOrDefault(Function(d) d.Name = machine.Name)
    End Function

#End Region

#Region "Event handlers"

    ''' <summary>
    ''' Selecting a week opens it in the data view; any other tree item leaves the view as is.
    ''' </summary>
    Private Async Sub TreeView_OnSelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim week = TryCast(e.NewValue, WeekViewModel)
        If week Is Nothing Then Return
        Dim machineItem = _machineItems.Single(Function(m) m.WeekViewModels.Contains(week))

        Mouse.OverrideCursor = Cursors.Wait
        Try
            Dim dataViewModel As New DataViewModel(Window.GetWindow(Me), machineItem.Machine, GetDbMachine(machineItem.Machine), week)
            Await dataViewModel.Refresh()
            uscData.DataContext = dataViewModel
        Catch ex As ApplicationException
            MessageBox.Show(Window.GetWindow(Me), ex.Message, Window.GetWindow(Me).Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Window.GetWindow(Me))
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub CboSortType_OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If cboSortType.SelectedItem Is Nothing Then Return
        My.Settings.MachineTreeViewSortType = CType(cboSortType.SelectedItem, SortType)
        For Each contractorItem In If(TryCast(treeView.ItemsSource, List(Of ContractorTreeViewItem)), New List(Of ContractorTreeViewItem))
            contractorItem.Supervisors.ForEach(Sub(s) s.RefreshMachinesViewSort())
        Next
    End Sub

#End Region

End Class
