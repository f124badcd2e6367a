' Edits the operator list in a WPF dialog, binding a grid to a DataView of the operators table and
' to a contractor list, both published through PropertyChanged once loaded. Grid events make a
' focused cell enter edit mode at once, unless that focus follows Enter, a single right-click or a
' row header click. Rows committed without a name are deleted. Names can be imported from machine
' log events. Confirm checks that names are unique, then writes the table back through the
' database layer.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports EvneTia

Namespace Management
Public Class WndOperators
    Inherits WPF.DialogWindow
    Implements INotifyPropertyChanged

    Private _operatorsDataView As DataView
    Private _contractors As List(Of Contractor)
    Private _refreshMainWindowOnClose As Boolean = False

    Public ReadOnly Property OperatorsDataView As DataView
        Get
            Return Me._operatorsDataView
        End Get
    End Property

    Public ReadOnly Property Contractors As List(Of Contractor)
        Get
            Return Me._contractors
        End Get
    End Property

    Private Sub Validate()
        ' The pending row edit is committed first so a row still being typed takes part in the
        ' duplicate check.
        Me.CommitNewRowIfNeeded()
        ' Names are compared exactly, so "Ana" and "ana" both pass here, unlike the trimmed,
        ' case-insensitive comparison used by the import.
        If Me.OperatorsDataView.OfType(Of DataRowView)().GroupBy(Function(d) d("Name").ToString()).Any(Function(g) g.Count > 1) Then Throw New ApplicationException(My.Resources.OperatorsUniqueName)
    End Sub

    Public Sub CommitNewRowIfNeeded()
        dataGrid?.CommitEdit(DataGridEditingUnit.Row, True)
    End Sub

    Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
        ' Cancel saves nothing; the result comes from the flag, which starts False.
        Me.DialogResult = Me._refreshMainWindowOnClose
        Me.Close()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub WndOperators_OnLoaded(sender As Object, e As RoutedEventArgs)
        Me.RefreshDataTable()
    End Sub

    ''' <summary>
    ''' Searches depth-first, testing each child before its descendants, and returns Nothing when no
    ''' descendant is of type T.
    ''' </summary>
    Private Function GetFirstChildByType(Of T As DependencyObject)(prop As DependencyObject) As T
        For i = 0 To VisualTreeHelper.GetChildrenCount(prop) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(prop, i)
            If child IsNot Nothing Then
                Dim result As T = TryCast(child, T)
                If result IsNot Nothing Then Return result
                result = Me.GetFirstChildByType(Of T)(child)
                If result IsNot Nothing Then Return result
            End If
        Next
        Return Nothing
    End Function

    Private Sub DataGrid_OnRowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs)
        If e.EditAction = DataGridEditAction.Commit AndAlso TypeOf e.Row.DataContext Is DataRowView Then
            Dim row As DataRowView = CType(e.Row.DataContext, DataRowView)
            Dim name As Object = row("Name")
            ' A committed row whose name is DBNull or empty is deleted, so blank rows added in the
            ' grid are not kept.
            If IsDBNull(name) OrElse String.IsNullOrEmpty(CStr(name)) Then row.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Set by Enter, a single right-click or a row header click so the next cell focus does not
    ''' start editing; every CellGotFocus call clears it.
    ''' </summary>
    Private _ignoreNextFocus As Boolean = False

    Private Sub DataGrid_OnPreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Then Me._ignoreNextFocus = True
    End Sub

    Private Sub DataGrid_OnPreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 1 Then Me._ignoreNextFocus = True
    End Sub

    Private Sub RowHeader_OnClick(sender As Object, e As RoutedEventArgs)
        Me._ignoreNextFocus = True
    End Sub

#Region "Context Menu"

    Private Sub BtnShowQRCode_OnClick(sender As Object, e As RoutedEventArgs)
        ' Rows named A and B give the text "operateur:A|B".
        Dim names As IEnumerable(Of Object) = Me._operatorsDataView.OfType(Of DataRowView)().[Select](Function(d) d("name"))
        QRCodeManager.ShowQRCodeWindow("operateur:" & String.Join("|", names), Me)
    End Sub

    Private Sub MenuItemDelete_OnClick(sender As Object, e As RoutedEventArgs)
        ' The selection is copied with ToList before rows are deleted, because deleting rows
        ' changes SelectedItems.
        For Each dataRow As DataRowView In Me.dataGrid.SelectedItems.OfType(Of DataRowView)().ToList()
            dataRow.Delete()
        Next
    End Sub
