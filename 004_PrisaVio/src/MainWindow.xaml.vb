' Main application window. It checks the license, points the shared Database at the configured
' data folder, and then offers buttons that each open a modal management, import or export window.
' Most button handlers first await ValidateDatabase, which waits on _initializationCompletion
' until SetDatabase has run once. It then checks the data folder and asks for a time zone and a
' project start date when the database has none. Database update events are counted so that a
' modal window opens on the first update and a one-second timer closes it once the count is back
' to zero. ApplicationException carries user-facing text: handlers show its message in an
' information box, and where other exceptions are caught they go to the unexpected-exception
' window.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Timers
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports LanviNia
Imports Ionic.Zip
Imports Rebex.Net
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Config
Imports PrisaVio.FTP
Imports PrisaVio.Import
Imports PrisaVio.Management
Imports PrisaVio.Processing
Imports PrisaVio.Report
Imports PrisaVio.WPF

Public Class MainWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Modal window shown while the database is updating. It is created on the dispatcher in
    ''' OnUpdatingDatabase and closed only by the timer handler set up in MainWindow_OnLoaded.
    ''' </summary>
    Private _wndDatabaseUpdate As WndDatabaseUpdate
    ''' <summary>
    ''' System.Timers.Timer ticking every 1000 ms on a thread-pool thread, so its handler must go
    ''' through Dispatcher to touch any window. It runs from the first UpdatingDatabase event until
    ''' a tick finds the counter at zero.
    ''' </summary>
    Private _closeWndDatabaseUpdateTimer As New Timer(1000)
    ''' <summary>
    ''' Number of database updates started but not yet finished. UpdatingDatabase raises it and
    ''' UpdatedDatabase lowers it, both through Interlocked so that concurrent raisers do not lose
    ''' counts.
    ''' </summary>
    Private _databaseUpdateCount As Object = 0
    ''' <summary>
    ''' Guards against ContentRendered firing more than once, so Initialize is queued a single time
    ''' per window.
    ''' </summary>
    Private _contentRendered As Boolean = False
    ''' <summary>
    ''' Completed by SetDatabase. ValidateDatabase awaits it, so a button clicked before startup has
    ''' set the database path waits instead of validating an unset database.
    ''' </summary>
    Private ReadOnly _initializationCompletion As New TaskCompletionSource(Of Object)

    Public Sub New()

        ' Written into the user settings on every construction, so any saved value is replaced
        ' before the controls are built; My.Settings.Save at closing then persists it.
        My.Settings.ExpectedVsApprovedWeeklyHoursThreshold = 1.0

        InitializeComponent()
        ' The data import button stays visible only when a debugger is attached, and it is also
        ' hidden if the Debugger.IsAttached check itself throws.
        Try
            If Not Debugger.IsAttached Then
                btnImportData.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            btnImportData.Visibility = Visibility.Collapsed
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property Version As String
        Get
            Dim v = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion
            Return v.Substring(0, v.LastIndexOf("."))
        End Get
    End Property

    Private Sub BtnSettings_OnClick(sender As Object, e As RoutedEventArgs)
        Dim configWindow As New WndConfig With {
            .Owner = Me
        }

        ' ShowDialog returns a nullable Boolean, so False or Nothing skips both branches and
        ' cancelling the settings window changes nothing.
        If configWindow.ShowDialog() Then
            ' A restart opens a fresh MainWindow and closes this one, so the new window runs its
            ' own Loaded, ContentRendered and Initialize sequence with the new settings. Without a
            ' restart, Refresh re-points the database in place.
            If configWindow.TriggerRestart Then
                ' The wait cursor covers construction of the new window and is cleared in Finally
                ' even if creating it throws.
                Mouse.OverrideCursor = Cursors.Wait

                Try
                    ' The new window is shown before this one closes, so one window stays open
                    ' throughout the switch.
                    Dim wndMainWindow As New MainWindow
                    wndMainWindow.Show()

                    Me.Close()
                Finally
                    Mouse.OverrideCursor = Nothing
                End Try
            Else
                Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Single point through which each data-changing action reloads the main user control.
    ''' </summary>
    Private Sub RefreshUserControls()
        UscMain.Refresh()
    End Sub

    Private Sub MainWindow_OnLoaded(sender As Object, e As RoutedEventArgs)
        ' Appends the trimmed version, giving a title such as "Name - 2.4.1".
        Title &= " - " & Version

        ' Each tick reads the in-flight counter, and at zero it closes the update window on the UI
        ' thread and stops the timer. The window therefore stays open at least until the first
        ' tick, about a second after the first update, and may stay up to a second after the last
        ' update ends.
        AddHandler _closeWndDatabaseUpdateTimer.Elapsed, Sub()
                                                             If _databaseUpdateCount = 0 Then
                                                                 Dispatcher.BeginInvoke(Sub()
                                                                                            _wndDatabaseUpdate.Close()
                                                                                        End Sub)

                                                                 _closeWndDatabaseUpdateTimer.Stop()
                                                             End If
                                                         End Sub

        ' Database is a type, so these are shared events; that is why Unloaded must remove the
        ' handlers again.
        AddHandler Database.UpdatingDatabase, AddressOf OnUpdatingDatabase
        AddHandler Database.UpdatedDatabase, AddressOf OnUpdatedDatabase
    End Sub

    Private Sub OnUpdatingDatabase(sender As Object, e As EventArgs)
        ' The count rises before the timer check, so a tick that fires right after the timer
        ' starts already sees this update as pending.
        System.Threading.Interlocked.Increment(_databaseUpdateCount)

        ' Only the first update of a burst starts the timer and opens the window. Updates arriving
        ' while the timer runs only add to the count.
        If Not _closeWndDatabaseUpdateTimer.Enabled Then
            _closeWndDatabaseUpdateTimer.Start()

            ' BeginInvoke queues the window creation on the UI thread and returns at once. The
            ' queued ShowDialog then blocks inside that call until the timer handler closes the
            ' window.
            Dispatcher.BeginInvoke(Sub()
                                       _wndDatabaseUpdate = New WndDatabaseUpdate With {
                                           .Owner = Me
                                       }
                                       _wndDatabaseUpdate.ShowDialog()
                                   End Sub)
        End If
    End Sub

    Private Sub OnUpdatedDatabase(sender As Object, e As EventArgs)
        ' Only lowers the count; closing the window is left to the next timer tick.
        System.Threading.Interlocked.Decrement(_databaseUpdateCount)
    End Sub

    Private Sub MainWindow_OnUnloaded(sender As Object, e As RoutedEventArgs)
        ' Without this removal the shared events would keep a reference to this window, and a
        ' window closed by a settings restart would still react to database updates.
        RemoveHandler Database.UpdatingDatabase, AddressOf OnUpdatingDatabase
        RemoveHandler Database.UpdatedDatabase, AddressOf OnUpdatedDatabase
    End Sub

    Private Sub MainWindow_OnContentRendered(sender As Object, e As EventArgs)
        If Not _contentRendered Then
            _contentRendered = True

            ' Queued at ApplicationIdle so the window is fully drawn before the license check and
            ' startup dialogs begin.
            Dispatcher.BeginInvoke(Sub() Initialize(),
                                   DispatcherPriority.ApplicationIdle)
        End If
    End Sub

    Private Sub MainWindow_OnClosing(sender As Object, e As CancelEventArgs)
        ' Saves the main control's layout, then all user settings, including any changed by the
        ' settings window or the constructor.
        UscMain.SaveLayout()
        My.Settings.Save()
    End Sub

    Private Sub BtnAbout_OnClick(sender As Object, e As RoutedEventArgs)
        ' The BuildDate resource is parsed with the invariant culture, so the result does not
        ' depend on the user's regional date format.
        Dim buildDate = Date.Parse(My.Resources.BuildDate, CultureInfo.InvariantCulture, Nothing)
        Dim banner As New BitmapImage
        With banner
            .BeginInit()
            .UriSource = New Uri("pack://application:,,,/PrisaVio;component/resources/dalnorel_windows_xlarge.png", UriKind.RelativeOrAbsolute)
            .EndInit()
            ' Freezing makes the banner image read-only, so it can be handed to another window
            ' without further changes.
            .Freeze()
        End With

        Dim aboutWindow As New WndAbout("DALNOREL Windows", Version, buildDate, banner, LanviNia.LicenseManager.Instance, Nothing) With {.Owner = Me}
        aboutWindow.ShowDialog()
    End Sub

    Private Sub MenuItemConsultDebugData_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim dlgOpenFile As New Microsoft.Win32.OpenFileDialog With {
                .Filter = My.Resources.ValvobexLogPackageFilter,
                .Multiselect = False
            }

            If Not dlgOpenFile.ShowDialog(Me) Then _
                Return

            ' The selected package is read as a zip archive. Only its gsflog.log entry is used,
            ' and ToLower makes the name match regardless of case.
            Using archive = New ZipFile(dlgOpenFile.FileName)
                Dim logEntry = archive.Entries.FirstOrDefault(Function(entry) entry.FileName.ToLower() = "gsflog.log")
                ' A package without that entry raises an ApplicationException, which ends up as an
                ' information message rather than an unexpected-error report.
                If logEntry Is Nothing Then _
                    Throw New ApplicationException(My.Resources.LogpkgFileNoDebuggingData)

                ' The entry is extracted into a new unique temporary folder and renamed to .txt,
                ' so Process.Start opens it with whatever program is associated with text files.
                Dim tempDirectory = File.CreateAndGetUniqueTempFolder()
                logEntry.Extract(tempDirectory)

                Dim logFilePath = IO.Path.Combine(tempDirectory, logEntry.FileName)
                Dim textFilePath = IO.Path.ChangeExtension(logFilePath, "txt")
                IO.File.Move(logFilePath, textFilePath)

                Process.Start(textFilePath)
            End Using
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    Private Sub ValidatePortailVALVOBEXLogin()
        ' Throws an ApplicationException when the portal login stored in the configuration is not
        ' valid, so callers stop with their usual information message.
        If Not PortailVALVOBEXManager.IsPortailVALVOBEXLoginValid() Then _
            Throw New ApplicationException(My.Resources.LesInformationsDeConnexionAuPortailVALVOBEXDoiventÊtreSpécifiéesDansLaConfiguration)
    End Sub

    Private Sub BtnAssistance_OnClick(sender As Object, e As RoutedEventArgs)
        Process.Start(IO.Path.Combine(File.ApplicationPath, "SplashtopSOS.exe"))
    End Sub

    Private Sub BtnManageCloudProfiles_OnClick(sender As Object, e As RoutedEventArgs)
        Dim cloudProfilesWindow As New Management.WndManageCloudProfiles()

        cloudProfilesWindow.Owner = Me
        cloudProfilesWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Unlike most handlers, this one catches cancellation and unexpected exceptions as well as
    ''' ApplicationException.
    ''' </summary>
    Private Async Sub BtnImportData_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim fileNames = WndImportData.ShowOpenFileDialog(Me)
            ' An empty file selection ends the handler before any window opens; Finally still runs
            ' and re-enables the window.
            If Not fileNames.Any() Then _
                Return

            Dim importWindow As New WndImportData(fileNames) With {
                .Owner = Me
            }

            If Not importWindow.ShowDialog() Then _
                Return

            ' The window is disabled while the main control reloads. Finally restores IsEnabled on
            ' every path, including the early Returns above.
            IsEnabled = False
            RefreshUserControls()

            If importWindow.ShowMachinesWindowOnClose Then
                ' The machines window is opened through the same handler a click uses, so it
                ' validates the database again before showing.
                BtnMachines_OnClick(Me, e)
            End If
        Catch ex As OperationCanceledException
            MessageBox.Show(Me,
                            My.Resources.OperationCancelled,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            IsEnabled = True
        End Try
    End Sub

    Private Async Sub BtnExportData_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' The export window is shown whatever ValidateDatabase asked for, as long as no
            ' ApplicationException was thrown.
            Await ValidateDatabase()

            Dim exportReportWindow As New WndExportReport With {
                .Owner = Me
            }
            exportReportWindow.ShowDialog()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Startup sequence, run once from ContentRendered. The license must validate or the window
    ''' closes; then the database is set, the main control filled and the portal login checked.
    ''' After that come the update offer and the cloud download offer.
    ''' </summary>
    Private Async Sub Initialize()
        Try
            LanviNia.LicenseManager.Instance.Initialize("prisavio", "PRODUCT_ID_PLACEHOLDER", "DALNOREL Windows", Version, Icon)

            ' A rejected license closes the window without any message from this method.
            If Not LanviNia.LicenseManager.Instance.ValidateLicense() Then
                Close()
                Return
            End If
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
            Close()
            Return
        End Try

        Try
            ' Completes _initializationCompletion, which unblocks any button handler that was
            ' clicked early and is waiting in ValidateDatabase.
            Await SetDatabase()
            RefreshUserControls()
            ' An invalid portal login throws here, so the update check and the cloud check below
            ' are both skipped and only the message is shown.
            ValidatePortailVALVOBEXLogin()

            Try
                ' Any failure of the update check is swallowed, so an offline start still reaches
                ' the cloud check. Accepting an update returns before that check.
                Dim availableUpdate = Await UpdateManager.GetAvailableUpdate()

                If availableUpdate.HasValue AndAlso
                   MessageBox.Show(Me,
                                   My.Resources.UneMiseÀJourEstDisponibleVoulezVousMettreÀJourLApplication,
                                   Title,
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Information) = MessageBoxResult.Yes Then
                    Await UpdateManager.UpdatePrisaVio(Me)
                    Return
                End If
            Catch ex As Exception
            End Try

            ' The cloud download is offered only when the FTP configuration is valid and new files
            ' are available, and never under a debugger. A NetworkSessionException from the FTP
            ' library ends startup silently.
            If Await FTPManager.IsConfigurationValid() AndAlso Await FtpAutoImportTask.AreNewFilesAvailableToDownload() Then
                If Not Debugger.IsAttached AndAlso
                   MessageBox.Show(Me,
                                   My.Resources.NewCloudData,
                                   My.Resources.FTPDownload,
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Information) <> MessageBoxResult.No Then
                    ' Starts the automatic download through its click handler, with its own
                    ' validation, progress blocking and error reporting.
                    BtnFtpAutoDownload_OnClick(Me, New RoutedEventArgs())
                End If
            End If
        Catch ex As NetworkSessionException
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the data folder, releases startup waiters, switches the database when the path has
    ''' changed, then sets the per-machine database folder and migrates if needed. Database-specific
    ''' exceptions are turned into ApplicationException with a user message, so callers need only
    ''' one catch.
    ''' </summary>
    Private Async Function SetDatabase() As Task
        Try
            If String.IsNullOrEmpty(My.Settings.DataLocation) Then _
                Throw New ApplicationException(My.Resources.MustSpecifyDataLocationInSettings)

            If Not IO.Directory.Exists(My.Settings.DataLocation) Then _
                Throw New ApplicationException(My.Resources.UnableToFindTheDataLocationSpecifiedInTheSettings)

            ' The configuration database is the file config.smfdata inside the data folder, and
            ' the same folder is used for the per-machine databases.
            Dim configDatabasePath = IO.Path.Combine(My.Settings.DataLocation, "config.smfdata")

            ' Released before ValidateDatabase is awaited below, because ValidateDatabase itself
            ' awaits this task; setting it afterwards would leave startup waiting on itself
            ' forever. It is released even when the location is unchanged, as for the window
            ' opened by a restart. TrySetResult lets later calls from Refresh pass without throwing.
            _initializationCompletion.TrySetResult(Nothing)

            ' Validation and settings reload happen only on a path change, so a Refresh with the
            ' same folder skips both.
            If Database.DatabasePath <> configDatabasePath Then
                Database.DatabasePath = configDatabasePath

                Await ValidateDatabase()
                Await RefreshSettingsFromDatabase()
            End If

            ' Set on every call, even with an unchanged path, before the migration check reads it.
            Database.MachinesDatabasePath = My.Settings.DataLocation
            Await MigrateDatabaseToPerMachineDatabasesIfNeeded()
        Catch ex As Database.DatabaseMissingException
            Throw New ApplicationException(My.Resources.UnableToFindDatabaseInDataLocation)
        Catch ex As Database.DatabaseNotSetException
            Throw New ApplicationException(My.Resources.MustSpecifyDataLocationInSettings)
        Catch ex As Database.MachineDatabaseFolderMissingException
            Throw New ApplicationException(My.Resources.UnableToFindTheDataLocationSpecifiedInTheSettings)
        Catch ex As Database.MachineDatabaseFolderNotSetException
            Throw New ApplicationException(My.Resources.MustSpecifyDataLocationInSettings)
        Catch ex As Database.OutOfDateDatabaseException
            Throw New ApplicationException(My.Resources.DatabaseOutOfDate)
        End Try
    End Function

    Private Async Function MigrateDatabaseToPerMachineDatabasesIfNeeded() As Task
        ' Runs only when the database reports that a migration is needed, and otherwise returns at
        ' once.
        If Await Database.IsMigrationToSeparateDatabasesPerMachineNeeded() Then
            Try
                Dim progressWindow As New WndTaskProgress With {
                    .Owner = Me,
                    .Status = My.Resources.DatabaseMigration,
                    .IsMultiProgress = True,
                    .SubProgress = 100
                }
                ' The migration call takes no cancellation, so the cancel button is disabled.
                progressWindow.btnAnnuler.IsEnabled = False

                ' Blocks clicks on the main window while the non-modal progress window is up.
                IsHitTestVisible = False

                ' Task.Run keeps the migration off the UI thread. The two callbacks use
                ' Dispatcher.Invoke to set the overall progress and the sub-progress, and the task
                ' closes the progress window itself when the migration returns.
                Dim migrationTask = Task.Run(Async Function()
                                                 Await Database.MigrateDataToSeparateDatabasesPerMachine(
                                                     Sub(p) Dispatcher.Invoke(Sub() progressWindow.Progress = p),
                                                     Sub(p) Dispatcher.Invoke(Sub() progressWindow.SubProgress = p))

                                                 Dispatcher.Invoke(Sub() progressWindow.ForceClose())
                                             End Function)

                ' Show is non-modal so this method can go on to await the task; a modal ShowDialog
                ' would block here until the window closed.
                progressWindow.Show()

                Await migrationTask
            Finally
                ' Clicks are restored even if the migration throws, and the exception still
                ' reaches the caller.
                IsHitTestVisible = True
            End Try
        End If
    End Function

    Private Async Function ValidateDatabase() As Task
        Try
            Await _initializationCompletion.Task

            If String.IsNullOrEmpty(My.Settings.DataLocation) Then _
                Throw New ApplicationException(My.Resources.MustSpecifyDataLocationInSettings)

            If Not IO.Directory.Exists(My.Settings.DataLocation) Then _
                Throw New ApplicationException(My.Resources.UnableToFindTheDataLocationSpecifiedInTheSettings)

            ' Throws the missing or out-of-date exceptions that are translated into messages
            ' below.
            Database.ValidateDatabase()

            Dim databaseTimeZone = Await Database.GetTimeZoneAsync()
            If databaseTimeZone Is Nothing Then
                Dim timeZoneWindow As New WndChooseTimeZone With {
                    .Owner = Me
                }

                ' Cancelling the time zone window returns without error, which also skips the
                ' start date check. The next call to ValidateDatabase asks again because no time
                ' zone was stored.
                If Not timeZoneWindow.ShowDialog() Then _
                    Return

                Await Database.SetTimeZoneAsync(timeZoneWindow.SelectedTimeZone)
            End If

            ' The start date window appears only when the database holds no project start date.
            Dim startDate = Await Database.ProjectStartDate.GetStartDate()
            If Not startDate.HasValue Then
                Dim startDateWindow As New WndProjectStartDate With {
                    .Owner = Me
                }
                ' Closing the window, or confirming without a date, stores nothing, so the window
                ' asks again on the next check.
                If startDateWindow.ShowDialog() AndAlso startDateWindow.SelectedDate.HasValue Then Await Database.ProjectStartDate.Add(startDateWindow.SelectedDate.Value)
            End If
        Catch ex As Database.DatabaseMissingException
            Throw New ApplicationException(My.Resources.UnableToFindDatabaseInDataLocation)
        Catch ex As Database.OutOfDateDatabaseException
            Throw New ApplicationException(My.Resources.DatabaseOutOfDate)
        End Try
    End Function

    Private Async Function RefreshSettingsFromDatabase() As Task
        ' Loads every setting stored in the configuration database into ConfigManager; SetDatabase
        ' calls this only after the path changes.
        Dim databaseSettings = Await Database.GetAllSettingsAsync()
        ConfigManager.LoadFromDatabaseSettings(databaseSettings)
    End Function

    Private Async Sub BtnFtpDownload_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()
            ' Cloud import needs the portal login, so both checks must pass before the window
            ' opens.
            ValidatePortailVALVOBEXLogin()

            Dim importCloudWindow As New WndImportCloud With {
                .Owner = Me
            }

            If importCloudWindow.ShowDialog() Then
                RefreshUserControls()

                ' As with file import, the machines window may follow through its own click
                ' handler.
                If importCloudWindow.ShowMachinesWindowOnClose Then
                    BtnMachines_OnClick(Me, e)
                End If
            End If
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnContractors_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim contractorsWindow As New WndContractors With {
                .Owner = Me
            }

            ' The main control is reloaded only when the window returns True from ShowDialog.
            If contractorsWindow.ShowDialog() Then
                RefreshUserControls()
            End If
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnSupervisors_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim supervisorsWindow As New WndSupervisors With {
                .Owner = Me
            }

            If supervisorsWindow.ShowDialog() Then
                RefreshUserControls()
            End If
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnMachines_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Also reached from the import handlers when they request the machines window after an
            ' import.
            Await ValidateDatabase()

            Dim machinesWindow As New WndMachines With {
                .Owner = Me
            }

            If machinesWindow.ShowDialog() Then
                RefreshUserControls()
            End If
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnFtpAutoDownload_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Clicks stay blocked through validation, the import and the result windows, and
            ' Finally restores them on every path. A cancelled import ends silently.
            IsHitTestVisible = False

            Await ValidateDatabase()
            ValidatePortailVALVOBEXLogin()

            Dim importTask As New FtpAutoImportTask(Me)
            Await importTask.Execute()

            ' Errors collected during the import are listed in their own window first. The main
            ' control is then reloaded and the completion message is shown even when some files
            ' failed.
            If importTask.ImportErrors.Any() Then
                Dim importErrorsWindow As New WndImportErrors(importTask.ImportErrors) With {
                    .Owner = Me
                }
                importErrorsWindow.ShowDialog()
            End If

            RefreshUserControls()

            MessageBox.Show(Me,
                            My.Resources.OperationCompleted,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Catch ex As OperationCanceledException
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            IsHitTestVisible = True
        End Try
    End Sub

    Private Async Sub BtnEvents_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim eventsWindow As New WndEvents With {
                .Owner = Me
            }

            If eventsWindow.ShowDialog() Then
                RefreshUserControls()
            End If
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnImportHistory_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim importHistoryWindow As New WndImportHistory With {
                .Owner = Me
            }
            importHistoryWindow.ShowDialog()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnOperators_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim operatorsWindow As New WndOperators With {
                .Owner = Me
            }
            ' The main control is not reloaded here, whatever the dialog returned.
            operatorsWindow.ShowDialog()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnWorksites_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim worksitesWindow As New WndWorksites With {
                .Owner = Me
            }
            worksitesWindow.ShowDialog()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnClients_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim clientsWindow As New WndClients With {
                .Owner = Me
            }
            clientsWindow.ShowDialog()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnExportProfiles_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim exportProfilesWindow As New WndExportProfiles With {
                .Owner = Me
            }
            exportProfilesWindow.ShowDialog()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnManageProfiles_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim editProfilesWindow As New WndEditProfiles With {
                .Owner = Me
            }
            editProfilesWindow.ShowDialog()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub BtnExportPoints_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await ValidateDatabase()

            Dim exportPointsWindow As New WndExportPoints With {
                .Owner = Me
            }
            exportPointsWindow.ShowDialog()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub MenuItemExportPortailBatch_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Runs without ValidateDatabase or the portal login check. Cancellation is silent,
            ' ApplicationException text is shown as information, and any other exception goes to
            ' the unexpected-exception window.
            Dim exportTask As New BatchExportToPortailTask(Me)
            Await exportTask.Execute()

            MessageBox.Show(Me,
                            My.Resources.OperationCompleted,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Catch ex As OperationCanceledException
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Called after the settings window closes without a restart. As an Async Sub it cannot pass
    ''' errors back to its caller, so ApplicationException is shown as a message here.
    ''' </summary>
    Public Async Sub Refresh()
        Try
            Await SetDatabase()
            RefreshUserControls()
        Catch ex As ApplicationException
            MessageBox.Show(Me,
                            ex.Message,
                            Title,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub
End Class
