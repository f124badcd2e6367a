' Loads the machine table on a worker thread, adds every machine name found in the log that the
' table lacks, and fills the contractor and supervisor pick lists, raising PropertyChanged after
' each so the bindings pick them up. RefreshDataTable is started from the Loaded handler in the
' other part of the class. On confirm, the pending grid row is committed and the names validated
' before the table is accepted and passed to UpdateDbMachines. Cell focus opens the editor unless
' another handler has set _ignoreNextFocus.
Imports System.Windows
Imports System.Windows.Controls
Imports EvneTia.SQLite
Imports PrisaVio.WPF

Namespace Management
Partial Public Class WndMachines

	''' <summary>
	''' Set by the Enter key, right-click and row-header handlers so that the next cell focus does
	''' not start an edit; cleared after each cell focus.
	''' </summary>
	Private _ignoreNextFocus As Boolean = False

	Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
		Try
			Me.IsEnabled = False

			' The row being edited must be committed first, or its name would escape the duplicate
			' check in Validate.
			Me.CommitNewRowIfNeeded()
			Me.Validate()

			' Marks every row Unchanged and drops rows marked Deleted before the whole table is
			' handed to UpdateDbMachines.
			Me.MachinesDataView.Table.AcceptChanges()

			Await Database.UpdateDbMachines(Me.MachinesDataView.Table)

			Me.DialogResult = True
			Me.Close()
		Catch ex As ApplicationException
			MessageBox.Show(Me,
							ex.Message,
							Me.Title,
							MessageBoxButton.OK,
							MessageBoxImage.Information)
		Catch ex As Exception
			WndUnexpectedException.Show(ex, Me)
		Finally
			' Only matters when an exception was caught, since on success the window is already
			' closed.
			Me.IsEnabled = True
		End Try
	End Sub

	Private Async Sub RefreshDataTable()
		Try
			' The table is built on the thread pool; the backing field is set directly, so the
			' change notice must be raised by hand.
			Me._machinesDataView = (Await Task.Run(AddressOf LoadDataTable)).DefaultView
			RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(MachinesDataView)))
			' A blank entry with a Nothing ID comes first, so a machine can be left without a
			' contractor; the supervisor list below does the same.
			Me._contractors.Add(New LabeledItem(Of Long?)(Nothing, ""))
			For Each contractor In Await Database.Contractors.Query
				Me._contractors.Add(New LabeledItem(Of Long?)(contractor.ID, contractor.Name))
			Next
			RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Contractors)))

			Me._supervisors.Add(New LabeledItem(Of Long?)(Nothing, ""))
			For Each supervisor In Await Database.Supervisors.Query
				Me._supervisors.Add(New LabeledItem(Of Long?)(supervisor.ID, supervisor.Name))
			Next
			RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Supervisors)))
		Catch ex As Database.DatabaseMissingException
		Catch ex As Database.DatabaseNotSetException
		Catch ex As ApplicationException
			MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
		Catch ex As Exception
			WndUnexpectedException.Show(ex, Me)
		Finally
			' Runs on success and on every caught exception, including the two missing-database
			' cases that show no message.
			Me.CircularProgressBar.Visibility = Visibility.Collapsed
		End Try
	End Sub

	Private Async Function LoadDataTable() As Task(Of DataTable)
		Dim table = (Await Database.QueryDbMachinesAsDataTable())

		' ID is filled from the log, not from the machine table, and holds the distinct log IDs
		' for each name, comma-joined; log entries named "A" with IDs 3, 3 and 5 give "3,5".
		table.Columns.Add("ID", GetType(String))

		' Rows created from now on, including the log-only rows added below, start as not hidden.
		AddHandler table.TableNewRow, Sub(sender, args)
										  args.Row("Hidden") = False
									  End Sub

		Dim logMachines = Await Database.QueryLogMachines

		For Each row As DataRow In table.Rows.OfType(Of DataRow)
			Dim name = row("Name")
			row("ID") = String.Join(",", logMachines.Where(Function(m) m.Name = name).Select(Function(m) m.ID).Distinct)
			If IsDBNull(row("Hidden")) Then row("Hidden") = False
		Next

		' Any row whose values are all DBNull deletes itself when it changes.
		AddHandler table.RowChanging, Sub(o, args)
										  If args.Row.RowState <> DataRowState.Deleted Then
											  If args.Row.ItemArray.All(Function(i) IsDBNull(i)) Then
												  args.Row.Delete()
											  End If
										  End If
									  End Sub

		' A name that appears in the log but has no row gets one, so every machine in the log is
		' shown.
		For Each machine In logMachines.GroupBy(Function(m) m.Name)
			If Not table.Rows.OfType(Of DataRow).Any(Function(r) r("Name") = machine.Key) Then
				Dim r = table.NewRow
				r("Name") = machine.Key
				r("ID") = String.Join(",", machine.Select(Function(m) m.ID).Distinct)
				r("Hidden") = False
				table.Rows.Add(r)
			End If
		Next

		Return table
	End Function

	Private Async Sub DataGrid_CellGotFocus(sender As Object, e As RoutedEventArgs)
		If TypeOf e.OriginalSource Is DataGridCell AndAlso Not Me._ignoreNextFocus Then
			Me.dataGrid.BeginEdit(e)
			' Yields once so the editing template exists before it is searched for a control.
			Await Task.Delay(1)
			Dim childControl As Control = Me.GetFirstChildByType(Of Control)(TryCast(e.OriginalSource, DataGridCell))
			If childControl IsNot Nothing Then
				childControl.Focus()
				If TypeOf childControl Is ComboBox Then
					DirectCast(childControl, ComboBox).IsDropDownOpen = True
				ElseIf TypeOf childControl Is CheckBox Then
					' The click that focused the cell also toggles the box, so one click is
					' enough.
					DirectCast(childControl, CheckBox).IsChecked = Not DirectCast(childControl, CheckBox).IsChecked
				End If
			End If
		End If
		' Reset in every case, so the flag suppresses only one focus event.
		Me._ignoreNextFocus = False
	End Sub

End Class
End Namespace
