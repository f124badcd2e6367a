' Edits the contractor list in a dialog window. On load it reads the contractors table into a
' DataView sorted by name and selects the first row. The buttons add, edit and delete rows through
' DataRowView edit methods, and the database is written only when the window is confirmed. Every
' handler works on the shared view and the selected row. IsEditing reads its value from that row's
' edit state, so each handler that changes the state raises the change for it by hand.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports EvneTia.SQLite

Namespace Management
Public Class WndContractors
    Implements INotifyPropertyChanged

    Private _contractorsDataView As DataView
    Private _selectedContractor As DataRowView

    Public Property ContractorsDataView As DataView
        Get
            Return _contractorsDataView
        End Get
        Set(value As DataView)
            _contractorsDataView = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ContractorsDataView)))
        End Set
    End Property

    Public Property SelectedContractor As DataRowView
        Get
            Return _selectedContractor
        End Get
        Set(value As DataRowView)
            _selectedContractor = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedContractor)))
        End Set
    End Property

    Public ReadOnly Property IsEditing As Boolean
        Get
            ' When nothing is selected the null-conditional gives Nothing and If falls back to
            ' False, so the property is never null.
            Return If(_selectedContractor?.IsEdit, False)
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub BtnNewContractor_OnClick(sender As Object, e As RoutedEventArgs)
        ' AddNew returns a row that is already in edit mode but not yet in the table; it joins the
        ' table on EndEdit and is discarded on CancelEdit.
        SelectedContractor = ContractorsDataView.AddNew()
        txtName.Focus()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
    End Sub

    Private Sub BtnEditContractor_OnClick(sender As Object, e As RoutedEventArgs)
        SelectedContractor.BeginEdit()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
    End Sub

    Private Sub BtnDeleteContractor_OnClick(sender As Object, e As RoutedEventArgs)
        ' Only a No answer stops the deletion; the Yes and No buttons are the only ways out of
        ' this box.
        If MessageBox.Show(Me, My.Resources.ContractorDeleteConfirmation, My.Resources.Delete, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
            Return
        End If

        SelectedContractor.Delete()
        ' After the deletion the first row of the sorted view is selected; if the view is now
        ' empty, FirstOrDefault gives Nothing.
        SelectedContractor = ContractorsDataView.OfType(Of DataRowView).FirstOrDefault
    End Sub

    Private Sub BtnSaveEdit_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            If String.IsNullOrEmpty(txtName.Text) Then
                Throw New ApplicationException(My.Resources.MustSpecifyName)
            End If

            ' Except takes the edited row out of the comparison, so a row never matches itself.
            ' Names are compared exactly, so "Acme" and "acme" count as different names.
            If _contractorsDataView.OfType(Of DataRowView).Except({SelectedContractor}).Any(Function(s) (s("Name").ToString = SelectedContractor("Name").ToString)) Then
                Throw New ApplicationException(My.Resources.ContractorSameNameExists)
            End If

            Dim drv As DataRowView = SelectedContractor
            drv.EndEdit()
            ' Setting the selection to Nothing and then back hands bound controls a real change,
            ' so they read the row again after EndEdit.
            SelectedContractor = Nothing
            SelectedContractor = drv

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    Private Sub BtnCancelEdit_OnClick(sender As Object, e As RoutedEventArgs)
        SelectedContractor.CancelEdit()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
    End Sub

    Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub WndContractors_OnClosing(sender As Object, e As CancelEventArgs)
        ' Closing is blocked while a row is in edit mode; it must be saved or cancelled first.
        If If(SelectedContractor?.IsEdit, False) Then
            e.Cancel = True
        End If
    End Sub

    Private Async Sub WndContractors_OnLoaded(sender As Object, e As RoutedEventArgs)
        Try
            Dim dt = Await Database.Contractors.QueryDataTable
            ContractorsDataView = dt.DefaultView
            ContractorsDataView.Sort = "Name"
            ' Because the sort is applied first, the first row here is the first contractor by
            ' name.
            SelectedContractor = ContractorsDataView.OfType(Of DataRowView).FirstOrDefault
        Catch dbEx As Database.DatabaseMissingException
        Catch dbNsEx As Database.DatabaseNotSetException
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' The window is disabled during the awaited update so that no button can run again;
            ' Finally turns it back on even after an error.
            IsEnabled = False
            ContractorsDataView.Table.AcceptChanges()
            Await Database.Contractors.Update(ContractorsDataView.Table)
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
End Class
End Namespace
