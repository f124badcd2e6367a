' Lists each machine returned by the log database with a checkbox marking whether it is hidden,
' and saves the checked set when confirmed. On load, RefreshDataTable runs LoadDataTable on a
' worker thread, stores the table's DataView and raises PropertyChanged so that bindings to
' MachinesDataView refresh. A shared flag, _ignoreNextFocus, lets one click on a cell start
' editing and toggle its checkbox, except when the focus comes from Enter, a right-click or a
' row-header click. Confirming builds the hidden list from the checked rows and replaces the
' stored list with it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.WPF

Namespace Management

    Public Class WndHiddenMachines
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Stays Nothing until RefreshDataTable finishes loading; the grid reads it through
        ''' MachinesDataView.
        ''' </summary>
        Private _machinesDataView As DataView

        Public ReadOnly Property MachinesDataView As DataView
            Get
                Return Me._machinesDataView
            End Get
        End Property

        Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = False
            Me.Close()
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub WndHiddenMachines_OnLoaded(sender As Object, e As RoutedEventArgs)
            Me.RefreshDataTable()
        End Sub

        Private Async Sub RefreshDataTable()
            Try
                ' The Await resumes on the window's thread, so the field is set and
                ' PropertyChanged is raised there, not on the worker thread.
                Dim dt As DataTable = Await Task.Run(AddressOf LoadDataTable)

                Me._machinesDataView = dt.DefaultView
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MachinesDataView)))
            Catch exception As Database.DatabaseMissingException
            Catch exception As Database.DatabaseNotSetException
            Catch exception As ApplicationException
                ' Only ApplicationException reaches this message box; the two database exceptions
                ' above are caught with no action, which leaves MachinesDataView unset.
                MessageBox.Show(Me, exception.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch exception As Exception
                WndUnexpectedException.Show(exception, Me)
            Finally
                ' Hides the progress indicator whether loading succeeded or failed.
                Me.CircularProgressBar.Visibility = Visibility.Collapsed
            End Try
        End Sub

        Private Async Function LoadDataTable() As Task(Of DataTable)
            Dim dt As New DataTable
            dt.Columns.Add("MachineName", GetType(String))
            dt.Columns.Add("MachineID", GetType(String))
            dt.Columns.Add("IsHidden", GetType(Boolean))

            Dim machines As List(Of LogMachine) = Await Database.QueryLogMachines()
            Dim hiddenMachines As List(Of HiddenMachine) = Await Database.HiddenMachines.Query()
            For Each m As LogMachine In machines
                Dim dr As DataRow = dt.NewRow
                dr("MachineName") = m.Name
                dr("MachineID") = m.ID

                ' A row is marked hidden only when a stored entry matches both name and ID; a
                ' machine "A" with ID "1" stays unchecked if the stored entry is "A" with ID "2".
                dr("IsHidden") = hiddenMachines.Any(Function(hm As HiddenMachine) hm.MachineName = m.Name AndAlso hm.MachineID = m.ID)
                dt.Rows.Add(dr)
            Next
            Return dt
        End Function

        ''' <summary>
        ''' Set by Enter, a single right-click or a row-header click, and cleared by the next
        ''' CellGotFocus, so those gestures don't start editing or toggle a checkbox.
        ''' </summary>
        Private _ignoreNextFocus As Boolean = False

        ''' <summary>
        ''' Depth-first search of the visual tree: each child is tested before its own descendants,
        ''' and the first match in child order is returned, or Nothing if none matches.
        ''' </summary>
        Private Function GetFirstChildByType(Of T As DependencyObject)(prop As DependencyObject) As T
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(prop) - 1
                Dim depObj As DependencyObject = VisualTreeHelper.GetChild(prop, i)
                If depObj Is Nothing Then Continue For
                Dim result As T = TryCast(depObj, T)
                If result IsNot Nothing Then Return result
                result = GetFirstChildByType(Of T)(depObj)
                If result IsNot Nothing Then Return result
            Next
            Return Nothing
        End Function

        Private Sub DataGrid_OnPreviewKeyDown(sender As Object, e As KeyEventArgs)
            If e.Key = Key.Enter Then
                Me._ignoreNextFocus = True
            End If
        End Sub

        Private Sub DataGrid_OnPreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
            If e.ClickCount = 1 Then
                Me._ignoreNextFocus = True
            End If
        End Sub

        Private Sub RowHeader_OnClick(sender As Object, e As RoutedEventArgs)
            Me._ignoreNextFocus = True
        End Sub

        ''' <summary>
        ''' A single click on a cell begins editing and then acts on the cell's first control, so a
        ''' checkbox flips with one click instead of two.
        ''' </summary>
        Private Async Sub DataGrid_CellGotFocus(sender As Object, e As RoutedEventArgs)
            If TypeOf e.OriginalSource Is DataGridCell AndAlso Not Me._ignoreNextFocus Then
                Me.dataGrid.BeginEdit(e)

                ' code that helps if checkbox not changed on dbl-click, source: '[Silver light] Automatic complete edit for DataGrid CheckBoxColumn when clicked inside the cell but not on check box (outside)' on Stackoverlow
                Await Task.Delay(1)
                ' The short delay above yields to the dispatcher before the cell is searched,
                ' giving the editing control a chance to exist after BeginEdit.
                Dim control As Control = GetFirstChildByType(Of Control)(TryCast(e.OriginalSource, DataGridCell))
                If control IsNot Nothing Then
                    control.Focus()
                    If TypeOf control Is ComboBox Then
                        DirectCast(control, ComboBox).IsDropDownOpen = True
                    ElseIf TypeOf control Is System.Windows.Controls.CheckBox Then
                        TryCast(control, System.Windows.Controls.CheckBox).IsChecked = Not TryCast(control, System.Windows.Controls.CheckBox).IsChecked
                    End If
                End If
            End If
            ' Cleared on every focus event, so a suppressing gesture affects only the next cell
            ' focus.
            Me._ignoreNextFocus = False
        End Sub

        Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
            Try
                Me.IsEnabled = False
                Dim hiddenMachines As New List(Of HiddenMachine)
                For Each drv As DataRowView In Me.MachinesDataView
                    If CBool(drv("IsHidden")) Then
                        Dim name As String = drv("MachineName").ToString
                        Dim id As String = drv("MachineID").ToString

                        hiddenMachines.Add(New HiddenMachine(name, id))
                    End If
                Next
                ' Replaces the whole stored list; if no row is checked, an empty list is passed.
                Await Database.HiddenMachines.DeleteAllThenAdd(hiddenMachines)
                Me.DialogResult = True
                Me.Close()
            Catch exception As ApplicationException
                MessageBox.Show(Me, exception.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch exception As Exception
                WndUnexpectedException.Show(exception, Me)
            Finally
                Me.IsEnabled = True
            End Try
        End Sub

    End Class

End Namespace
