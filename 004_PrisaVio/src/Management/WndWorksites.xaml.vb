' Edits a list of worksite names kept in a DataTable loaded from the database and bound to a grid
' through WorksitesDataView. On load, RefreshDataTable fetches the table and raises
' PropertyChanged so the binding picks up the new view. Edits, deletions and machine imports all
' change rows in that one view; Validate commits any pending grid row and rejects duplicate names
' before an import or a save. Confirm writes the table back and closes with a True result. A
' shared _ignoreNextFocus flag lets key, right-click and row-header handlers stop the automatic
' edit that starts when a cell gains focus.
Imports System.ComponentModel
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports EvneTia.SQLite

Namespace Management
Public Class WndWorksites
    Inherits WPF.DialogWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Stays Nothing until RefreshDataTable completes, so handlers that read WorksitesDataView rely
    ''' on the load having finished.
    ''' </summary>
    Private _worksitesDataView As DataView
    ''' <summary>
    ''' Nothing in this class sets it to True, so Cancel reports False unless it is changed
    ''' elsewhere.
    ''' </summary>
    Private _refreshMainWindowOnClose As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property WorksitesDataView() As DataView
        Get
            Return Me._worksitesDataView
        End Get
    End Property

    ''' <summary>
    ''' Throws ApplicationException, which each caller catches and shows as an information message.
    ''' Names are compared by exact string equality, so "A" and "a " count as different here, unlike
    ''' in the import filter.
    ''' </summary>
    Private Sub Validate()
        Me.CommitNewRowIfNeeded()

        Dim duplicates = WorksitesDataView.OfType(Of DataRowView) _
                                          .GroupBy(Function(d) d("Name").ToString) _
                                          .Where(Function(g) g.Count > 1)
        If duplicates.Any Then
            Throw New ApplicationException(My.Resources.WorksitesUniqueName)
        End If
    End Sub

    ''' <summary>
    ''' Commits the row being edited, so a new row typed into the grid is part of the view before
    ''' duplicates are counted or the table is saved.
    ''' </summary>
    Public Sub CommitNewRowIfNeeded()
        If Me.dataGrid IsNot Nothing Then
            dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
        End If
    End Sub

    Private Sub BtnAnnuler_OnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = Me._refreshMainWindowOnClose
        Me.Close()
    End Sub

    Private Sub WndWorksites_OnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RefreshDataTable()
    End Sub

    ''' <summary>
    ''' Searches depth-first: each child is tested, and then its own subtree is searched before the
    ''' next sibling, so the first match in that order wins; returns Nothing when no match exists.
    ''' </summary>
    Private Function GetFirstChildByType(Of T As DependencyObject)(ByVal prop As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(prop) - 1
            Dim obj As DependencyObject = VisualTreeHelper.GetChild(prop, i)

            If obj IsNot Nothing Then
                Dim elem As T = TryCast(obj, T)

                If elem IsNot Nothing Then
                    Return elem
                Else
                    elem = GetFirstChildByType(Of T)(obj)

                    If elem IsNot Nothing Then
                        Return elem
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' A committed row whose Name is null or empty is deleted instead of kept, so blank rows added
    ''' through the grid do not remain in the table.
    ''' </summary>
    Private Sub DataGrid_OnRowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs)
        If e.EditAction = DataGridEditAction.Commit AndAlso
           TypeOf e.Row.DataContext Is DataRowView Then

            Dim dataRowView = DirectCast(e.Row.DataContext, DataRowView)
            Dim nameValue = dataRowView("Name")

            If IsDBNull(nameValue) OrElse String.IsNullOrEmpty(nameValue) Then
                dataRowView.Delete()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set by the Return key, a single right click or a row header click; DataGrid_CellGotFocus
    ''' reads and clears it, so the focus change caused by those actions does not open an editor.
    ''' </summary>
    Private _ignoreNextFocus As Boolean = False

    Private Sub DataGrid_OnPreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Then
            Me._ignoreNextFocus = True
        End If
    End Sub

    Private Sub DataGrid_OnPreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 1 Then
            Me._ignoreNextFocus = True
        End If
    End Sub

    Private Sub RowHeader_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me._ignoreNextFocus = True
    End Sub

    Private Sub BtnShowQRCode_OnClick(sender As Object, e As RoutedEventArgs)
        Dim worksitesQuery = From d As DataRowView In Me._worksitesDataView
                             Select d("name")

        ' Joins the names with "|" after a fixed prefix; for example, rows "A" and "B" produce the
        ' prefix followed by "A|B".
        QRCodeManager.ShowQRCodeWindow("chantier:" & String.Join("|", worksitesQuery), Me)
    End Sub

    Private Sub MenuItemDelete_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For Each rowView In dataGrid.SelectedItems.OfType(Of DataRowView).ToList()
            rowView.Delete()
        Next
    End Sub

#Region "Data Access"

    ''' <summary>
    ''' This is an Async Sub that no caller awaits, so every exception has to be caught here.
    ''' </summary>
    Private Async Sub RefreshDataTable()
        Try
            Dim tbl = Await Database.Worksites.QueryDataTable
            ' Deletes any row whose fields are all DBNull as it changes; rows already deleted are
            ' skipped so Delete is not called on them again.
            AddHandler tbl.RowChanging, Sub(o, args)
                                            If args.Row.RowState <> DataRowState.Deleted Then
                                                Dim itemArray() As Object = args.Row.ItemArray
                                                If itemArray.All(AddressOf IsDBNull) Then
                                                    args.Row.Delete()
                                                End If
                                            End If
                                        End Sub

            Me._worksitesDataView = tbl.DefaultView
            ' The property has no setter, so the binding only sees the new view through this
            ' notification.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WorksitesDataView)))

        Catch ex As Database.DatabaseMissingException
            ' Do nothing
        Catch ex As Database.DatabaseNotSetException
            ' Do nothing
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

