' Backs a window that shows list profiles of one kind (events, operators or worksites), both from
' the local SQLite tables and as ".list" files in the remote "Listes" folder, and lets the user
' copy them in either direction or delete them on either side. Four nested ICommand classes each
' keep a reference to the view model, listen to its PropertyChanged event for the selection they
' depend on, and raise CanExecuteChanged so bound controls are enabled only while that selection
' is non-empty. Each command asks for confirmation, disables the window under a wait cursor, does
' its database or FTP work, then awaits Refresh, which rebuilds both collections. Once a command
' has entered its Try block, its Finally block re-enables the window and resets the cursor. The
' constructor loads nothing, so the caller must fill the lists with LoadLocalItems and
' LoadSftpFilesFromMatchingType.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports Renci.SshNet.Sftp
Imports EvneTia
Imports PrisaVio.FTP

Namespace Management
    Public Class CloudProfilesViewModel
        Implements INotifyPropertyChanged

#Region "Variables"
        ''' <summary>
        ''' Set once in the constructor; it decides which database tables and which cloud file-name
        ''' prefix every method and command uses.
        ''' </summary>
        Private _Type As ListProfile.Types
        Private ReadOnly _Window As Window

        ''' <summary>
        ''' Both collections are created once and are only cleared and refilled, never replaced, so
        ''' views bound to them keep seeing the same instances.
        ''' </summary>
        Private ReadOnly _LocalItems As ObservableCollection(Of ListProfile) = New ObservableCollection(Of ListProfile)()
        Private ReadOnly _CloudItems As ObservableCollection(Of CloudItem) = New ObservableCollection(Of CloudItem)()
        ''' <summary>
        ''' Both selections stay Nothing until the view assigns them; every CanExecute treats
        ''' Nothing the same as an empty list.
        ''' </summary>
        Private _selectedCloudItems As List(Of CloudItem)
        Private _selectedLocalItems As List(Of ListProfile)
#End Region

#Region "Events"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Properties"
        Public ReadOnly Property Type As ListProfile.Types
            Get
                Return Me._Type
            End Get
        End Property

        Private ReadOnly Property Window As Window
            Get
                Return Me._Window
            End Get
        End Property

        Public ReadOnly Property LocalItems As ObservableCollection(Of ListProfile)
            Get
                Return Me._LocalItems
            End Get
        End Property

        Public ReadOnly Property CloudItems As ObservableCollection(Of CloudItem)
            Get
                Return Me._CloudItems
            End Get
        End Property

        ''' <summary>
        ''' Resource captions read once, when the view model is created.
        ''' </summary>
        Public ReadOnly Property LocalText As String = My.Resources.LocalProfiles
        Public ReadOnly Property CloudText As String = My.Resources.CloudProfiles

        Public Property SelectedCloudItems As List(Of CloudItem)
            Get
                Return Me._selectedCloudItems
            End Get
            Set(value As List(Of CloudItem))
                ' The property name raised here must stay identical to the string the cloud-side
                ' commands compare against, or their CanExecuteChanged is never raised.
                Me._selectedCloudItems = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCloudItems"))
            End Set
        End Property

        Public Property SelectedLocalItems As List(Of ListProfile)
            Get
                Return Me._selectedLocalItems
            End Get
            Set(value As List(Of ListProfile))
                ' The upload and delete-local commands watch for exactly this name to refresh
                ' their enabled state.
                Me._selectedLocalItems = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedLocalItems"))
            End Set
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Only stores its arguments; the owner window is later used as the parent of every message
        ''' box and is disabled while commands run.
        ''' </summary>
        Public Sub New(type As ListProfile.Types, window As Window)
            Me._Type = type
            Me._Window = window
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Appends, without clearing, one CloudItem per remote entry that ends in ".list"
        ''' (case-insensitive) and starts with the prefix for Type (case-sensitive). The display
        ''' name drops the prefix, one separator character after it, and the extension: with a
        ''' three-character prefix, a file named "abc_Crew.list" becomes "Crew.list" after the first
        ''' Substring and "Crew" after the second.
        ''' </summary>
        Public Sub LoadSftpFilesFromMatchingType(ftpEntries As List(Of ISftpFile))
            For Each entry As ISftpFile In ftpEntries
                If entry.Name.ToLower.EndsWith(".list".ToLower) Then
                    ' The prefix depends only on Type, so it comes out the same for every entry.
                    Dim typePrefix = ListProfile.GetFilePrefixFromType(Me.Type)
                    If entry.Name.StartsWith(typePrefix) Then
                        Dim name = entry.Name.Substring(typePrefix.Length + 1)
                        name = name.Substring(0, name.Length - ".list".Length)
                        ' Name keeps the full remote file name for downloads and deletes, while
                        ' DisplayName is what gets matched against local profile names and shown
                        ' to the user.
                        Me.CloudItems.Add(New CloudItem(entry.Name, name, entry.LastWriteTime))
                    End If
                End If
            Next
        End Sub
