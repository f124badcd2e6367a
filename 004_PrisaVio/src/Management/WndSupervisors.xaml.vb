' Lets the user browse, add, edit and delete supervisor rows, then write the whole table back to
' the database in one step. On load, the rows are queried into a DataTable, and its default view,
' sorted by Name, becomes the bound list. A selected row drives the editing buttons. New, Edit,
' Save and Cancel each put the row into or out of edit mode and then re-announce IsEditing.
' Confirm sends the table to Supervisors.Update, and the window refuses to close while a row is
' still being edited.
Imports System.ComponentModel
Imports System.Windows
Imports EvneTia.SQLite.Database
Imports PrisaVio.WPF

Namespace Management
Public Class WndSupervisors
    Inherits DialogWindow
    Implements INotifyPropertyChanged

    Private _supervisorsDataView As DataView
    Private _selectedSupervisor As DataRowView

    Public Property SupervisorsDataView As DataView
        Get
            Return _supervisorsDataView
        End Get
        Set
            _supervisorsDataView = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SupervisorsDataView)))
        End Set
    End Property
    Public Property SelectedSupervisor As DataRowView
        Get
            Return _selectedSupervisor
        End Get
        Set
            _selectedSupervisor = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedSupervisor)))
        End Set
    End Property

    ''' <summary>
    ''' Comes from the selected row's own edit state, and is False when nothing is selected. The
    ''' SelectedSupervisor setter does not announce it, so every handler that changes edit state
    ''' raises it by hand.
    ''' </summary>
    Public ReadOnly Property IsEditing As Boolean
        Get
            Return If(_selectedSupervisor?.IsEdit, False)
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub BtnNewSupervisor_OnClick(sender As Object, e As RoutedEventArgs)
        ' AddNew returns a new row that is already in edit mode, so the form starts out editing
        ' it.
        SelectedSupervisor = SupervisorsDataView.AddNew()
        txtName.Focus()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
    End Sub
    Private Sub BtnEditSupervisor_OnClick(sender As Object, e As RoutedEventArgs)
        SelectedSupervisor.BeginEdit()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
    End Sub
    Private Sub BtnDeleteSupervisor_OnClick(sender As Object, e As RoutedEventArgs)
        ' Any answer other than No goes ahead with the delete.
        If MessageBox.Show(Me, My.Resources.SupervisorDeleteConfirmation, My.Resources.Delete, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No Then
            SelectedSupervisor.Delete()
            ' Moves the selection to the first remaining row in Name order, or to Nothing if the
            ' list is now empty.
            SelectedSupervisor = SupervisorsDataView.OfType(Of DataRowView)().FirstOrDefault()
        End If
    End Sub
    Private Sub BtnSaveEdit_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            If String.IsNullOrEmpty(txtName.Text) Then Throw New ApplicationException(My.Resources.MustSpecifyName)
            ' Compares the selected row's Name with every other row in the view, so saving a row
            ' under its own unchanged name is not treated as a duplicate.
            If _supervisorsDataView.OfType(Of DataRowView)().Except({SelectedSupervisor}).Any(Function(s) s("Name").ToString() = SelectedSupervisor("Name").ToString()) Then
                Throw New ApplicationException(My.Resources.SupervisorSameNameExists)
            End If

            Dim supervisor = SelectedSupervisor
            supervisor.EndEdit()
            ' Clearing the selection and then restoring the same row makes the setter raise two
            ' real changes, so bindings read the committed values again.
            SelectedSupervisor = Nothing
            SelectedSupervisor = supervisor
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        End Try
    End Sub
    Private Sub BtnCancelEdit_OnClick(sender As Object, e As RoutedEventArgs)
        SelectedSupervisor.CancelEdit()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
    End Sub
    Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub WndSupervisors_OnClosing(sender As Object, e As CancelEventArgs)
        ' Cancelling here keeps the window open while a row is still being edited.
        If SelectedSupervisor?.IsEdit = True Then
            e.Cancel = True
        End If
    End Sub

    Private Async Sub WndSupervisors_OnLoaded(sender As Object, e As RoutedEventArgs)
        Try
            Dim dt As DataTable = Await Supervisors.QueryDataTable
            Me.SupervisorsDataView = dt.DefaultView

            Me.SupervisorsDataView.Sort = "Name"
            Me.SelectedSupervisor = Me.SupervisorsDataView.OfType(Of DataRowView)().FirstOrDefault()
        Catch ex As DatabaseMissingException
        Catch ex As DatabaseNotSetException
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Disabling the window while the update is awaited stops a second click from starting
            ' another save; the Finally block turns it back on.
            IsEnabled = False

            SupervisorsDataView.Table.AcceptChanges()
            Await Supervisors.Update(SupervisorsDataView.Table)

            DialogResult = True
            Close()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            IsEnabled = True
        End Try
    End Sub

End Class
End Namespace