#End Region

#Region "Autocomplete"

    ''' <summary>
    ''' Entering a cell starts an edit and focuses its inner control, so a single click is enough to
    ''' type, open a drop-down or toggle a checkbox.
    ''' </summary>
    Private Async Sub DataGrid_CellGotFocus(sender As Object, e As RoutedEventArgs)
        'Ignore event if from Keyboard enter or mouse right button clic or...
        If Me._ignoreNextFocus Then
            'Reset Ignore Flag
            Me._ignoreNextFocus = False
            Return
        End If

        If TypeOf e.OriginalSource Is DataGridCell Then
            dataGrid.BeginEdit(e)

            'Await 1 ms so WPF Dispatcher Render databinding before retrieving contained control in celldatatemplate
            Await Task.Delay(1)
            Dim control = GetFirstChildByType(Of Control)(TryCast(e.OriginalSource, DataGridCell))

            If control IsNot Nothing Then
                control.Focus()

                If TypeOf control Is ComboBox Then
                    DirectCast(control, ComboBox).IsDropDownOpen = True
                ElseIf TypeOf control Is CheckBox Then
                    With DirectCast(control, CheckBox)
                        ' Clicking a checkbox cell flips its value at once, without a second
                        ' click.
                        .IsChecked = Not .IsChecked
                    End With
                End If
            End If
        End If
        'Reset Ignore Flag
        Me._ignoreNextFocus = False
    End Sub

#End Region

#Region "Import from VALVOBEX Machine"

    Private Async Sub BtnImportMachineWorksites_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Blocks input and shows the wait cursor; the Finally block restores both, even after
            ' a message is shown.
            Me.IsHitTestVisible = False
            Mouse.OverrideCursor = Cursors.Wait

            ' Runs first, so a duplicate already in the grid stops the import before any database
            ' query.
            Me.Validate()

            'Query LogMachines and import their machine worksites
            Dim logMachines = Await Database.QueryLogMachines
            Dim machineWorksites = New List(Of String)

            For Each logMachine In logMachines
                Dim workSiteEvents = Database.QueryValvobexLogEvents(logMachine)
                For Each logEvent In workSiteEvents
                    ' Keeps distinct names across all log machines, trimmed and compared
                    ' case-insensitively: "Site A " and "site a" give one entry, "Site A".
                    If (Not String.IsNullOrEmpty(logEvent.Worksite) AndAlso Not machineWorksites.Any(Function(worksite) worksite.ToLower.Trim = (If(logEvent.Worksite, "")).ToLower.Trim)) Then
                        machineWorksites.Add(logEvent.Worksite.Trim())
                    End If
                Next
            Next

            'Filter already added worksites
            Dim toImport As List(Of String) = machineWorksites.Where(Function(worksite) Not Me.WorksitesDataView.OfType(Of DataRowView).Any(Function(r) r("Name").tolower.trim = worksite.ToLower.Trim)).ToList()

            ' If every worksite is already listed, the user gets an information message
            ' instead.
            If Not toImport.Any Then
                Throw New ApplicationException(My.Resources.NoWorksitesToImport)
            End If

            For Each worksiteName In toImport
                ' AddNew followed by EndEdit adds each name to the table as a new row, and the
                ' RowChanging handler sees it.
                Dim row = Me.WorksitesDataView.AddNew()
                row.Item("Name") = worksiteName
                row.EndEdit()
            Next
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            Mouse.OverrideCursor = Nothing
            Me.IsHitTestVisible = True
        End Try
    End Sub

#End Region


    Private Async Sub BtnConfirmer_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Me.Validate()

            ' Disables the window while the save is awaited so that a second click does nothing;
            ' Finally re-enables it, which matters when the save fails and the window stays open.
            Me.IsEnabled = False

            Me.WorksitesDataView.Table.AcceptChanges()
            Await Database.Worksites.Update(Me.WorksitesDataView.Table)

            ' Reached only after Update completes; on an exception the dialog stays open and the
            ' message is shown instead.
            Me.DialogResult = True
            Me.Close()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            Me.IsEnabled = True
        End Try
    End Sub
End Class
End Namespace