#End Region

#Region "Commands"
        ''' <summary>
        ''' VB field initializers run inside the constructor, so Me is already valid here; each view
        ''' model owns exactly one instance of each command.
        ''' </summary>
        Private ReadOnly _DownloadCommand As ICommand = New DownloadCommandInner(Me)
        Public ReadOnly Property DownloadCommand As ICommand
            Get
                Return Me._DownloadCommand
            End Get
        End Property

        Private ReadOnly _UploadCommand As ICommand = New UploadCommandInner(Me)
        Public ReadOnly Property UploadCommand As ICommand
            Get
                Return Me._UploadCommand
            End Get
        End Property

        Private ReadOnly _DeleteLocalItemCommand As ICommand = New DeleteLocalItemCommandInner(Me)
        Public ReadOnly Property DeleteLocalItemCommand As ICommand
            Get
                Return Me._DeleteLocalItemCommand
            End Get
        End Property
        Private ReadOnly _DeleteCloudItemCommand As ICommand = New DeleteCloudItemCommandInner(Me)
        Public ReadOnly Property DeleteCloudItemCommand As ICommand
            Get
                Return Me._DeleteCloudItemCommand
            End Get
        End Property


        ''' <summary>
        ''' Imports the selected cloud lists into the local database. It is enabled only while
        ''' SelectedCloudItems holds at least one item.
        ''' </summary>
        Private Class DownloadCommandInner
            Implements ICommand


            Sub New(ByVal cloudProfileViewModel As CloudProfilesViewModel)
                Me._cloudProfileViewModel = cloudProfileViewModel
            End Sub

            ''' <summary>
            ''' WithEvents lets the Handles clause below subscribe to the view model's
            ''' PropertyChanged as soon as this field is assigned in the constructor.
            ''' </summary>
            Private WithEvents _cloudProfileViewModel As CloudProfilesViewModel

            Private Sub CloudProfileViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _cloudProfileViewModel.PropertyChanged
                If e.PropertyName = "SelectedCloudItems" Then
                    RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
                End If
            End Sub

            Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

            Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
                Return Me._cloudProfileViewModel.SelectedCloudItems IsNot Nothing AndAlso Me._cloudProfileViewModel.SelectedCloudItems.Any
            End Function

            ''' <summary>
            ''' ICommand.Execute returns nothing, so this is an Async Sub; every exception must be
            ''' caught inside it, because none can reach the caller.
            ''' </summary>
            Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
                Try
                    ' Names are compared lower-cased and trimmed on both sides, so a cloud "Crew "
                    ' and a local "crew" count as the same profile and trigger the overwrite
                    ' warning.
                    Dim existingItems = (From i In Me._cloudProfileViewModel.SelectedCloudItems Where Me._cloudProfileViewModel.LocalItems.Any(Function(w) (i.DisplayName.ToLower.Trim = w.Name.ToLower().Trim))).ToList
                    If existingItems.Any Then
                        ' Answering No returns before the window is disabled; the Finally block
                        ' still runs, and enabling an already enabled window changes nothing.
                        If (MessageBox.Show(
                            Me._cloudProfileViewModel.Window,
                            My.Resources.Resources.LesListesSuivantesVontÊtreÉcraséesDansPrisaVioContinuer + vbCrLf + String.Join(vbCrLf, existingItems.Select(Function(i) i.DisplayName)),
                            Me._cloudProfileViewModel.Window.Title,
                            MessageBoxButton.YesNo,
                            MessageBoxImage.Information
                        ) = MessageBoxResult.No) Then Return
                    End If

                    ' Keeping the window disabled across the awaits below stops the user from
                    ' starting another command while control is yielded back to the UI thread.
                    Me._cloudProfileViewModel.Window.IsEnabled = False
                    Mouse.OverrideCursor = Cursors.Wait

                    ' One temporary folder serves every download in this run.
                    Dim tempFolder = File.CreateAndGetUniqueTempFolder()

                    For Each value In Me._cloudProfileViewModel.SelectedCloudItems
                        ' The remote path is built from the full file name, not the display name;
                        ' the awaited result is the local path of the downloaded copy.
                        Dim path = Await FTPManager.DownloadFile("Listes/" + value.Name, tempFolder, Nothing, CancellationToken.None, False)
                        'Get the values
                        Dim values = ListProfile.GetValues(path)
                        ' Each branch first adds to the master table only the values that are not
                        ' already there (compared trimmed and case-insensitive), then picks the
                        ' matching profiles table. The master table is queried again on each pass
                        ' of the loop, so names added while importing an earlier profile are not
                        ' added twice by a later one.
                        Dim listProfilesTable As EvneTia.SQLite.ListProfiles
                        If Me._cloudProfileViewModel.Type = ListProfile.Types.Event Then
                            Dim loadedEvents = Await EvneTia.SQLite.Database.Events.Query
                            Await EvneTia.SQLite.Database.Events.Add((From v In values Where loadedEvents.Any(Function(e) (e.Name.Trim().ToLower() = v.Trim().ToLower())) = False Select New [Event](v, Nothing, False, Nothing)).ToList)
                            listProfilesTable = EvneTia.SQLite.Database.EventsProfiles
                        ElseIf Me._cloudProfileViewModel.Type = ListProfile.Types.Operator Then
                            Dim loadedOperators = Await EvneTia.SQLite.Database.Operators.Query
                            Await EvneTia.SQLite.Database.Operators.Add((From v In values Where loadedOperators.Any(Function(e) (e.Name.Trim().ToLower() = v.Trim().ToLower())) = False Select New [Operator](v, Nothing, Nothing)).ToList)
                            listProfilesTable = EvneTia.SQLite.Database.OperatorsProfiles
                        ElseIf Me._cloudProfileViewModel.Type = ListProfile.Types.Worksite Then
                            Dim loadedWorksites = Await EvneTia.SQLite.Database.Worksites.Query
                            Await EvneTia.SQLite.Database.Worksites.Add((From v In values Where loadedWorksites.Any(Function(e) (e.Name.Trim().ToLower() = v.Trim().ToLower())) = False Select New Worksite(v, "", Nothing)).ToList)
                            listProfilesTable = EvneTia.SQLite.Database.WorksitesProfiles
                        Else
                            Throw New NotSupportedException
                        End If

                        ' An existing local profile with the same display name is deleted and a
                        ' new one added in its place, instead of being updated.
                        Dim localItem = (Await listProfilesTable.Query).FirstOrDefault(Function(e) e.Name.Trim.ToLower = value.DisplayName.Trim.ToLower)
                        If localItem IsNot Nothing Then
                            Await listProfilesTable.Delete({localItem}.ToList)
                        End If
                        Await listProfilesTable.Add(New ListProfile(value.DisplayName, values))
                    Next

                    ' Reloads both sides so the lists show the result of the import.
                    Await Me._cloudProfileViewModel.Refresh
                Catch ex As ApplicationException
                    MessageBox.Show(Me._cloudProfileViewModel.Window, ex.Message, Me._cloudProfileViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As Exception
                    WndUnexpectedException.Show(ex, Me._cloudProfileViewModel.Window)
                Finally
                    Me._cloudProfileViewModel.Window.IsEnabled = True
                    Mouse.OverrideCursor = Nothing
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Exports the selected local profiles to files and uploads them to "Listes". It is enabled
        ''' only while SelectedLocalItems is non-empty.
        ''' </summary>
        Private Class UploadCommandInner
            Implements ICommand


            Sub New(ByVal cloudProfileViewModel As CloudProfilesViewModel)
                Me._cloudProfileViewModel = cloudProfileViewModel
            End Sub

            Private WithEvents _cloudProfileViewModel As CloudProfilesViewModel

            Private Sub CloudProfileViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _cloudProfileViewModel.PropertyChanged
                If e.PropertyName = "SelectedLocalItems" Then
                    RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
                End If
            End Sub

            Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

            Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
                Return Me._cloudProfileViewModel.SelectedLocalItems IsNot Nothing AndAlso Me._cloudProfileViewModel.SelectedLocalItems.Any
            End Function

            Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
                Try
                    ' Unlike the download command, this one disables the window before the
                    ' overwrite confirmation is shown.
                    Me._cloudProfileViewModel.Window.IsEnabled = False
                    Mouse.OverrideCursor = Cursors.Wait

                    ' Uses the same trimmed, lower-cased comparison, this time between local
                    ' profile names and cloud display names.
                    Dim existingItems = (From i In Me._cloudProfileViewModel.SelectedLocalItems Where Me._cloudProfileViewModel.CloudItems.Any(Function(c) (c.DisplayName.ToLower.Trim = i.Name.ToLower().Trim))).ToList
                    If existingItems.Any Then
                        If (MessageBox.Show(
                            Me._cloudProfileViewModel.Window,
                            My.Resources.Resources.LesListesSuivantesVontÊtreÉcraséesSurLeCloudContinuer + vbCrLf + String.Join(vbCrLf, existingItems.Select(Function(i) i.Name)),
                            Me._cloudProfileViewModel.Window.Title,
                            MessageBoxButton.YesNo,
                            MessageBoxImage.Information
                        ) = MessageBoxResult.No) Then Return
                    End If

                    ' The temporary folder is created once and is not emptied between iterations
                    ' of the loop below.
                    Dim tempFolder = File.CreateAndGetUniqueTempFolder()

                    For Each value In Me._cloudProfileViewModel.SelectedLocalItems
                        ' The export routine is chosen by Type; it writes the profile into
                        ' tempFolder as one or more files.
                        If Me._cloudProfileViewModel.Type = ListProfile.Types.Event Then
                            ListProfile.ExportEvents(tempFolder, value)
                        ElseIf Me._cloudProfileViewModel.Type = ListProfile.Types.Operator Then
                            ListProfile.ExportOperators(tempFolder, value)
                        ElseIf Me._cloudProfileViewModel.Type = ListProfile.Types.Worksite Then
                            ListProfile.ExportWorksites(tempFolder, value)
                        Else
                            Throw New NotSupportedException
                        End If

                        ' Every file currently in the folder is uploaded into the remote "Listes"
                        ' folder.
                        Dim paths = Directory.GetFiles(tempFolder)
                        For i = 0 To paths.Length - 1
                            Await FTPManager.UploadFile(paths(i), "Listes", Nothing, Nothing)
                        Next
                    Next

                    Await Me._cloudProfileViewModel.Refresh
                Catch ex As ApplicationException
                    MessageBox.Show(Me._cloudProfileViewModel.Window, ex.Message, Me._cloudProfileViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As Exception
                    WndUnexpectedException.Show(ex, Me._cloudProfileViewModel.Window)
                Finally
                    Me._cloudProfileViewModel.Window.IsEnabled = True
                    Mouse.OverrideCursor = Nothing
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Deletes the selected profiles from the local profiles table for Type. It is enabled only
        ''' while SelectedLocalItems is non-empty.
        ''' </summary>
        Private Class DeleteLocalItemCommandInner
            Implements ICommand


            Sub New(ByVal cloudProfileViewModel As CloudProfilesViewModel)
                Me._cloudProfileViewModel = cloudProfileViewModel
            End Sub

            Private WithEvents _cloudProfileViewModel As CloudProfilesViewModel

            Private Sub CloudProfileViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _cloudProfileViewModel.PropertyChanged
                If e.PropertyName = "SelectedLocalItems" Then
                    RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
                End If
            End Sub

            Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

            Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
                Return Me._cloudProfileViewModel.SelectedLocalItems IsNot Nothing AndAlso Me._cloudProfileViewModel.SelectedLocalItems.Any
            End Function

            ''' <summary>
            ''' The confirmation runs before the Try block, so declining leaves the window and
            ''' cursor untouched.
            ''' </summary>
            Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
                'Ask for confirmation
                If (MessageBox.Show(
                    Me._cloudProfileViewModel.Window,
                    My.Resources.Resources.LesListesSuivantesVontÊtreSuppriméesContinuer + vbCrLf + String.Join(vbCrLf, Me._cloudProfileViewModel.SelectedLocalItems.Select(Function(i) i.Name)),
                    Me._cloudProfileViewModel.Window.Title,
                    MessageBoxButton.YesNo,
                    MessageBoxImage.Information
                ) = MessageBoxResult.No) Then Return

                Try
                    Me._cloudProfileViewModel.Window.IsEnabled = False
                    Mouse.OverrideCursor = Cursors.Wait

                    If Me._cloudProfileViewModel.Type = ListProfile.Types.Event Then
                        ' The whole selection list goes to the table's Delete in one call.
                        Await EvneTia.SQLite.Database.EventsProfiles.Delete(Me._cloudProfileViewModel.SelectedLocalItems)
                    ElseIf Me._cloudProfileViewModel.Type = ListProfile.Types.Operator Then
                        Await EvneTia.SQLite.Database.OperatorsProfiles.Delete(Me._cloudProfileViewModel.SelectedLocalItems)
                    ElseIf Me._cloudProfileViewModel.Type = ListProfile.Types.Worksite Then
                        Await EvneTia.SQLite.Database.WorksitesProfiles.Delete(Me._cloudProfileViewModel.SelectedLocalItems)
                    Else
                        Throw New NotSupportedException
                    End If
                    Await Me._cloudProfileViewModel.Refresh
                Catch ex As ApplicationException
                    MessageBox.Show(Me._cloudProfileViewModel.Window, ex.Message, Me._cloudProfileViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As Exception
                    WndUnexpectedException.Show(ex, Me._cloudProfileViewModel.Window)
                Finally
                    Me._cloudProfileViewModel.Window.IsEnabled = True
                    Mouse.OverrideCursor = Nothing
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Deletes the selected cloud files from the remote "Listes" folder and leaves local
        ''' profiles as they are. It is enabled only while SelectedCloudItems is non-empty.
        ''' </summary>
        Private Class DeleteCloudItemCommandInner
            Implements ICommand


            Sub New(ByVal cloudProfileViewModel As CloudProfilesViewModel)
                Me._cloudProfileViewModel = cloudProfileViewModel
            End Sub

            Private WithEvents _cloudProfileViewModel As CloudProfilesViewModel

            Private Sub CloudProfileViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _cloudProfileViewModel.PropertyChanged
                If e.PropertyName = "SelectedCloudItems" Then
                    RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
                End If
            End Sub

            Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

            Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
                Return Me._cloudProfileViewModel.SelectedCloudItems IsNot Nothing AndAlso Me._cloudProfileViewModel.SelectedCloudItems.Any
            End Function

            Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
                'Ask for confirmation
                If (MessageBox.Show(
                    Me._cloudProfileViewModel.Window,
                    My.Resources.Resources.LesListesSuivantesVontÊtreSuppriméesContinuer + vbCrLf + String.Join(vbCrLf, Me._cloudProfileViewModel.SelectedCloudItems.Select(Function(i) i.DisplayName)),
                    Me._cloudProfileViewModel.Window.Title,
                    MessageBoxButton.YesNo,
                    MessageBoxImage.Information
                ) = MessageBoxResult.No) Then Return

                Try
                    Me._cloudProfileViewModel.Window.IsEnabled = False
                    Mouse.OverrideCursor = Cursors.Wait

                    ' Files are identified by their full remote names, including prefix and
                    ' extension.
                    Await FTPManager.DeleteFilesOnFtp((From i In Me._cloudProfileViewModel.SelectedCloudItems Select i.Name).ToList, "Listes")

                    Await Me._cloudProfileViewModel.Refresh
                Catch ex As ApplicationException
                    MessageBox.Show(Me._cloudProfileViewModel.Window, ex.Message, Me._cloudProfileViewModel.Window.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As Exception
                    WndUnexpectedException.Show(ex, Me._cloudProfileViewModel.Window)
                Finally
                    Me._cloudProfileViewModel.Window.IsEnabled = True
                    Mouse.OverrideCursor = Nothing
                End Try
            End Sub
        End Class
#End Region

        ''' <summary>
        ''' Immutable row for one remote list file: Name is the full file name, DisplayName is that
        ''' name without prefix and extension, and Date is the entry's last write time as reported
        ''' by the server.
        ''' </summary>
        Public Class CloudItem
            Public ReadOnly Property Name As String
            Public ReadOnly Property DisplayName As String
            Public ReadOnly Property [Date] As Date

            Public Sub New(name As String, displayName As String, [date] As Date)
                Me.Name = name
                Me.DisplayName = displayName
                Me.Date = [date]
            End Sub
        End Class

#Region "Loading"
        ''' <summary>
        ''' Chooses the profiles table that matches Type; any other Type value raises
        ''' NotSupportedException, like the commands do.
        ''' </summary>
        Private Async Function GetLocalProfiles() As Task(Of List(Of EvneTia.ListProfile))
            If Me.Type = ListProfile.Types.Operator Then Return Await EvneTia.SQLite.Database.OperatorsProfiles.Query
            If Me.Type = ListProfile.Types.Worksite Then Return Await EvneTia.SQLite.Database.WorksitesProfiles.Query
            If Me.Type = ListProfile.Types.Event Then Return Await EvneTia.SQLite.Database.EventsProfiles.Query
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Appends without clearing, so calling it twice would list every profile twice; Refresh
        ''' clears the collection first.
        ''' </summary>
        Public Async Function LoadLocalItems() As Task
            Dim items = Await Me.GetLocalProfiles
            For Each item In items
                Me.LocalItems.Add(item)
            Next
        End Function

        ''' <summary>
        ''' The remote listing is fetched before anything is cleared, so if that call throws, both
        ''' collections keep their old contents and the calling command's Catch handles the error.
        ''' </summary>
        Private Async Function Refresh() As Task
            'Load cloud items
            Dim ftpEntries = Await FTPManager.GetFilesOnFtp("Listes")
            ' The local side is reloaded before the cloud side, and both are cleared right before
            ' being filled again.
            Me.LocalItems.Clear()
            Await LoadLocalItems()
            Me.CloudItems.Clear()
            Me.LoadSftpFilesFromMatchingType(ftpEntries)
        End Function
#End Region
    End Class
End Namespace
