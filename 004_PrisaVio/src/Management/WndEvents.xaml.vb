' Lets the user edit a list of named events, each marked paid, unpaid or to be determined, in a
' grid bound to a DataView loaded from the database when the window loads. Validate, which first
' commits the grid's pending row edit, rejects duplicate names before every save or import. The
' save and apply actions write the table back through the database layer. The _ignoreNextFocus
' flag, set by Enter, right-click and row-header clicks, stops the next cell focus from opening an
' editor. Cell focus otherwise starts editing at once, opens combo boxes and toggles check boxes
' in one click.
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports Microsoft.Web.WebView2.Core
Imports NetTopologySuite.IO
Imports System.Data
Imports EvneTia
Imports EvneTia.SQLite
Imports EvneTia.SQLite.Database
Imports System.Threading.Tasks
Imports PrisaVio.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Data
Imports System.Windows.Input

Namespace Management
Public Class WndEvents : Inherits DialogWindow : Implements INotifyPropertyChanged

#Region "Properties"

    ''' <summary>
    ''' Choices for the paid column: Nothing means to be determined, which matches the DBNull that
    ''' imported rows get for IsPaid.
    ''' </summary>
    Public ReadOnly Property PaidTypes As New List(Of LabeledItem(Of Boolean?)) From {
            New LabeledItem(Of Boolean?)(Nothing, My.Resources.ToBeDetermined),
            New LabeledItem(Of Boolean?)(True, My.Resources.Paid),
            New LabeledItem(Of Boolean?)(False, My.Resources.Unpaid)
        }

    ''' <summary>
    ''' Stays Nothing until RefreshDataTable succeeds, so code reading EventsDataView before the
    ''' window has loaded sees no view.
    ''' </summary>
    Private _eventsDataView As DataView

    Public ReadOnly Property EventsDataView As DataView
        Get
            Return _eventsDataView
        End Get
    End Property

    ''' <summary>
    ''' Set only after the paid/unpaid defaults have been applied, so that even cancelling the
    ''' window reports True to the caller.
    ''' </summary>
    Private _refreshMainWindowOnClose As Boolean = False

