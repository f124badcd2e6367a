' Loads three kinds of profile (events, operators and worksites) from the database when the window
' loads, builds one EditProfilesViewModel per kind, and exposes each through a property that
' raises PropertyChanged for binding. Each of the six C1DataGrids has its row selection kept in
' step with its ProfilesViewModel data context in both directions. Grid selection changes are
' written into SelectedValues or SelectedProfileValues, and changes to those properties rebuild
' the grid selection under a suppression flag so the two directions don't feed each other.
' Confirming checks and saves the kinds in the order events, operators, worksites, and the window
' closes only after all three have been written.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports C1.WPF.DataGrid
Imports EvneTia.SQLite
Imports EvneTia
Imports PrisaVio.WPF

Namespace Management
Public Class WndEditProfiles
    Inherits DialogWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Stays Nothing until the load handler has built all three view models, then holds them in the
    ''' order events, operators, worksites.
    ''' </summary>
    Public ReadOnly Property EditProfilesViewModels As List(Of EditProfilesViewModel)
        Get
            Return _editProfilesViewModels
        End Get
    End Property

    ''' <summary>
    ''' The setter raises PropertyChanged on every assignment, even when the new value equals the
    ''' old one.
    ''' </summary>
    Public Property SelectedProfile As EditProfilesViewModel
        Set(Value As EditProfilesViewModel)
            _selectedProfile = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedProfile"))
        End Set
        Get
            Return _selectedProfile
        End Get
    End Property

    Private _editProfilesViewModels As List(Of EditProfilesViewModel)


    Private _selectedProfile As EditProfilesViewModel

    Public ReadOnly Property EventsEditProfilesViewModel As EditProfilesViewModel
        Get
            Return _eventsEditProfilesViewModel
        End Get
    End Property


    Private _eventsEditProfilesViewModel As EditProfilesViewModel


    Public ReadOnly Property OperatorsEditProfilesViewModel As EditProfilesViewModel
        Get
            Return _operatorsEditProfilesViewModel
        End Get
    End Property


    Private _operatorsEditProfilesViewModel As EditProfilesViewModel

    Public ReadOnly Property Contractors As List(Of Contractor)
        Get
            Return _contractors
        End Get
    End Property


    Private _contractors As List(Of Contractor)

    Public ReadOnly Property WorksitesEditProfilesViewModel As EditProfilesViewModel
        Get
            Return _worksitesEditProfilesViewModel
        End Get
    End Property


    Private _worksitesEditProfilesViewModel As EditProfilesViewModel

    ''' <summary>
    ''' Walks the visual tree depth-first and collects the columns of every C1DataGrid it finds. It
    ''' does not descend into a grid once found, and returns an empty list when no grid is present.
    ''' </summary>
    Private Function GetDataGridColumns(dependencyObject As DependencyObject) As List(Of DataGridColumn)
        Dim lstColumns As New List(Of DataGridColumn)
        For i = 0 To VisualTreeHelper.GetChildrenCount(dependencyObject) - 1
            Dim child = VisualTreeHelper.GetChild(dependencyObject, i)
            If TypeOf child Is C1DataGrid Then
                lstColumns.AddRange(CType(child, C1DataGrid).Columns)
            ElseIf child IsNot Nothing Then
                lstColumns.AddRange(GetDataGridColumns(child))
            End If
        Next

        Return lstColumns
    End Function

    ''' <summary>
    ''' Closes without writing anything, so all profile edits made in the window are discarded.
    ''' </summary>
    Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub DataGrid_OnAutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
        If e.Column.Name = "IsChecked" Then
            e.Column.Header = ""
            e.Column.Width = DataGridLength.Auto
            e.Column.IsReadOnly = False
        Else
            e.Column.IsReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the header's "Options" drop-down when the pointer event fires, but only for headers
    ''' that have a column and whose column allows filtering.
    ''' </summary>
    Private Sub EventSetter_OnHandler(sender As Object, e As MouseEventArgs)
        Dim presenter = CType(sender, DataGridColumnHeaderPresenter)
        If presenter.Column Is Nothing Then Return

        If Not presenter.Column.CanUserFilter Then Return

        Dim [option] = CType(ExtensionModule.FindChild(presenter, "Options", GetType(C1.WPF.C1DropDown)), C1.WPF.C1DropDown)
        [option].Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Same reveal of the "Options" drop-down as the mouse handler, attached to a routed event
    ''' instead.
    ''' </summary>
    Private Sub EventSetter_OnHandler2(sender As Object, e As RoutedEventArgs)
        Dim presenter = CType(sender, DataGridColumnHeaderPresenter)
        If presenter.Column Is Nothing Then Return

        If Not presenter.Column.CanUserFilter Then Return

        Dim [option] = CType(ExtensionModule.FindChild(presenter, "Options", GetType(C1.WPF.C1DropDown)), C1.WPF.C1DropDown)
        [option].Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Held as Object and read through CBool; it is True only while UpdateDataGridSelection
    ''' rebuilds a grid's selection.
    ''' </summary>
    Private _suppressSelectionEvents As Object = False ' flag to trace recursion

    ''' <summary>
    ''' Grid-to-view-model direction. It is skipped while a selection is being rebuilt from the view
    ''' model, which would otherwise write the partly rebuilt selection back. Items that are not
    ''' DataRowView are dropped by OfType.
    ''' </summary>
    Private Sub C1DataGrid_OnSelectedValuesChanged(sender As Object, e As DataGridSelectionChangedEventArgs)
        If Not CBool(_suppressSelectionEvents) Then
            CType(CType(sender, C1DataGrid).DataContext, ProfilesViewModel).SelectedValues = CType(sender, C1DataGrid).SelectedItems.OfType(Of DataRowView).ToList
        End If
    End Sub

    Private Sub C1DataGrid_OnSelectedProfileValuesChanged(sender As Object, e As DataGridSelectionChangedEventArgs)
        If Not CBool(_suppressSelectionEvents) Then
            CType(CType(sender, C1DataGrid).DataContext, ProfilesViewModel).SelectedProfileValues = CType(sender, C1DataGrid).SelectedItems.OfType(Of DataRowView).ToList
        End If
    End Sub

    ''' <summary>
    ''' Detaching from the old data context before attaching to the new one means only the current
    ''' view model drives this grid's selection. The five handlers that follow use the same pattern
    ''' for the other grids.
    ''' </summary>
    Private Sub EventsDataGrid_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' detach property changed handler for old data source
        If TypeOf e.OldValue Is ProfilesViewModel Then
            RemoveHandler CType(e.OldValue, ProfilesViewModel).PropertyChanged, AddressOf Events_PropertyChanged
        End If

        ' attach property changed handler for new data source
        If TypeOf e.NewValue Is ProfilesViewModel Then
            AddHandler CType(e.NewValue, ProfilesViewModel).PropertyChanged, AddressOf Events_PropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' View-model-to-grid direction: only a SelectedValues change rebuilds the events grid's
    ''' selection; other property names are ignored.
    ''' </summary>
    Private Sub Events_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "SelectedValues" Then
            UpdateDataGridSelection(EventsDataGrid, CType(EventsDataGrid.DataContext, ProfilesViewModel).SelectedValues)
        End If
    End Sub

    Private Sub EventsProfileDataGrid_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' detach property changed handler for old data source
        If TypeOf e.OldValue Is ProfilesViewModel Then
            RemoveHandler CType(e.OldValue, ProfilesViewModel).PropertyChanged, AddressOf EventsProfile_PropertyChanged
        End If

        ' attach property changed handler for new data source
        If TypeOf e.NewValue Is ProfilesViewModel Then
            AddHandler CType(e.NewValue, ProfilesViewModel).PropertyChanged, AddressOf EventsProfile_PropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' Profile grids react to SelectedProfileValues rather than SelectedValues.
    ''' </summary>
    Private Sub EventsProfile_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "SelectedProfileValues" Then
            UpdateDataGridSelection(EventsProfileDataGrid, CType(EventsProfileDataGrid.DataContext, ProfilesViewModel).SelectedProfileValues)
        End If
    End Sub

    Private Sub OperatorsDataGrid_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' detach property changed handler for old data source
        If TypeOf e.OldValue Is ProfilesViewModel Then
            RemoveHandler CType(e.OldValue, ProfilesViewModel).PropertyChanged, AddressOf Operators_PropertyChanged
        End If

        ' attach property changed handler for new data source
        If TypeOf e.NewValue Is ProfilesViewModel Then
            AddHandler CType(e.NewValue, ProfilesViewModel).PropertyChanged, AddressOf Operators_PropertyChanged
        End If
    End Sub

    Private Sub Operators_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "SelectedValues" Then
            UpdateDataGridSelection(OperatorsDataGrid, CType(OperatorsDataGrid.DataContext, ProfilesViewModel).SelectedValues)
        End If
    End Sub

    Private Sub OperatorsProfileDataGrid_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' detach property changed handler for old data source
        If TypeOf e.OldValue Is ProfilesViewModel Then
            RemoveHandler CType(e.OldValue, ProfilesViewModel).PropertyChanged, AddressOf OperatorsProfile_PropertyChanged
        End If

        ' attach property changed handler for new data source
        If TypeOf e.NewValue Is ProfilesViewModel Then
            AddHandler CType(e.NewValue, ProfilesViewModel).PropertyChanged, AddressOf OperatorsProfile_PropertyChanged
        End If
    End Sub

    Private Sub OperatorsProfile_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "SelectedProfileValues" Then
            UpdateDataGridSelection(OperatorsProfileDataGrid, CType(OperatorsProfileDataGrid.DataContext, ProfilesViewModel).SelectedProfileValues)
        End If
    End Sub

    Private Sub WorksitesDataGrid_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' detach property changed handler for old data source
        If TypeOf e.OldValue Is ProfilesViewModel Then
            RemoveHandler CType(e.OldValue, ProfilesViewModel).PropertyChanged, AddressOf Worksites_PropertyChanged
        End If

        ' attach property changed handler for new data source
        If TypeOf e.NewValue Is ProfilesViewModel Then
            AddHandler CType(e.NewValue, ProfilesViewModel).PropertyChanged, AddressOf Worksites_PropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' Reads SelectedValues from WorksitesProfileDataGrid's data context and applies it to
    ''' WorksitesDataGrid.
    ''' </summary>
    Private Sub Worksites_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "SelectedValues" Then
            UpdateDataGridSelection(WorksitesDataGrid, CType(WorksitesProfileDataGrid.DataContext, ProfilesViewModel).SelectedValues)
        End If
    End Sub

    Private Sub WorksitesProfileDataGrid_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' detach property changed handler for old data source
        If TypeOf e.OldValue Is ProfilesViewModel Then
            RemoveHandler CType(e.OldValue, ProfilesViewModel).PropertyChanged, AddressOf WorksitesProfile_PropertyChanged
        End If

        ' attach property changed handler for new data source
        If TypeOf e.NewValue Is ProfilesViewModel Then
            AddHandler CType(e.NewValue, ProfilesViewModel).PropertyChanged, AddressOf WorksitesProfile_PropertyChanged
        End If
    End Sub

    Private Sub WorksitesProfile_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "SelectedProfileValues" Then
            UpdateDataGridSelection(WorksitesProfileDataGrid, CType(WorksitesProfileDataGrid.DataContext, ProfilesViewModel).SelectedProfileValues)
        End If
    End Sub

    ''' <summary>
    ''' Clears the grid's selection and then selects one row per value. A Nothing list leaves the
    ''' selection empty. Each value must match the DataItem of exactly one row by Equals, or Single
    ''' throws. The Finally block resets the flag on the early return and on any exception.
    ''' </summary>
    Private Sub UpdateDataGridSelection(dataGrid As C1DataGrid, selectedValues As List(Of DataRowView))
        Try
            _suppressSelectionEvents = True

            dataGrid.Selection.Clear()
            If selectedValues Is Nothing Then Return

            For Each value In selectedValues
                ' The same row is passed as both ends of the range, so each value selects only its
                ' own row.
                dataGrid.Selection.Add(dataGrid.Rows.Single(Function(r) r.DataItem.Equals(value)), dataGrid.Rows.Single(Function(r) r.DataItem.Equals(value)))
            Next
        Finally
            _suppressSelectionEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Loads the contractors first, then for each kind in turn queries the stored profiles and the
    ''' source table, builds the view model and raises its PropertyChanged. A failure on one kind
    ''' closes the window before the later kinds are loaded.
    ''' </summary>
    Private Async Sub WndEventsProfiles_OnLoaded(sender As Object, e As RoutedEventArgs)
        _contractors = Await Database.Contractors.Query()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Contractors"))

        Dim profilesViewModels As New List(Of EditProfilesViewModel)

        ' events
        Dim listProfiles = Await Database.EventsProfiles.Query()
        Dim eventsTable = Await Database.Events.QueryDataTable()
        ' The events table loses its IsPaid and SupervisorID columns before it reaches the view
        ' model; the operators and worksites tables are passed unchanged.
        eventsTable.Columns.Remove("IsPaid")
        eventsTable.Columns.Remove("SupervisorID")
        Dim image = New BitmapImage()
        image.BeginInit()
        image.UriSource = New Uri("pack://application:,,,/PrisaVio;component/resources/type_small.png", UriKind.RelativeOrAbsolute)
        image.EndInit()
        ' Freezing makes the bitmap immutable, so WPF can share it without tracking changes to it.
        image.Freeze()
        Try
            ' A ConstraintException from the constructor is treated as a duplicate name in the
            ' table. Names are grouped after lower-casing and trimming, so "Pump" and " pump "
            ' fall into the same group, and both original spellings are listed. Only the first
            ' duplicate group is reported.
            _eventsEditProfilesViewModel = New EditProfilesViewModel(My.Resources.Events, image, listProfiles, eventsTable, Database.Events.TableSchema.PrimaryKey.Single, "type_travail", My.Resources.EventItem, Me)
        Catch ex As ConstraintException
            Dim duplicateNames = eventsTable.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString).GroupBy(Function(n) n.ToLower.Trim).FirstOrDefault(Function(g) g.Count > 1)?.ToList
            MessageBox.Show(Me, My.Resources.EventsUniqueName & vbCrLf & String.Join(", ", duplicateNames), Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            ' Closing and returning here leaves EditProfilesViewModels and SelectedProfile unset.
            Close()
            Return
        End Try
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EventsEditProfilesViewModel"))
        profilesViewModels.Add(_eventsEditProfilesViewModel)

        ' operators
        listProfiles = Await Database.OperatorsProfiles.Query()
        Dim operatorsTable = Await Database.Operators.QueryDataTable()
        image = New BitmapImage()
        image.BeginInit()
        image.UriSource = New Uri("pack://application:,,,/PrisaVio;component/resources/operator_small.png", UriKind.RelativeOrAbsolute)
        image.EndInit()
        image.Freeze()
        Try
            _operatorsEditProfilesViewModel = New EditProfilesViewModel(My.Resources.Operators, image, listProfiles, operatorsTable, Database.Operators.TableSchema.PrimaryKey.Single, "operateur", My.Resources.OperatorItem, Me)
        Catch ex As ConstraintException
            Dim duplicateNames = operatorsTable.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString).GroupBy(Function(n) n.ToLower.Trim).FirstOrDefault(Function(g) g.Count > 1)?.ToList
            MessageBox.Show(Me, My.Resources.OperatorsUniqueName & vbCrLf & String.Join(", ", duplicateNames), Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Close()
            Return
        End Try
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OperatorsEditProfilesViewModel"))
        profilesViewModels.Add(_operatorsEditProfilesViewModel)

        ' worksites
        listProfiles = Await Database.WorksitesProfiles.Query()
        Dim worksitesTable = Await Database.Worksites.QueryDataTable()
        image = New BitmapImage()
        image.BeginInit()
        image.UriSource = New Uri("pack://application:,,,/PrisaVio;component/resources/worksite_small.png", UriKind.RelativeOrAbsolute)
        image.EndInit()
        image.Freeze()
        Try
            _worksitesEditProfilesViewModel = New EditProfilesViewModel(My.Resources.Worksites, image, listProfiles, worksitesTable, Database.Worksites.TableSchema.PrimaryKey.Single, "chantier", My.Resources.WorksiteItem, Me)
        Catch ex As ConstraintException
            Dim duplicateNames = worksitesTable.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString).GroupBy(Function(n) n.ToLower.Trim).FirstOrDefault(Function(g) g.Count > 1)?.ToList
            MessageBox.Show(Me, My.Resources.WorksitesUniqueName & vbCrLf & String.Join(", ", duplicateNames), Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Close()
            Return
        End Try
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WorksitesEditProfilesViewModel"))
        profilesViewModels.Add(_worksitesEditProfilesViewModel)

        ' The list is published only after all three view models have been built without error.
        _editProfilesViewModels = profilesViewModels
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EditProfilesViewModels"))

        ' The events view model is selected initially because it was added first.
        SelectedProfile = EditProfilesViewModels.First
    End Sub

    ''' <summary>
    ''' Disables the window while saving, then, for each kind in order, converts the profiles and
    ''' refuses any profile with no values before replacing the stored set. Each kind is checked
    ''' just before it is written, so a rejection for operators or worksites leaves the earlier
    ''' kinds already replaced.
    ''' </summary>
    Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            IsEnabled = False

            Dim listProfiles = _eventsEditProfilesViewModel.Profiles.Select(Function(p) p.ToListProfile).ToList
            ' Reports only the first profile found without values.
            Dim emptyProfile = listProfiles.FirstOrDefault(Function(l) Not l.Values.Any)
            If emptyProfile IsNot Nothing Then
                ' An ApplicationException carries a user-facing message. It is caught below and
                ' shown in a message box, and the window stays open.
                Throw New ApplicationException(My.Resources.Events & vbCrLf & String.Format(My.Resources.ProfilesAtLeastOneValue, emptyProfile.Name))
            End If
            Await Database.EventsProfiles.DeleteAllThenAdd(listProfiles)

            listProfiles = _operatorsEditProfilesViewModel.Profiles.Select(Function(p) p.ToListProfile).ToList
            emptyProfile = listProfiles.FirstOrDefault(Function(l) Not l.Values.Any)
            If emptyProfile IsNot Nothing Then
                Throw New ApplicationException(My.Resources.Operators & vbCrLf & String.Format(My.Resources.ProfilesAtLeastOneValue, emptyProfile.Name))
            End If
            Await Database.OperatorsProfiles.DeleteAllThenAdd(listProfiles)

            listProfiles = _worksitesEditProfilesViewModel.Profiles.Select(Function(p) p.ToListProfile).ToList
            emptyProfile = listProfiles.FirstOrDefault(Function(l) Not l.Values.Any)
            If emptyProfile IsNot Nothing Then
                Throw New ApplicationException(My.Resources.Worksites & vbCrLf & String.Format(My.Resources.ProfilesAtLeastOneValue, emptyProfile.Name))
            End If
            Await Database.WorksitesProfiles.DeleteAllThenAdd(listProfiles)

            ' Reached only when all three DeleteAllThenAdd calls have completed.
            Close()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        Catch ex As Exception
            ' Any other failure, including one from a database write, goes to the
            ' unexpected-exception window instead of the plain message box.
            WndUnexpectedException.Show(ex, Me)
        Finally
            ' The window is re-enabled on every path, including after Close.
            IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Awaiting a short delay lets the rest of the handler run after the Loaded event has returned,
    ''' so the column header presenters are looked up later.
    ''' </summary>
    Private Async Sub FrameworkElement_OnLoaded(sender As Object, e As RoutedEventArgs)
        Await Task.Delay(1)

        Dim dataGrid = CType(sender, C1DataGrid)
        For Each column In dataGrid.Columns
            If column.CanUserFilter Then
                ' Shows the "Options" drop-down on every filterable column as soon as the grid
                ' loads, instead of waiting for a header event.
                CType(ExtensionModule.FindChild(column.HeaderPresenter, "Options", GetType(C1.WPF.C1DropDown)), C1.WPF.C1DropDown).Visibility = Visibility.Visible
            End If
        Next
    End Sub
End Class
End Namespace
