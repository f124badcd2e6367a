Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports EvneTia.SQLite
Imports PrisaVio.PortailVALVOBEXManager

Namespace Config
''' <summary>
''' Settings dialog whose control values reach My.Settings mainly through the UpdateSource calls in
''' BtnConfirmer_Click. Settings tied to a database are mirrored into the selected data folder's
''' config file whenever My.Settings reports a change. Cancelling restores only the four colors
''' captured at construction.
''' </summary>
Public Class WndConfig : Inherits WPF.DialogWindow : Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set only when BtnNewDatabase_OnClick creates a database file, and never reset, so it stays
    ''' True even if the dialog is then cancelled.
    ''' </summary>
    Private _isNewDatabase As Boolean = False
    Public ReadOnly Property IsNewDatabase As Boolean
        Get
            Return _isNewDatabase
        End Get
    End Property

    ' SHA-256 of the final approval password, in hexadecimal: the password itself is not kept in
    ' the program.
    Private Const FINAL_APPROVAL_PASSWORD_SHA256 As String = "2D10AA583A89019A4430D3FF00594E573F9EA3CAB052C3C799B987542ED0FAE9"

    ''' <summary>
    ''' Records a reset request only; the layout settings are cleared in BtnConfirmer_Click, so
    ''' cancelling drops the reset while _triggerRestart stays True.
    ''' </summary>
    Private _resetLayout As Boolean = False
    Private _triggerRestart As Boolean = False

    Public ReadOnly Property TriggerRestart As Boolean
        Get
            Return _triggerRestart
        End Get
    End Property

    ''' <summary>
    ''' Filled only by RefreshClients, sorted by name; it stays Nothing until a refresh completes,
    ''' and PropertyChanged("Clients") tells bindings to read it again.
    ''' </summary>
    Private _clients As List(Of Client)

    Public ReadOnly Property Clients As List(Of Client)
        Get
            Return _clients
        End Get
    End Property

    ''' <summary>
    ''' Captured once when the window is constructed; these four are the only settings
    ''' BtnAnnuler_Click writes back, so color edits made while the dialog is open are undone on
    ''' cancel.
    ''' </summary>
    Private _initialVibrationColor As Object = My.Settings.VibrationColor
    Private _initialSpeedColor As Object = My.Settings.SpeedColor
    Private _initialBatteryColor As Object = My.Settings.BatteryColor
    Private _initialNoDataColor As Object = My.Settings.NoDataColor

    ''' <summary>
    ''' Shared, so listeners subscribe without holding a dialog instance; it is raised with a
    ''' Nothing sender, and only after My.Settings.Save succeeds.
    ''' </summary>
    Public Shared Event OnConfigSaved As EventHandler

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The three lists are built in the constructor before InitializeComponent, so they exist when
    ''' the XAML bindings are first evaluated.
    ''' </summary>
    Public ReadOnly Property DaysOfWeek As IEnumerable(Of WPF.LabeledItem(Of DayOfWeek))

    Public ReadOnly Property HourDisplays As List(Of WPF.LabeledItem(Of HourDisplay))

    Public ReadOnly Property ColumnsToExport As List(Of WPF.LabeledItem(Of String))

    Sub New()
        ' A deferred LINQ query: each enumeration builds new LabeledItem objects. Day names come
        ' from the current culture and get an upper-cased first letter, e.g. "lundi" becomes
        ' "Lundi".
        DaysOfWeek = From d As DayOfWeek In [Enum].GetValues(GetType(DayOfWeek))
                     Let name As String = DateTimeFormatInfo.CurrentInfo.GetDayName(d)
                     Select New WPF.LabeledItem(Of DayOfWeek)(d, name.First.ToString.ToUpper & name.Substring(1))

        HourDisplays = New List(Of WPF.LabeledItem(Of HourDisplay))({
            New WPF.LabeledItem(Of HourDisplay)(HourDisplay.DecimalHours, My.Resources.Resources.DecimalHours),
            New WPF.LabeledItem(Of HourDisplay)(HourDisplay.HoursMinutes, My.Resources.Resources.HoursMinutes)
        })

        ' The Item strings are the keys stored in My.Settings.ExportedColumns, and the labels are
        ' localized resources. A saved key that is missing from this list makes the Single lookup
        ' in WndConfig_OnLoaded throw.
        ColumnsToExport = {
            New WPF.LabeledItem(Of String)("Day", My.Resources.Resources.Day),
            New WPF.LabeledItem(Of String)("Date", My.Resources.Resources._Date),
            New WPF.LabeledItem(Of String)("Event", My.Resources.Resources.Type),
            New WPF.LabeledItem(Of String)("Start", My.Resources.Resources.Start),
            New WPF.LabeledItem(Of String)("Duration", My.Resources.Resources.Length),
            New WPF.LabeledItem(Of String)("Distance", My.Resources.Resources.Distance),
            New WPF.LabeledItem(Of String)("Payable", My.Resources.Resources.Payable),
            New WPF.LabeledItem(Of String)("Worksite", My.Resources.Resources.Worksite),
            New WPF.LabeledItem(Of String)("Operator", My.Resources.Resources._Operator),
            New WPF.LabeledItem(Of String)("Client", My.Resources.Resources.Client),
            New WPF.LabeledItem(Of String)("Comment", My.Resources.Resources.Comment)
        }.ToList()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        If PortailVALVOBEXManager.CanUseTestEnvironments Then
            panelPortailEnvironment.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Checks the radio buttons in the order Prod, Dev, Prototype. IsChecked is a nullable Boolean,
    ''' so Nothing counts as unchecked, and with none checked the result falls back to Prod.
    ''' </summary>
    Private Function GetSelectedPortailEnvironment() As PortailVALVOBEXManager.Environment
        If radProd.IsChecked Then Return PortailVALVOBEXManager.Environment.Prod
        If radDev.IsChecked Then Return PortailVALVOBEXManager.Environment.Dev
        If radProto.IsChecked Then Return PortailVALVOBEXManager.Environment.Prototype
        Return PortailVALVOBEXManager.Environment.Prod
    End Function

    ''' <summary>
    ''' Each listed setting is written under its own name into the config file of the folder
    ''' selected in the combo box, which can differ from the saved DataLocation. Other property
    ''' names are ignored. As an Async Sub, the code that changed the setting does not wait for the
    ''' write.
    ''' </summary>
    Private Async Sub MySettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If cboDatabasePath.SelectedItem Is Nothing Then Return

        Dim fullDatabasePath As String = GetFullDatabasePath(cboDatabasePath.SelectedItem.ToString)

        If e.PropertyName = "FirstDayOfWeek" Then
            Await DatabaseSettings.SetAsync(fullDatabasePath, "FirstDayOfWeek", My.Settings.FirstDayOfWeek)

        ElseIf e.PropertyName = "WeekNumberAjustment" Then
            Await DatabaseSettings.SetAsync(fullDatabasePath, "WeekNumberAjustment", My.Settings.WeekNumberAjustment)

        ElseIf e.PropertyName = "AutoSplitDayOnImport" Then
            Await DatabaseSettings.SetAsync(fullDatabasePath, "AutoSplitDayOnImport", My.Settings.AutoSplitDayOnImport)

        ElseIf e.PropertyName = "MaximumPauseShakeThreshold" Then
            Await DatabaseSettings.SetAsync(fullDatabasePath, "MaximumPauseShakeThreshold", My.Settings.MaximumPauseShakeThreshold)

        ElseIf e.PropertyName = "MaximumPauseSpeedThreshold" Then
            Await DatabaseSettings.SetAsync(fullDatabasePath, "MaximumPauseSpeedThreshold", My.Settings.MaximumPauseSpeedThreshold)

        ElseIf e.PropertyName = "PaidUnpaidDependingOnPausesDetected" Then
            Await DatabaseSettings.SetAsync(fullDatabasePath, "PaidUnpaidDependingOnPausesDetected", My.Settings.PaidUnpaidDependingOnPausesDetected)

        ElseIf e.PropertyName = "MinimumPauseLengthAsDecimalHours" Then
            Await DatabaseSettings.SetAsync(fullDatabasePath, "MinimumPauseLengthAsDecimalHours", My.Settings.MinimumPauseLengthAsDecimalHours)
        End If
    End Sub

    ''' <summary>
    ''' Only the colors are restored. Other values already pushed into My.Settings, or recent paths
    ''' already saved by AddRecentDataPath, stay as they are, and DialogResult is left unset.
    ''' </summary>
    Private Sub BtnAnnuler_Click(sender As Object, e As RoutedEventArgs) Handles btnAnnuler.Click
        My.Settings.VibrationColor = _initialVibrationColor
        My.Settings.SpeedColor = _initialSpeedColor
        My.Settings.BatteryColor = _initialBatteryColor
        My.Settings.NoDataColor = _initialNoDataColor

        Close()
    End Sub

    ''' <summary>
    ''' Hit testing is turned off and a wait cursor is shown while the async save runs. Finally
    ''' restores both after success, a validation message or an unexpected error.
    ''' </summary>
    Private Async Sub BtnConfirmer_Click(sender As Object, e As RoutedEventArgs) Handles btnConfirmer.Click
        Me.IsHitTestVisible = False
        Mouse.OverrideCursor = Cursors.Wait

        Try
            ' Validation runs before any binding is pushed, so throwing here leaves My.Settings
            ' unchanged and the dialog open.
            If chkUseCustomTemplate.IsChecked AndAlso String.IsNullOrEmpty(txtCustomTemplatePath.Text) Then _
                Throw New ApplicationException(My.Resources.Resources.YouMustSpecifyTheCustomTemplateToUse)

            ' Login is checked only when both the user and password fields are filled, against the
            ' environment selected now. If ValidateLogin throws, nothing below runs and no setting
            ' is written.
            If Not String.IsNullOrEmpty(txtUser.Text) AndAlso Not String.IsNullOrEmpty(txtPassword.Password) Then
                Await ValidateLogin(txtUser.Text, txtPassword.Password, GetSelectedPortailEnvironment)
            End If

            ' Language is read before and after pushing both radio bindings to detect a change.
            ' The message text is written in the newly chosen language rather than read from
            ' resources. An unknown language throws NotImplementedException, which reaches the
            ' unexpected-error window.
            Dim initialLanguage = My.Settings.Language
            radFrench.GetBindingExpression(ToggleButton.IsCheckedProperty).UpdateSource()
            radEnglish.GetBindingExpression(ToggleButton.IsCheckedProperty).UpdateSource()

            Dim currentLanguage = My.Settings.Language
            If currentLanguage <> initialLanguage Then
                Dim message As String
                Select Case currentLanguage
                    Case Localization.Languages.French : message = "Vous devez redémarrer l'application pour que la langue soit mise à jour."
                    Case Localization.Languages.English : message = "The application must be restarted for the language to be updated."
                    Case Else : Throw New NotImplementedException
                End Select
                MessageBox.Show(Me, message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            End If


            ' Each UpdateSource writes the control's value into My.Settings and raises
            ' PropertyChanged there. Database-specific values are therefore also written to the
            ' selected folder's config file by MySettings_PropertyChanged.
            cboDatabasePath.GetBindingExpression(ComboBox.SelectedItemProperty).UpdateSource()
            cboFirstDayOfWeek.GetBindingExpression(ComboBox.SelectedValueProperty).UpdateSource()
            intWeekAdjustment.GetBindingExpression(Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of Integer?).ValueProperty).UpdateSource()
            cboDurationHourDisplay.GetBindingExpression(ComboBox.SelectedValueProperty).UpdateSource()
            chkAutoFindPauses.GetBindingExpression(CheckBox.IsCheckedProperty).UpdateSource()
            chkUseFinalApprobation.GetBindingExpression(CheckBox.IsCheckedProperty).UpdateSource()
            txtUser.GetBindingExpression(TextBox.TextProperty).UpdateSource()
            ' An empty field clears the stored password. Otherwise the SecurePassword is stored
            ' through EncryptString, and WndConfig_OnLoaded turns it back into text with
            ' DecryptStringToPlain.
            If String.IsNullOrEmpty(txtPassword.Password) Then
                My.Settings.PortailVALVOBEXPassword = ""
            Else
                My.Settings.PortailVALVOBEXPassword = EncryptString(txtPassword.SecurePassword)
            End If

            radProd.GetBindingExpression(ToggleButton.IsCheckedProperty).UpdateSource()
            radDev.GetBindingExpression(ToggleButton.IsCheckedProperty).UpdateSource()
            radProto.GetBindingExpression(ToggleButton.IsCheckedProperty).UpdateSource()

            chkUseCustomTemplate.GetBindingExpression(CheckBox.IsCheckedProperty).UpdateSource()
            txtCustomTemplatePath.GetBindingExpression(TextBox.TextProperty).UpdateSource()

            ' Moves the chosen folder to the top of the recent list. AddRecentDataPath saves
            ' settings itself, ahead of the full Save below.
            If cboDatabasePath.SelectedItem IsNot Nothing Then _
                AddRecentDataPath(cboDatabasePath.SelectedItem)

            ' Clearing DockSettings and DataColumnIndices, showing every column and restoring the
            ' week column width returns the main layout to its defaults. TriggerRestart was
            ' already set when the reset was requested.
            If _resetLayout Then
                My.Settings.DockSettings = Nothing
                My.Settings.DataColumnIndices = Nothing
                My.Settings.IsDayColumnVisible = True
                My.Settings.IsDateColumnVisible = True
                My.Settings.IsEventColumnVisible = True
                My.Settings.IsStartColumnVisible = True
                My.Settings.IsDurationColumnVisible = True
                My.Settings.IsPaidColumnVisible = True
                My.Settings.IsWorksiteColumnVisible = True
                My.Settings.IsDistanceColumnVisible = True
                My.Settings.IsOperatorColumnVisible = True
                My.Settings.IsClientColumnVisible = True
                My.Settings.IsCommentColumnVisible = True
                My.Settings.WeekColumnWidth = 180.0
            End If

            ' The export list is rebuilt from the multi-select's current selection. It stores Item
            ' keys, not labels, so the saved list does not depend on the UI language.
            My.Settings.ExportedColumns.Clear()
            For Each column As String In multiSelectColumnsToExport.SelectedItems.OfType(Of WPF.LabeledItem(Of String)).Select(Function(l) l.Item)
                My.Settings.ExportedColumns.Add(column)
            Next
            My.Settings.Save()

            ' Not raised on cancel or on any exception path, so listeners only see saved values.
            RaiseEvent OnConfigSaved(Nothing, EventArgs.Empty)

            DialogResult = True
            Close()

        Catch ex As ApplicationException
            ' ApplicationException carries a message meant for the user and keeps the dialog open
            ' for correction; any other exception goes to the unexpected-error window.
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)

        Finally
            Me.IsHitTestVisible = True
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Data locations are folders, and the database is the config.smfdata file inside one, e.g.
    ''' D:\Data becomes D:\Data\config.smfdata.
    ''' </summary>
    Private Function GetFullDatabasePath(databaseFolder As String) As String
        Return IO.Path.Combine(databaseFolder, "config.smfdata")
    End Function

    ''' <summary>
    ''' Accepts only folders that already contain the database file. The folder is added to the
    ''' recent list before it is selected, and that selection change reloads the database-specific
    ''' settings.
    ''' </summary>
    Private Sub BtnSelectDataPath_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectDataPath.Click
        Dim openFolderDialogCible As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog()
        Dim result As Nullable(Of Boolean) = openFolderDialogCible.ShowDialog(Me)
        If result <> True Then Return

        Dim fullDatabasePath As String = GetFullDatabasePath(openFolderDialogCible.SelectedPath)
        If Not IO.File.Exists(fullDatabasePath) Then
            MessageBox.Show(Me, My.Resources.SpecifiedPathIsNotValidDataLocation & vbNewLine & vbNewLine &
                            My.Resources.UnableToFindTheFile & fullDatabasePath, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        AddRecentDataPath(openFolderDialogCible.SelectedPath)
        cboDatabasePath.SelectedItem = openFolderDialogCible.SelectedPath
    End Sub

    ''' <summary>
    ''' Moves dataPath to the front without duplicating it, then drops folders that no longer exist.
    ''' Example: [A, B, C] with B gives [B, A, C], and if A was deleted, [B, C] is saved.
    ''' StringCollection matching is case-sensitive, so paths that differ only in case are kept as
    ''' separate entries.
    ''' </summary>
    Private Sub AddRecentDataPath(dataPath As String)
        Dim recentPaths = My.Settings.RecentDataLocations
        If recentPaths Is Nothing Then _
            recentPaths = New Specialized.StringCollection

        If recentPaths.Contains(dataPath) Then _
            recentPaths.Remove(dataPath)

        recentPaths.Insert(0, dataPath)

        ' Keep only existing paths.
        Dim pathsKept As New Specialized.StringCollection
        For Each path In From p As String In recentPaths.OfType(Of String)
                         Where IO.Directory.Exists(p)
            pathsKept.Add(path)
        Next

        My.Settings.RecentDataLocations = pathsKept
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Refuses to overwrite an existing database file. The initial table names come from localized
    ''' resources, so they follow the UI language at the time of creation.
    ''' </summary>
    Private Sub BtnNewDatabase_OnClick(sender As Object, e As RoutedEventArgs)
        Dim folderBrowser As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog
        Dim result As Nullable(Of Boolean) = folderBrowser.ShowDialog()
        If result <> True Then Return

        Dim fullDatabasePath As String = GetFullDatabasePath(folderBrowser.SelectedPath)
        If IO.File.Exists(fullDatabasePath) Then
            MessageBox.Show(Me, My.Resources.UnableToOverwriteExistingDatabase, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim tableNames As New List(Of String)
        tableNames.Add(My.Resources.Resources.Culvert)
        tableNames.Add(My.Resources.Resources.Road)
        tableNames.Add(My.Resources.Resources.Ditch)
        tableNames.Add(My.Resources.Resources.Grader)
        tableNames.Add(My.Resources.Resources.Transport)
        Database.CreateNewDatabase(fullDatabasePath, tableNames)
        _isNewDatabase = True
        AddRecentDataPath(folderBrowser.SelectedPath)
        cboDatabasePath.SelectedItem = folderBrowser.SelectedPath
    End Sub

    ''' <summary>
    ''' Copies the default report template to the chosen file and opens it with its associated
    ''' application. The existing file is deleted first because File.Copy without overwrite throws
    ''' when the target exists; the dialog's OverwritePrompt has already asked the user.
    ''' </summary>
    Private Sub BtnNewTemplate_OnClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.SaveFileDialog()
        dialog.Filter = My.Resources.ExcelFileFilter
        dialog.OverwritePrompt = True

        Dim result As Nullable(Of Boolean) = dialog.ShowDialog()
        If result <> True Then Return

        If IO.File.Exists(dialog.FileName) Then
            Try
                IO.File.Delete(dialog.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, My.Resources.UnableToOverwriteTheExistingFile, Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End Try
        End If

        IO.File.Copy(Report.ReportManager.DefaultTemplatePath, dialog.FileName)
        txtCustomTemplatePath.Text = dialog.FileName
        Process.Start(txtCustomTemplatePath.Text)
    End Sub

    ''' <summary>
    ''' Only fills the text box. The path reaches My.Settings when BtnConfirmer_Click pushes its
    ''' binding.
    ''' </summary>
    Private Sub BtnOpenTemplate_OnClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog()
        dialog.Filter = My.Resources.ExcelFileFilter

        Dim result As Nullable(Of Boolean) = dialog.ShowDialog()
        If result <> True Then Return

        txtCustomTemplatePath.Text = dialog.FileName
    End Sub

    ''' <summary>
    ''' The button is disabled so the request can't be made twice. The settings themselves are not
    ''' touched until confirmation.
    ''' </summary>
    Private Sub BtnResetLayout_OnClick(sender As Object, e As RoutedEventArgs)
        btnResetLayout.IsEnabled = False
        _resetLayout = True
        _triggerRestart = True
    End Sub

    ''' <summary>
    ''' Pairs with the RemoveHandler in WndConfig_OnUnloaded. Each saved export column must match
    ''' exactly one ColumnsToExport key, otherwise Single throws.
    ''' </summary>
    Private Async Sub WndConfig_OnLoaded(sender As Object, e As RoutedEventArgs)
        AddHandler My.Settings.PropertyChanged, AddressOf MySettings_PropertyChanged

        For Each column As String In My.Settings.ExportedColumns
            multiSelectColumnsToExport.SelectedItems.Add(ColumnsToExport.Single(Function(c) c.Item = column))
        Next

        If Not String.IsNullOrEmpty(My.Settings.PortailVALVOBEXPassword) Then _
            txtPassword.Password = PortailVALVOBEXManager.DecryptStringToPlain(My.Settings.PortailVALVOBEXPassword)

        ' The client selector and the SFTP button appear only for one fixed administrator
        ' username. Max, Min and Height are all raised by 30 so that the size limits don't clamp
        ' the new height.
        If My.Settings.PortailVALVOBEXUsername.ToLower = "admin@portal.example" Then
            lblClient.Visibility = Visibility.Visible
            cboClient.Visibility = Visibility.Visible
            btnFileZilla.Visibility = Visibility.Visible
            MaxHeight += 30
            MinHeight += 30
            Height += 30
        End If

    End Sub

    ''' <summary>
    ''' Does nothing for other accounts. After the sorted list is published, the combo selection is
    ''' synced again with the client ID stored for the selected folder.
    ''' </summary>
    Private Async Function RefreshClients() As Task
        If My.Settings.PortailVALVOBEXUsername.ToLower = "admin@portal.example" Then
            Dim host As String = PortailVALVOBEXManager.Host(GetSelectedPortailEnvironment)
            Dim clientList = Await PortailVALVOBEXManager.GetClients(host)
            _clients = clientList.OrderBy(Function(c) c.Name).ToList
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Clients"))

            RefreshSelectedClientIfNeeded()
        End If
    End Function

    ''' <summary>
    ''' Import is refused unless the combo's folder is the saved DataLocation. The checks below read
    ''' My.Settings.DataLocation, and the Database calls take no folder argument.
    ''' </summary>
    Private Async Sub BtnImportManagementData_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            If My.Settings.DataLocation <> cboDatabasePath.SelectedItem Then _
                Throw New ApplicationException(My.Resources.Resources.ConfirmDatabaseChangeBeforeManagementDataImport)

            Dim fileDialog As New Microsoft.Win32.OpenFileDialog()
            fileDialog.Filter = My.Resources.DALNORELDatabaseDialogFilter

            Dim result As Nullable(Of Boolean) = fileDialog.ShowDialog(Me)
            If result <> True Then Return

            ' The window is disabled only after a file is chosen. Finally enables it again on
            ' every exit, including the early Return when the dialog is cancelled.
            IsEnabled = False

            Try
                If String.IsNullOrEmpty(My.Settings.DataLocation) Then Throw New ApplicationException(My.Resources.Resources.MustSpecifyDataLocationInSettings)
                If Not IO.Directory.Exists(My.Settings.DataLocation) Then Throw New ApplicationException(My.Resources.Resources.UnableToFindTheDataLocationSpecifiedInTheSettings)
                Database.ValidateDatabase()

            Catch ex As Database.DatabaseMissingException
                ' Known database states are turned into ApplicationException so the outer handler
                ' shows a plain message instead of the unexpected-error window.
                Throw New ApplicationException(My.Resources.Resources.UnableToFindDatabaseInDataLocation)
            Catch ex As Database.OutOfDateDatabaseException
                Throw New ApplicationException(My.Resources.Resources.DatabaseOutOfDate)
            End Try

            Await Database.ImportManagementDataAsync(fileDialog.FileName)

            MessageBox.Show(Me, My.Resources.Resources.OperationCompleted, Title, MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Applies all settings stored in the selected folder's config file to My.Settings. The change
    ''' handler is detached during the load so those assignments are not written straight back to
    ''' the same file. The IsLoaded check skips selection changes raised before the window has
    ''' loaded.
    ''' </summary>
    Private Async Sub RefreshDatabaseSpecificSettings()
        If Not IsLoaded OrElse cboDatabasePath.SelectedItem Is Nothing Then Return

        Dim settings = Await DatabaseSettings.GetAllAsync(GetFullDatabasePath(cboDatabasePath.SelectedItem.ToString))

        Try
            RemoveHandler My.Settings.PropertyChanged, AddressOf MySettings_PropertyChanged
            ConfigManager.LoadFromDatabaseSettings(settings)
        Finally
            AddHandler My.Settings.PropertyChanged, AddressOf MySettings_PropertyChanged
        End Try
    End Sub

    ''' <summary>
    ''' RefreshDatabaseSpecificSettings is an Async Sub, so it is not awaited and may finish after
    ''' this handler returns.
    ''' </summary>
    Private Sub CboDatabasePath_OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        RefreshSelectedClientIfNeeded()
        RefreshDatabaseSpecificSettings()
    End Sub

    ''' <summary>
    ''' True while code sets cboClient, so CboClient_OnSelectionChanged does not write back to the
    ''' folder the client ID it has just read from it.
    ''' </summary>
    Private _suppressCboClientSelectionChanged As Boolean

    Private Sub RefreshSelectedClientIfNeeded()
        If Not IsLoaded OrElse My.Settings.PortailVALVOBEXUsername.ToLower <> "admin@portal.example" Then Return

        Try
            _suppressCboClientSelectionChanged = True

            If cboDatabasePath.SelectedItem Is Nothing Then
                cboClient.SelectedItem = Nothing
                Return
            End If

            ' The client ID is read from the selected data folder. Setting SelectedValue picks the
            ' matching entry in Clients, if that list has been loaded.
            Dim clientID As String = FTP.FTPManager.GetClientID(cboDatabasePath.SelectedItem)
            cboClient.SelectedValue = clientID

        Finally
            _suppressCboClientSelectionChanged = False
        End Try
    End Sub

    ''' <summary>
    ''' If the update is cancelled, the OperationCanceledException is swallowed and no message is
    ''' shown.
    ''' </summary>
    Private Async Sub BtnUpdate_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Await UpdateManager.UpdatePrisaVio(Me)
        Catch ex As OperationCanceledException

        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' A single left click anywhere on the multi-select opens its drop-down. Clicks on its
    ''' ToggleButton are left to that button.
    ''' </summary>
    Private Sub UIElement_OnMouseUp(sender As Object, e As MouseButtonEventArgs)
        If Not (TypeOf e.OriginalSource Is Primitives.ToggleButton) AndAlso e.ClickCount = 1 AndAlso e.ChangedButton = MouseButton.Left Then
            CType(sender, C1.WPF.Input.C1MultiSelect).IsDroppedDown = True
        End If
    End Sub

    Private Sub BtnAutoSplitSettings_OnClick(sender As Object, e As RoutedEventArgs)
        Dim autoSplitSettings As New WndAutoSplitSettings With {.Owner = Me}
        autoSplitSettings.ShowDialog()
    End Sub

    ''' <summary>
    ''' Turning final approval on asks for a password. Its UTF-8 bytes are hashed with SHA-256, and
    ''' BitConverter's dash-separated uppercase hex, with the dashes removed, must match the
    ''' constant. A cancel or a mismatch unchecks the box, which raises Unchecked rather than
    ''' Checked, so the prompt does not loop. IsLoaded keeps the initial binding from prompting.
    ''' </summary>
    Private Sub ChkUseFinalApprobation_OnChecked(sender As Object, e As RoutedEventArgs)
        If Not IsLoaded Then Return

        Dim inputBox As New WPF.WndInputBox(My.Resources.Resources.Password, My.Resources.Resources.FinalApproval, "", False)
        inputBox.Owner = Me
        Dim result As Nullable(Of Boolean) = inputBox.ShowDialog()
        If result <> True Then
            chkUseFinalApprobation.IsChecked = False
            Return
        End If

        If BitConverter.ToString(System.Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(inputBox.Value))).Replace("-", "") <> FINAL_APPROVAL_PASSWORD_SHA256 Then
            MessageBox.Show(Me, My.Resources.Resources.ThePasswordIsInvalid, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            chkUseFinalApprobation.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Like the management import, custom columns can be edited only once the combo's folder has
    ''' been confirmed as DataLocation.
    ''' </summary>
    Private Sub BtnCustomColumns_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            If My.Settings.DataLocation <> cboDatabasePath.SelectedItem Then _
                Throw New ApplicationException(My.Resources.Resources.ConfirmDatabaseLocationChangeBeforeModifyingCustomColumns)

            Dim customColumns As New WndCustomColumnsConfig With {.Owner = Me}
            customColumns.ShowDialog()

        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        Finally
            Me.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new project from the selected database. The user picks a destination folder and
    ''' which kinds of data to keep. Each unchecked kind adds its tables to the exclusion list, and
    ''' import history is always excluded.
    ''' </summary>
    Private Async Sub BtnNewProject_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            If cboDatabasePath.SelectedItem Is Nothing Then Throw New ApplicationException(My.Resources.MustSpecifyDataLocationInSettings)
            If Not IO.Directory.Exists(cboDatabasePath.SelectedItem) Then Throw New ApplicationException(My.Resources.UnableToFindTheDataLocationSpecifiedInTheSettings)

            Dim openFolderDialog As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog()
            Dim result As Nullable(Of Boolean) = openFolderDialog.ShowDialog()
            If result <> True Then Return

            Dim dataKeeper As New WndNewProjectDataToKeep
            dataKeeper.Owner = Me
            result = dataKeeper.ShowDialog
            If result <> True Then Return

            Dim fullDatabasePath As String = GetFullDatabasePath(cboDatabasePath.SelectedItem)
            Dim fullDestinationPath As String = Me.GetFullDatabasePath(openFolderDialog.SelectedPath)
            ' Picking the source folder itself as destination is refused here too, since its
            ' config.smfdata already exists.
            If IO.File.Exists(fullDestinationPath) Then
                MessageBox.Show(Me, My.Resources.UnableToOverwriteExistingDatabase, Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            Dim tablesNotCarriedOver As New List(Of String)
            If dataKeeper.chkClients.IsChecked <> True Then tablesNotCarriedOver.Add(Database.Clients.TableSchema.TableName)
            If dataKeeper.chkContractors.IsChecked <> True Then tablesNotCarriedOver.Add(Database.Contractors.TableSchema.TableName)
            If dataKeeper.chkEvents.IsChecked <> True Then tablesNotCarriedOver.Add(Database.Events.TableSchema.TableName)
            If dataKeeper.chkMachines.IsChecked <> True Then tablesNotCarriedOver.Add("Machines")
            If dataKeeper.chkOperators.IsChecked <> True Then tablesNotCarriedOver.Add(Database.Operators.TableSchema.TableName)
            If dataKeeper.chkProfiles.IsChecked <> True Then
                tablesNotCarriedOver.Add(Database.EventsProfiles.TableSchema.TableName)
                tablesNotCarriedOver.Add(Database.OperatorsProfiles.TableSchema.TableName)
                tablesNotCarriedOver.Add(Database.WorksitesProfiles.TableSchema.TableName)
            End If
            If dataKeeper.chkSupervisors.IsChecked <> True Then tablesNotCarriedOver.Add(Database.Supervisors.TableSchema.TableName)
            If dataKeeper.chkWorksites.IsChecked <> True Then tablesNotCarriedOver.Add(Database.Worksites.TableSchema.TableName)

            tablesNotCarriedOver.Add(Database.ImportHistory.TableSchema.TableName)

            Await Database.CreateNewProject(
                                            fullDatabasePath,
                                            fullDestinationPath,
                                            tablesNotCarriedOver
                                           )

            ' Also migrate config
            Dim originalConfigDir = IO.Path.Combine(cboDatabasePath.SelectedItem, "Config")
            ' CreateDirectory does nothing if the folder exists. File.Copy without overwrite
            ' throws if a config file with the same name is already there, and that reaches the
            ' unexpected-error window after the database copy has been made.
            Dim destinationConfigDir = IO.Path.Combine(openFolderDialog.SelectedPath, "Config")
            IO.Directory.CreateDirectory(destinationConfigDir)
            If IO.Directory.Exists(originalConfigDir) Then
                For Each configFile In IO.Directory.GetFiles(originalConfigDir)
                    IO.File.Copy(configFile, IO.Path.Combine(destinationConfigDir, IO.Path.GetFileName(configFile)))
                Next
            End If

            ' The new project becomes the current selection, which reloads its database-specific
            ' settings through CboDatabasePath_OnSelectionChanged.
            AddRecentDataPath(openFolderDialog.SelectedPath)
            cboDatabasePath.SelectedItem = openFolderDialog.SelectedPath

        Catch ex As ApplicationException
            Xceed.Wpf.Toolkit.MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the chosen client ID into the folder given by the combo's text, not SelectedItem. It
    ''' is skipped during programmatic syncs and when that folder does not exist.
    ''' </summary>
    Private Sub CboClient_OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _suppressCboClientSelectionChanged Then Return
        If String.IsNullOrEmpty(cboDatabasePath.Text) OrElse Not IO.Directory.Exists(cboDatabasePath.Text) Then Return

        FTP.FTPManager.ImportClientID(cboDatabasePath.Text, cboClient.SelectedValue)
    End Sub

    ''' <summary>
    ''' Administrator only. It fetches the selected client's password for the current environment
    ''' and builds the FTP configuration from it. It then starts an external program with an sftp
    ''' URL that holds the user, password, host and port.
    ''' </summary>
    Private Async Sub BtnFileZilla_OnClick(sender As Object, e As RoutedEventArgs)
        If My.Settings.PortailVALVOBEXUsername.ToLower <> "admin@portal.example" OrElse cboClient.SelectedValue Is Nothing Then Return

        Dim password = Await PortailVALVOBEXManager.GetClientPWD(cboClient.SelectedValue, GetSelectedPortailEnvironment)
        Dim ftpConfig As FTP.FTPManager.FtpConfiguration = FTP.FTPManager.GetFtpConfiguration(password)
        Process.Start("C:\Program Files\FileZilla FTP Client\filezilla.exe", $"sftp://{ftpConfig.Username}:{ftpConfig.Password}@{ftpConfig.Host}:{ftpConfig.Port}")
    End Sub

    Private Sub WndConfig_OnUnloaded(sender As Object, e As RoutedEventArgs)
        ' My.Settings outlives this window. Without this removal, the handler would keep the
        ' closed window alive and keep writing settings into database files.
        RemoveHandler My.Settings.PropertyChanged, AddressOf MySettings_PropertyChanged

    End Sub

    ''' <summary>
    ''' Shared by the three environment radio buttons: each check reloads the client list from the
    ''' newly selected environment and syncs the client selection again.
    ''' </summary>
    Private Async Sub RadProdDevProto_OnChecked(sender As Object, e As RoutedEventArgs)
        Try
            Await RefreshClients()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me)
        End Try
    End Sub
End Class
End Namespace
