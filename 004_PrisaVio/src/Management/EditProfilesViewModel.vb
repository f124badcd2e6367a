' Holds a list of named profiles for one kind of item, each built over its own copy of a shared
' DataTable, plus the commands that add and delete profiles. The constructor wraps each existing
' profile and selects the first one. New profiles are created only after checking that the
' template table has rows and that the requested name is unique. SelectedProfile raises
' PropertyChanged, which the delete command listens to so its enabled state follows the selection.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports EvneTia

Namespace Management
    Public Class EditProfilesViewModel
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Template table: each profile receives its own Copy, so edits in one profile never touch
        ''' the rows of another or of this template.
        ''' </summary>
        Private ReadOnly _dataTable As DataTable
        Private ReadOnly _primaryColumn As String
        Public Property Header As String
        Public ReadOnly Property Icon As ImageSource
        Public ReadOnly Property QrCodeNamePrefix As String
        Public ReadOnly Property Profiles As New ObservableCollection(Of ProfilesViewModel)
        Public ReadOnly Property ItemName As String
        Public ReadOnly Property Window As Window

        Private _selectedProfile As ProfilesViewModel
        Public Property SelectedProfile As ProfilesViewModel
            Get
                Return _selectedProfile
            End Get
            Set(value As ProfilesViewModel)
                _selectedProfile = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedProfile)))
            End Set
        End Property

        ''' <summary>
        ''' Leaves the table, window and text properties unset; only Profiles and the two commands
        ''' are initialised.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(header As String, icon As ImageSource, profiles As List(Of ListProfile), dataTable As DataTable, primaryColumn As String, qrCodeNamePrefix As String, itemName As String, window As Window)
            _dataTable = dataTable
            _primaryColumn = primaryColumn
            Me.Header = header
            _Icon = icon
            _QrCodeNamePrefix = qrCodeNamePrefix
            _ItemName = itemName
            _Window = window
            For Each profile In profiles
                ' Each existing profile gets a fresh copy of the table together with a reference
                ' back to this view model.
                Me.Profiles.Add(New ProfilesViewModel(profile, dataTable.Copy(), primaryColumn, Me))
            Next

            ' With no profiles the selection is Nothing, which keeps the delete command disabled.
            SelectedProfile = Me.Profiles.FirstOrDefault
        End Sub

        ''' <summary>
        ''' Property initialisers run before either constructor's body, so both commands exist even
        ''' when the parameterless constructor is used.
        ''' </summary>
        Public ReadOnly Property NewProfileCommand As ICommand = New NewProfileCommandInner(Me)
        Public ReadOnly Property DeleteProfileCommand As ICommand = New DeleteProfileCommandInner(Me)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Class NewProfileCommandInner
            Implements ICommand
            Private ReadOnly _editProfilesViewModel As EditProfilesViewModel
            Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            Public Sub New(editProfilesViewModel As EditProfilesViewModel)
                _editProfilesViewModel = editProfilesViewModel
            End Sub

            Public Sub Execute(parameter As Object) Implements ICommand.Execute
                Try
                    ''On demande le nom du profile
                    If Not _editProfilesViewModel._dataTable.Rows.OfType(Of DataRow).Any Then Throw New ApplicationException(String.Format(My.Resources.VousDevezAjouterAuMoinsUneValeurAvantDeCréerUnProfile, _editProfilesViewModel.ItemName))
                    Dim nameInputBox As New WPF.WndInputBox(My.Resources.NomDuProfile, _editProfilesViewModel._Window.Title, "", False) With {.Owner = _editProfilesViewModel._Window}
                    ' Cancelling the dialog ends the command without any change or message.
                    If Not nameInputBox.ShowDialog Then Exit Sub
                    If nameInputBox.Value = "" Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDuNouveauProfil)
                    ''Vérification que le profile n'existe pas déjà
                    If _editProfilesViewModel.Profiles.Any(Function(p) p.Name = nameInputBox.Value) Then Throw New ApplicationException(My.Resources.ProfileAlreadyExists)

                    ' The new profile starts from a fresh copy of the template table, just as the
                    ' profiles loaded in the constructor do.
                    Dim profilesViewModel As New ProfilesViewModel(nameInputBox.Value, _editProfilesViewModel._dataTable.Copy(), _editProfilesViewModel._primaryColumn, _editProfilesViewModel)
                    _editProfilesViewModel.Profiles.Add(profilesViewModel)
                    ' Selecting the new profile also raises PropertyChanged, refreshing the delete
                    ' command's state.
                    _editProfilesViewModel.SelectedProfile = profilesViewModel
                Catch ex As ApplicationException
                    MessageBox.Show(_editProfilesViewModel._Window, ex.Message, _editProfilesViewModel._Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                End Try
            End Sub

            Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
                ' Adding is always allowed; checks happen inside Execute, and CanExecuteChanged is
                ' never raised.
                Return True
            End Function
        End Class

        Private Class DeleteProfileCommandInner
            Implements ICommand

            ''' <summary>
            ''' WithEvents lets the handler below subscribe to the view model's PropertyChanged.
            ''' </summary>
            Private WithEvents _editProfilesViewModel As EditProfilesViewModel
            Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            Public Sub New(editProfilesViewModel As EditProfilesViewModel)
                _editProfilesViewModel = editProfilesViewModel
            End Sub

            Private Sub EditProfilesViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _editProfilesViewModel.PropertyChanged
                ' Only selection changes make bound controls re-query CanExecute, since that is
                ' the only state CanExecute reads.
                If e.PropertyName = NameOf(_editProfilesViewModel.SelectedProfile) Then RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
            End Sub

            Public Sub Execute(parameter As Object) Implements ICommand.Execute
                Try
                    ' Any answer other than Yes cancels the deletion.
                    If MessageBox.Show(_editProfilesViewModel._Window, My.Resources.ProfileDeleteWarning, _editProfilesViewModel._Window.Title, MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then Exit Sub
                    _editProfilesViewModel.Profiles.Remove(_editProfilesViewModel.SelectedProfile)
                    ' After removal the first remaining profile becomes selected, or Nothing when
                    ' none remain, which then disables this command.
                    _editProfilesViewModel.SelectedProfile = _editProfilesViewModel.Profiles.FirstOrDefault
                Catch ex As ApplicationException
                    MessageBox.Show(_editProfilesViewModel._Window, ex.Message, _editProfilesViewModel._Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                End Try
            End Sub

            Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
                Return _editProfilesViewModel.SelectedProfile IsNot Nothing
            End Function
        End Class
    End Class
End Namespace
