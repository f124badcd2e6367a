Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports EvneTia.SQLite

Namespace Management
''' <summary>
''' Edits the Clients table in a grid. OK replaces the table's rows with the grid's.
''' </summary>
Public Class WndClients
    Inherits WPF.DialogWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The table's default view, which the grid edits directly; it is Nothing until loading ends.
    ''' </summary>
    Private _clientsDataView As DataView

    Public ReadOnly Property ClientsDataView As DataView
        Get
            Return _clientsDataView
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Async Sub WndClients_OnLoaded(sender As Object, e As RoutedEventArgs)
        Try
            ' The window is already shown when the rows arrive, so the event below is what fills
            ' the grid.
            _clientsDataView = (Await Database.Clients.QueryDataTable).DefaultView
            ' Rows are listed by name.
            _clientsDataView.Sort = "Name"
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ClientsDataView)))
        Catch ex As Database.DatabaseMissingException
        Catch ex As Database.DatabaseNotSetException
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Delete only marks the rows; nothing is written until OK.
    ''' </summary>
    Private Sub MenuItemDelete_OnClick(sender As Object, e As RoutedEventArgs)
        ' The selection is copied first, because deleting rows changes SelectedItems.
        For Each dataRow In dataGrid.SelectedItems.OfType(Of DataRowView).ToList
            dataRow.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Nothing has been written yet, so cancelling drops every edit and deletion made in the grid.
    ''' </summary>
    Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' The row still being typed is committed first, so it is saved too.
            dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
            IsEnabled = False
            ' AcceptChanges removes the rows marked deleted and clears every row's state, so the
            ' table handed to Update holds exactly the rows the grid now shows.
            ClientsDataView.Table.AcceptChanges()
            Await Database.Clients.Update(ClientsDataView.Table)
            DialogResult = True
            Close()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            ' Re-enabled here as well, so a failed save leaves the window usable and the edits
            ' still in the grid.
            IsEnabled = True
        End Try
    End Sub
End Class
End Namespace
