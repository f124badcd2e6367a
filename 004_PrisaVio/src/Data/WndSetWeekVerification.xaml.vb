' Dialog that sets a week's verification level and approver. The constructor starts filling
' Supervisors, then offers Final only under the unlock setting or when the week already has it. On
' OK, Database.UpdateDbWeek writes a new DbWeek that copies the current week's other fields and
' takes the chosen approbation and the approver text. Only after that write do the two combo
' bindings push their values to the view model.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.WPF

Namespace Data
    Public Class WndSetWeekVerification
        Inherits DialogWindow

        Private ReadOnly _DbWeekViewModel As DbWeekViewModel
        Public ReadOnly Property DbWeekViewModel As DbWeekViewModel
            Get
                Return _DbWeekViewModel
            End Get
        End Property

        Private ReadOnly _Supervisors As New ObservableCollection(Of String)()
        Public ReadOnly Property Supervisors As ObservableCollection(Of String)
            Get
                Return _Supervisors
            End Get
        End Property

        Public Sub New(dbWeekViewModel As DbWeekViewModel)

            ' LoadSupervisors is an Async Sub and is not awaited, so names are appended to
            ' Supervisors as the query completes, possibly after the window is already shown.
            LoadSupervisors()

            _DbWeekViewModel = dbWeekViewModel
            InitializeComponent()

            ' Final is listed only when unlocked or already current, so an existing Final can still
            ' display as selected.
            If My.Settings.IsMaxApprobationUnlocked OrElse dbWeekViewModel.Approbation = DbWeekApprobation.Final Then
                cboApprobation.Items.Add(DbWeekApprobation.Final)
            End If

            ' Without the unlock, a week already at Final cannot be lowered or changed.
            If My.Settings.IsMaxApprobationUnlocked = False AndAlso dbWeekViewModel.Approbation = DbWeekApprobation.Final Then
                cboApprobation.IsEnabled = False
            End If

        End Sub

        Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)

            Try

                ' ApplicationException is the path for user-facing validation: it is caught below
                ' and shown as an information message, and the dialog stays open.
                If cboApprobation.SelectedItem Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNiveauDeVérification)

                Database.UpdateDbWeek(New DbWeek(DbWeekViewModel.DbWeek.Machine, DbWeekViewModel.DbWeek.Year, DbWeekViewModel.DbWeek.WeekNumber, DbWeekViewModel.DbWeek.IsArchived, CType(cboApprobation.SelectedItem, DbWeekApprobation), cboApprovedBy.Text, DbWeekViewModel.DbWeek.Comment))

                ' If UpdateDbWeek throws, these lines are skipped, so the view model never takes
                ' values that were not saved.
                cboApprobation.GetBindingExpression(Selector.SelectedItemProperty).UpdateSource()
                cboApprovedBy.GetBindingExpression(ComboBox.TextProperty).UpdateSource()

                DialogResult = True
                Close()

            Catch ex As ApplicationException
                MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Me)
            End Try

        End Sub

        Private Async Sub LoadSupervisors()

            ' Only the Name of each supervisor record is kept, in query order.
            For Each superviser In (Await Database.Supervisors.Query()).Select(Function(s) s.Name)
                Supervisors.Add(superviser)
            Next

        End Sub

    End Class
End Namespace