#End Region

    Private Async Sub RefreshDataTable()
        ' Missing or unset database exceptions are caught silently, which leaves the view and
        ' contractors unset; other application errors are shown as a message.
        Try
            Dim table As DataTable = Await EvneTia.SQLite.Database.Operators.QueryDataTable()
            ' Any row whose values are all DBNull is deleted as it changes, unless it is already
            ' deleted.
            AddHandler table.RowChanging, Sub(o, args)
                                              If args.Row.RowState <> DataRowState.Deleted AndAlso args.Row.ItemArray.All(Function(i) IsDBNull(i)) Then args.Row.Delete()
                                          End Sub
            Me._operatorsDataView = table.DefaultView
            ' Bindings refresh only after this event, since the field has no setter that notifies.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OperatorsDataView"))
            Me._contractors = Await EvneTia.SQLite.Database.Contractors.Query()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Contractors"))
        Catch ex As EvneTia.SQLite.Database.DatabaseMissingException
        Catch ex As EvneTia.SQLite.Database.DatabaseNotSetException
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    Private Async Sub DataGrid_CellGotFocus(sender As Object, e As RoutedEventArgs)
        If TypeOf e.OriginalSource Is DataGridCell AndAlso Not Me._ignoreNextFocus Then
            dataGrid.BeginEdit(e)
            ' Yielding briefly lets the cell build its editing content before the search for its
            ' control.
            Await Task.Delay(1)
            Dim dataGridContent As Control = Me.GetFirstChildByType(Of Control)(TryCast(e.OriginalSource, DataGridCell))
            If dataGridContent IsNot Nothing Then
                dataGridContent.Focus()
                If TypeOf dataGridContent Is ComboBox Then
                    CType(dataGridContent, ComboBox).IsDropDownOpen = True
                ElseIf TypeOf dataGridContent Is CheckBox Then
                    ' A single focus on a check box cell both starts editing and flips the value.
                    CType(dataGridContent, CheckBox).IsChecked = Not CType(dataGridContent, CheckBox).IsChecked
                End If
            End If
        End If
        Me._ignoreNextFocus = False
    End Sub

    Private Async Sub BtnImportMachineOperators_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Me.IsHitTestVisible = False
            Mouse.OverrideCursor = Cursors.Wait
            ' Duplicate names abort the import before any log is read.
            Me.Validate()

            Dim machines As List(Of LogMachine) = Await EvneTia.SQLite.Database.QueryLogMachines()
            Dim operators As New List(Of String)()
            For Each machine As LogMachine In machines
                For Each logEvent As ValvobexLogEvent In EvneTia.SQLite.Database.QueryValvobexLogEvents(machine)
                    ' Names are deduplicated after trimming and lowercasing, keeping the first
                    ' spelling trimmed, so " Ana" then "ana" adds only "Ana".
                    If Not String.IsNullOrEmpty(logEvent.Operator) AndAlso Not operators.Any(Function([operator]) [operator].ToLower().Trim() = If(logEvent.Operator, "").ToLower().Trim()) Then
                        operators.Add(logEvent.Operator.Trim())
                    End If
                Next
            Next
            ' Names already in the view are dropped, using the same trimmed, case-insensitive
            ' comparison.
            Dim operatorsToAdd As List(Of String) = operators.Where(Function([operator]) Not Me.OperatorsDataView.OfType(Of DataRowView)().Any(Function(r) r("Name").tolower().trim() = [operator].ToLower().Trim())).ToList()

            If Not operatorsToAdd.Any() Then Throw New ApplicationException(My.Resources.NoOperatorsToImport)

            For Each [operator] As String In operatorsToAdd
                Dim row As DataRowView = Me.OperatorsDataView.AddNew()
                row("Name") = [operator]
                ' EndEdit commits each new row into the underlying table.
                row.EndEdit()
            Next

        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            ' Cursor and hit testing are restored on every path, including errors.
            Mouse.OverrideCursor = Nothing
            Me.IsHitTestVisible = True
        End Try
    End Sub

    Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Me.Validate()
            Me.IsEnabled = False
            ' AcceptChanges removes deleted rows and marks the others Unchanged before the table
            ' is passed to Update.
            Me.OperatorsDataView.Table.AcceptChanges()
            Await EvneTia.SQLite.Database.Operators.Update(Me.OperatorsDataView.Table)

            ' The dialog closes only on success; after an error it stays open and is enabled again
            ' by the Finally block.
            Me.DialogResult = True
            Me.Close()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            Me.IsEnabled = True
        End Try
    End Sub
End Class
End Namespace
