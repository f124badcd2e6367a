' Dialog that edits the machine list in a DataGrid bound to MachinesDataView, with Contractors and
' Supervisors as pick lists. Rows whose ID is filled in belong to machines named in the log. Their
' name cannot be edited, and they cannot be removed with the Delete key or the context menu. Rows
' without an ID can be deleted. A committed row with an empty name is removed. Enter, right-click
' and row-header clicks set _ignoreNextFocus so that these actions do not open a cell editor.
' Cancelling returns _refreshMainWindowOnClose as the dialog result.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.WPF

Namespace Management
Public Class WndMachines
	Inherits DialogWindow
	Implements System.ComponentModel.INotifyPropertyChanged

	Private _machinesDataView As DataView
	Private _contractors As New List(Of LabeledItem(Of Long?))
	Private _supervisors As New List(Of LabeledItem(Of Long?))
	''' <summary>
	''' Becomes True once the hidden-machines dialog returns True; cancelling this window then still
	''' reports True.
	''' </summary>
	Private _refreshMainWindowOnClose As Boolean = False

	Public ReadOnly Property MachinesDataView As DataView
		Get
			Return Me._machinesDataView
		End Get
	End Property

	Public ReadOnly Property Contractors As List(Of LabeledItem(Of Long?))
		Get
			Return Me._contractors
		End Get
	End Property

	Public ReadOnly Property Supervisors As List(Of LabeledItem(Of Long?))
		Get
			Return Me._supervisors
		End Get
	End Property

	Private Sub Validate()
		' Names are trimmed before grouping, so "Press" and "Press " count as duplicates; only the
		' first duplicate group is reported.
		Dim duplicates = Me.MachinesDataView.OfType(Of DataRowView).GroupBy(Function(r) r("Name").ToString.Trim).ToList.Where(Function(g) g.Count > 1)
		If duplicates.Any Then
			Dim duplicateNames = duplicates.First.Select(Function(r) r("Name").ToString.Trim).Distinct
			Throw New ApplicationException(My.Resources.ImpossibleDAvoirPlusieursMachinesAvecLeMêmeNom & vbNewLine & String.Join(", ", duplicateNames))
		End If
	End Sub

	Public Sub CommitNewRowIfNeeded()
		If Me.dataGrid IsNot Nothing Then
			' Commits the whole current row and leaves edit mode; this is skipped if the grid has
			' not been created yet.
			Me.dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
		End If
	End Sub
	Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
		' False unless hidden machines were changed, in which case the owner is told to refresh.
		Me.DialogResult = Me._refreshMainWindowOnClose
		Me.Close()
	End Sub
	Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

	Private Sub WndMachines_OnLoaded(sender As Object, e As RoutedEventArgs)
		Me.RefreshDataTable()
	End Sub

	''' <summary>
	''' Searches depth first and returns the first descendant of type T, going into a child's
	''' subtree before moving to its next sibling; returns Nothing when there is no match.
	''' </summary>
	Private Function GetFirstChildByType(Of T As DependencyObject)(prop As System.Windows.DependencyObject) As T
		For i As Integer = 0 To Windows.Media.VisualTreeHelper.GetChildrenCount(prop) - 1
			Dim child As System.Windows.DependencyObject = Windows.Media.VisualTreeHelper.GetChild(prop, i)

			If child Is Nothing Then
				Continue For
			End If

			Dim correctlyTyped As T = TryCast(child, T)

			If correctlyTyped IsNot Nothing Then
				Return correctlyTyped
			Else
				Dim descendent As T = GetFirstChildByType(Of T)(child)

				If descendent IsNot Nothing Then
					Return descendent
				End If
			End If
		Next

		Return Nothing
	End Function

	Private Sub DataGrid_OnRowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs)
		If e.EditAction = DataGridEditAction.Commit AndAlso TypeOf e.Row.DataContext Is DataRowView Then
			Dim row As DataRowView = DirectCast(e.Row.DataContext, DataRowView)
			Dim rowName = row("Name")
			' Committing a row with no name removes it instead of keeping an unnamed machine.
			If IsDBNull(rowName) OrElse String.IsNullOrEmpty(rowName) Then
				row.Delete()
			End If
		End If
	End Sub

	Private Sub DataGrid_OnPreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
		If e.Key = Input.Key.Enter Then
			Me._ignoreNextFocus = True
		End If
	End Sub

	Private Sub DataGrid_OnPreviewMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
		If e.ClickCount = 1 Then
			Me._ignoreNextFocus = True
		End If
	End Sub

	Private Sub DataGrid_OnBeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
		' A row's ID is filled in by LoadDataTable only when its name occurs in the log.
		If e.Column.Equals(Me.clmName) AndAlso Not IsDBNull(e.Row.Item("ID")) Then
			'Empêcher de changer le nom d'une machine existante parce que ça briserait les logs
			'On devrait avoir à masquer la machine et en créer une nouvelle
			e.Cancel = True
		End If
	End Sub

	Private Sub RowHeader_OnClick(sender As Object, e As RoutedEventArgs)
		Me._ignoreNextFocus = True
	End Sub

	Private Sub MenuItemDelete_OnClick(sender As Object, e As RoutedEventArgs)
		' The selection is copied first because deleting rows changes SelectedItems during the
		' loop; rows with an ID are skipped.
		For Each row As DataRowView In Me.dataGrid.SelectedItems.OfType(Of DataRowView).ToList
			If String.IsNullOrEmpty(row("ID").ToString) Then
				row.Delete()
			End If
		Next
	End Sub

	Private Sub DataGrid_OnPreviewCanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		' Handling the preview when any selected row has an ID keeps the grid's own handler from
		' enabling DeleteCommand, so the Delete key removes nothing.
		If e.Command?.Equals(DataGrid.DeleteCommand) Then
			For Each row In Me.dataGrid.SelectedItems.OfType(Of DataRowView)
				If Not String.IsNullOrEmpty(row("ID").ToString) Then
					e.Handled = True
					Return
				End If
			Next
		End If
	End Sub

	Private Sub MenuItemDelete_OnIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
		For Each row As DataRowView In Me.dataGrid.SelectedItems.OfType(Of DataRowView).ToList
			' The menu is disabled as soon as one selected row has a non-empty ID, and enabled
			' only when none do.
			If Not IsDBNull(row("ID")) AndAlso Not String.IsNullOrEmpty(row("ID")) Then
				DirectCast(sender, MenuItem).IsEnabled = False
				Return
			End If
		Next
		DirectCast(sender, MenuItem).IsEnabled = True
	End Sub

	Private Sub BtnHiddenMachines_OnClick(sender As Object, e As RoutedEventArgs)
		Dim hiddenMachinesWindow As New WndHiddenMachines With {.Owner = Me}
		' The hidden set is saved by that window, so a later cancel here still has the owner refresh.
		If hiddenMachinesWindow.ShowDialog() Then Me._refreshMainWindowOnClose = True
	End Sub
End Class
End Namespace
