' Dialog that stores a week's comment. OK writes a new DbWeek that copies the view model's week
' fields with the typed comment, then pushes the text box value into its bound source.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports EvneTia

Namespace Data

''' <summary>
''' Logique d'interaction pour WndSetWeekComment.xaml
''' </summary>
Public Class WndSetWeekComment

    Public ReadOnly Property DbWeekViewModel As DbWeekViewModel

    Public Sub New(viewModel As DbWeekViewModel)

        _DbWeekViewModel = viewModel

        InitializeComponent()

    End Sub

#Region " event handler "

    Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)

        Try

            ' The database write comes first, so if it throws, the binding update below is skipped
            ' and the window stays open with the error shown.
            EvneTia.SQLite.Database.UpdateDbWeek(
                        New DbWeek(DbWeekViewModel.DbWeek.Machine, DbWeekViewModel.DbWeek.Year, DbWeekViewModel.DbWeek.WeekNumber, DbWeekViewModel.DbWeek.IsArchived, DbWeekViewModel.DbWeek.Approbation, DbWeekViewModel.DbWeek.ApprovedBy, txtComment.Text))


            ' Runs only after a successful save, so the view model's comment matches what was
            ' stored.
            txtComment.GetBindingExpression(TextBox.TextProperty).UpdateSource()

            DialogResult = True
            Close()

        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As Exception

            WndUnexpectedException.Show(ex, Me)

        End Try

    End Sub

    Private Sub BtnCancel_OnClick(sender As Object, e As RoutedEventArgs)

        ' Closes without saving, and the database and the bound source keep their previous
        ' comment.
        DialogResult = False
        Close()

    End Sub

#End Region

End Class

End Namespace