#End Region ' Properties

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Throws ApplicationException; the button handlers catch it and show its message without
    ''' saving.
    ''' </summary>
    Private Sub Validate()
        'Make sure we commit any open row so we don't miss any value.
        CommitNewRowIfNeeded()

        'Make sure the user has not input the same event more than once.
        Dim groupedByName = EventsDataView.OfType(Of DataRowView).GroupBy(Function(r) r("Name").ToString.ToLower.Trim).ToList
        ' Names are compared lower-cased and trimmed, so "Rain" and " rain " fall in one group.
        Dim groupsWithDuplicates = groupedByName.Where(Function(g) g.Count > 1)
        If groupsWithDuplicates.Any Then
            ' Only the first duplicated group is reported; its trimmed spellings are made distinct
            ' by case, so the example above shows "Rain, rain".
            Dim duplicates = groupsWithDuplicates.First.Select(Function(r) r("Name").ToString.Trim).Distinct
            Throw New ApplicationException(My.Resources.EventsUniqueName & vbNewLine & String.Join(", ", duplicates))
        End If
    End Sub

    Public Sub CommitNewRowIfNeeded()
        'Make sure we commit changes to the grid. Closing the window after modifying the first
        'row will not commit the values if we don't force it.
        If dataGrid IsNot Nothing Then dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
    End Sub

    Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
        ' Cancelling still returns True when an apply has already changed data, so the caller
        ' knows to refresh.
        DialogResult = _refreshMainWindowOnClose
        Close()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub WndEvents_OnLoaded(sender As Object, e As RoutedEventArgs)
        RefreshDataTable()
    End Sub

    ''' <summary>
    ''' Depth-first search that tests each child before its descendants and returns the first match,
    ''' or Nothing if none is found.
    ''' </summary>
    Private Function GetFirstChildByType(Of T As DependencyObject)(prop As DependencyObject) As T
        For i = 0 To VisualTreeHelper.GetChildrenCount(prop) - 1
            Dim child = VisualTreeHelper.GetChild(prop, i)
            If Not child Is Nothing Then
                Dim correctlyTyped = TryCast(child, T)
                If Not correctlyTyped Is Nothing Then
                    Return correctlyTyped
                End If

                Dim descendent = GetFirstChildByType(Of T)(child)
                If Not descendent Is Nothing Then
                    Return descendent
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A committed row with a null or empty name is deleted, so a new row opened only by clicking
    ''' is not kept.
    ''' </summary>
    Private Sub DataGrid_OnRowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs)
        'If we have a new row and the name is empty when we commit the row, remove it because obviously we
        'did not want to add a new row, it happened accidentally
        If e.EditAction = DataGridEditAction.Commit AndAlso
            TypeOf e.Row.DataContext Is DataRowView Then
            Dim row = DirectCast(e.Row.DataContext, DataRowView)
            Dim name = row("Name")
            If IsDBNull(name) OrElse String.IsNullOrEmpty(CStr(name)) Then
                row.Delete()
            End If
        End If
    End Sub

    'Temp work around to a bug: It seems the EndEdit binding does not work for the combo box since it's
    'data bounds to Relations (DataView object)... https://connect.microsoft.com/VisualStudio/feedback/details/740156/datagrid-combobox-lost-selecteditem-when-complete-edit

    Private Sub DataGrid_OnPreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter moves the selection, and the focus this causes must not open an editor in the next
        ' cell.
        If e.Key = Key.Enter Then _ignoreNextFocus = True
    End Sub
    Private Sub DataGrid_OnPreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 1 Then _ignoreNextFocus = True
    End Sub

    ''' <summary>
    ''' Read and cleared by DataGrid_CellGotFocus; each focus event uses up the flag whether or not
    ''' it applied.
    ''' </summary>
    Private _ignoreNextFocus As Boolean = False
    Private Sub RowHeader_OnClick(sender As Object, e As RoutedEventArgs)
        _ignoreNextFocus = True
    End Sub

    Private Sub BtnShowQRCode_OnClick(sender As Object, e As RoutedEventArgs)
        Dim events = _eventsDataView.OfType(Of DataRowView).Select(Function(d) d("Name"))
        ' The payload is the prefix followed by the names joined with "|", for example
        ' "type_travail:A|B" for events A and B.
        QRCodeManager.ShowQRCodeWindow("type_travail:" & String.Join("|", events), Me)
    End Sub

    Private Sub MenuItemDelete_OnClick(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The selection is copied first because deleting rows changes SelectedItems during the
        ' loop.
        For Each row In dataGrid.SelectedItems.OfType(Of DataRowView).ToList
            row.Delete()
        Next
    End Sub

    Private Async Sub RefreshDataTable()
        Try
            Dim table = Await Database.Events.QueryDataTable()
            ' New rows start with IsFlagged set to False instead of DBNull.
            AddHandler table.TableNewRow, Sub(sender, args)
                                              args.Row("IsFlagged") = False
                                          End Sub
            AddHandler table.RowChanging, Sub(o, args)
                                              ' A changing row whose every column is DBNull is
                                              ' deleted; rows that are already deleted are
                                              ' skipped.
                                              If args.Row.RowState <> DataRowState.Deleted Then
                                                  If args.Row.ItemArray.All(Function(i) IsDBNull(i)) Then
                                                      args.Row.Delete()
                                                  End If
                                              End If
                                          End Sub
            _eventsDataView = table.DefaultView
            ' Notifies the bindings, since the view is replaced rather than changed in place.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EventsDataView"))
        Catch ex As Database.DatabaseMissingException
        Catch ex As Database.DatabaseNotSetException
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    Private Async Sub DataGrid_CellGotFocus(sender As Object, e As RoutedEventArgs)
        ' An editor opens only for a cell-level focus that did not follow Enter, a right-click or
        ' a row-header click.
        If TypeOf e.OriginalSource Is DataGridCell AndAlso Not _ignoreNextFocus Then
            dataGrid.BeginEdit(e)
            ' Yields one turn so the grid can build the cell's editing content before it is
            ' searched for a control.
            Await Task.Delay(1)
            Dim focusedControl = GetFirstChildByType(Of Control)(TryCast(e.OriginalSource, DataGridCell))
            If focusedControl IsNot Nothing Then
                focusedControl.Focus()
                If TypeOf focusedControl Is ComboBox Then
                    DirectCast(focusedControl, ComboBox).IsDropDownOpen = True
                ElseIf TypeOf focusedControl Is CheckBox Then
                    Dim checkBox = DirectCast(focusedControl, CheckBox)
                    ' A check box is toggled here so that one click both enters edit mode and
                    ' flips its value.
                    checkBox.IsChecked = Not DirectCast(focusedControl, CheckBox).IsChecked
                End If
            End If
        End If
        ' Cleared on every path so the flag affects only the focus event right after it was set.
        _ignoreNextFocus = False
    End Sub

    Private Async Sub BtnApplyPaidUnpaid_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Validate()
            IsEnabled = False
            ' Changes are saved before the apply task runs, so the task sees the current events.
            Await SaveChanges()
            Dim applyTask As New ApplyEventsPaidUnpaidDefaultValuesTask(Me)
            Await applyTask.Execute()
            ' Set only after the task finishes, so a cancel or error leaves the flag unchanged.
            _refreshMainWindowOnClose = True
            MessageBox.Show(Me, My.Resources.OperationCompleted, Title, MessageBoxButton.OK, MessageBoxImage.Information)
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

    Private Async Sub BtnImportMachineEvents_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Hit testing, not IsEnabled, blocks the user while the wait cursor is shown during
            ' the queries.
            IsHitTestVisible = False
            Mouse.OverrideCursor = Cursors.Wait
            ' Validation comes first so imported names are matched against a list that has no
            ' duplicates.
            Validate()
            Dim machines = Await Database.QueryLogMachines()
            Dim eventTypes As New List(Of String)
            For Each machine In machines
                Dim logEvents = Database.QueryValvobexLogEvents(machine)
                For Each logEvent In logEvents
                    ' Log types are deduplicated ignoring case and surrounding spaces; the first
                    ' spelling seen is kept, and a null type is skipped.
                    If logEvent.EventType IsNot Nothing AndAlso Not eventTypes.Any(Function(eventType) eventType.ToLower.Trim = logEvent.EventType.ToLower.Trim) Then
                        eventTypes.Add(logEvent.EventType)
                    End If
                Next
            Next

            ' Keeps only log types whose trimmed, lower-cased name is not already in the grid.
            Dim newEventTypes = eventTypes.Where(Function(eventType)
                                                     Return Not EventsDataView.OfType(Of DataRowView).Any(Function(r) r("Name").tolower.trim = eventType.ToLower.Trim)
                                                 End Function).ToList
            If Not newEventTypes.Any Then
                ' Reported through the ApplicationException handler below as an information
                ' message.
                Throw New ApplicationException(My.Resources.NoEventsToImport)
            End If

            For Each eventType In newEventTypes
                ' Sentinel log names and the to-be-determined label are never added; if only these
                ' remain, nothing is added and no message appears.
                If eventType <> "VALVOBEX_NO_DATA" AndAlso eventType <> "No data" AndAlso eventType <> My.Resources.ToBeDetermined Then
                    Dim row = EventsDataView.AddNew()
                    row("Name") = eventType
                    ' IsPaid is left as DBNull, which the grid shows as the to-be-determined
                    ' choice.
                    row("IsPaid") = DBNull.Value
                    row.EndEdit()
                End If
            Next
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            Mouse.OverrideCursor = Nothing
            IsHitTestVisible = True
        End Try
    End Sub

    Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Validation runs before the window is disabled, so a duplicate error leaves the grid
            ' usable.
            Validate()
            IsEnabled = False
            Await SaveChanges()
            ' Setting DialogResult closes the dialog and tells the caller that changes were saved.
            DialogResult = True
            Close()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            IsEnabled = True
        End Try
    End Sub

    Private Async Function SaveChanges() As Task
        EventsDataView.Table.AcceptChanges()
        Await Database.Events.Update(EventsDataView.Table)
    End Function

End Class
End Namespace
