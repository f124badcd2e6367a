Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.WPF

Namespace Config
''' <summary>
''' Edits the CustomColumns table: each column's name and type. OK replaces the table's rows with
''' the grid's.
''' </summary>
Public Class WndCustomColumnsConfig
    Inherits DialogWindow
    Implements INotifyPropertyChanged

    Private _customColumnsDataView As DataView

    Public ReadOnly Property CustomColumnsDataView As DataView
        Get
            Return _customColumnsDataView
        End Get
    End Property

    ''' <summary>
    ''' The Type column holds the type's number, as it is stored.
    ''' </summary>
    Public ReadOnly Property ColumnTypes As List(Of LabeledItem(Of Long)) =
        [Enum].GetValues(GetType(CustomColumn.CustomColumnType)).Cast(Of CustomColumn.CustomColumnType).Select(Function(t) New LabeledItem(Of Long)(t, t.ToString)).ToList

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Async Sub WndCustomColumnsConfig_OnLoaded(sender As Object, e As RoutedEventArgs)
        Try
            Dim table = Await Database.CustomColumns.QueryDataTable
            ' A new column is a text column until another type is chosen.
            table.Columns(CustomColumns.Schema.TYPE_COLUMN_NAME).DefaultValue = CLng(CustomColumn.CustomColumnType.Text)
            _customColumnsDataView = table.DefaultView
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CustomColumnsDataView)))
        Catch ex As Database.DatabaseMissingException
        Catch ex As Database.DatabaseNotSetException
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    Private Sub MenuItemDelete_OnClick(sender As Object, e As RoutedEventArgs)
        ' The selection is copied first, because deleting rows changes SelectedItems.
        For Each dataRow In dataGrid.SelectedItems.OfType(Of DataRowView).ToList
            dataRow.Delete()
        Next
    End Sub

    Private Async Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' The row still being typed is committed first, so it is saved too.
            dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
            IsEnabled = False
            CustomColumnsDataView.Table.AcceptChanges()
            Await Database.CustomColumns.Update(CustomColumnsDataView.Table)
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
