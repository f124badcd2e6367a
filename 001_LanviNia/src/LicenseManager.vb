Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports LicenseSpring
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace LanviNia
    ''' <summary>
    ''' Keeps one licensing state per name and combines an optional LicenseSpring online manager
    ''' with an optional fallback license stored under a shared data folder. Initialize must succeed
    ''' before ValidateLicense, DeactivateLicense or the count properties are used, because they
    ''' call CheckInitialized. Validation tries the fallback license first, then the online license,
    ''' and then opens the license window; a confirmed window calls ValidateLicense again.
    ''' </summary>
    Public Class LicenseManager
#Region "Declarations"
        ''' <summary>
        ''' Chooses the page the license window opens on. Online is used when no fallback license
        ''' exists, and ProductNumber when no product code created an online manager.
        ''' </summary>
        Public Enum LicenseType
            Online = 0
            ProductNumber = 1
        End Enum
        ''' <summary>
        ''' Maps each name to one lazily created manager, so the state of different names never
        ''' mixes.
        ''' </summary>
        Private Shared _dInstance As New Dictionary(Of String, LicenseManager)
        ''' <summary>
        ''' These two values are passed with the product code to LicenseSpring.Configuration in
        ''' InitializeImpl.
        ''' </summary>
        Private ReadOnly _apiKey As String = "YOUR_LICENSESPRING_API_KEY"
        Private ReadOnly _apiSecret As String = "YOUR_LICENSESPRING_SHARED_KEY"
        Friend _applicationName As String
        Friend _applicationVersion As String
        Friend _applicationIcon As ImageSource
        Private _licenseManagerOnline As LicenseSpring.LicenseManager
        ''' <summary>
        ''' Becomes True after the first server Check that does not throw. Later
        ''' CheckOnlineLicenseImpl calls on this instance then skip both the server call and the
        ''' file permission step.
        ''' </summary>
        Private _checkLocalStorage As Boolean = False
        ''' <summary>
        ''' Makes sure the trial days message appears at most once per instance.
        ''' </summary>
        Private _trialNotificationOnce As Boolean = False
        Private _fallbackScrambleKey As String
        Private _fallbackLicense As Resources.FallbackLicense
        ''' <summary>
        ''' Set only on the last line of InitializeImpl. If directory creation or online setup
        ''' throws, it stays False and a later Initialize call runs the whole setup again.
        ''' </summary>
        Private _initialized As Boolean = False
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Runs on the first use of the type, before any LicenseSpring type is needed, so the
        ''' resolver is already in place when that library must be loaded.
        ''' </summary>
        Shared Sub New()
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AppDomain_OnAssemblyResolve
        End Sub

        ''' <summary>
        ''' Private so that instances come only from Instance.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region "Assembly Resolve"
        ''' <summary>
        ''' Turns the requested full name into a library name, either by cutting it at the first
        ''' comma when a marker is present or by removing another marker, and then applies one
        ''' replacement. It loads the embedded byte array from the Messages resources only when that
        ''' name contains the resource key and lacks the tested ending. In every other case it
        ''' returns Nothing, so the runtime's normal resolution failure applies.
        ''' </summary>
        Private Shared Function AppDomain_OnAssemblyResolve(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
            Dim libraryName As String = If(e.Name.Contains(General.Base64Decode(Resources.Messages.JixPbmcixWZXJzaWVuPQ)), e.Name.Substring(0, e.Name.IndexOf(","c)), e.Name.Replace(General.Base64Decode(Resources.Messages.LCBDdWx0dXJlPXVz), ""))
            libraryName = libraryName.Replace(General.Base64Decode(Resources.Messages.ImRvdCI), General.Base64Decode(Resources.Messages.X0Q))
            If Not libraryName.Contains(General.Base64Decode(Resources.Messages.TGljZW5zZVNwcmluZy5kbGw)) Then
                Return Nothing
            End If
            If libraryName.EndsWith(General.Base64Decode(Resources.Messages.LmRsbA)) Then
                Return Nothing
            End If
            ' The byte array is looked up by the same decoded key that the containment test used.
            ' If the resource is missing, bytes is Nothing and Assembly.Load throws.
            Dim bytes() As Byte = DirectCast(Resources.Messages.ResourceManager.GetObject(General.Base64Decode(Resources.Messages.TGljZW5zZVNwcmluZy5kbGw)), Byte())
            Dim ressembly As Assembly = Assembly.Load(bytes)
            Return ressembly
        End Function
#End Region

#Region "Properties"
        ''' <summary>
        ''' The default name "" gives the default manager. Every other name gets an independent
        ''' manager, and each one needs its own Initialize call.
        ''' </summary>
        Public Shared ReadOnly Property Instance(Optional name As String = "") As LicenseManager
            Get
                If Not _dInstance.ContainsKey(name) Then
                    _dInstance(name) = New LicenseManager()
                End If
                Return _dInstance(name)
            End Get
        End Property
        Friend ReadOnly Property FallbackLicenseObj As Resources.FallbackLicense
            Get
                Return _fallbackLicense
            End Get
        End Property
        ''' <summary>
        ''' Builds CommonApplicationData, then a decoded folder, then _applicationName. Both the
        ''' LicenseSpring license file and the fallback license use this path. Path.Combine throws
        ''' on a Nothing name, so read it only after InitializeImpl has set _applicationName.
        ''' </summary>
        Friend ReadOnly Property OnlineLicenseLocalStoragePath As String
            Get
                Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), General.Base64Decode(Resources.Messages.CompanyDataFolder)), _applicationName)
            End Get
        End Property
#End Region

#Region "Public Methods"
        ' Initialize ' 
        ' --------------- ' 
        Public Sub Initialize(fallbackScrambleKey As String, applicationName As String, applicationVersion As String, applicationIcon As ImageSource)
            ' The overloads without a product code pass "", so no online manager is created and
            ' only the fallback license is available.
            InitializeImpl("", fallbackScrambleKey, applicationName, applicationVersion, applicationIcon)
        End Sub
        Public Sub Initialize(fallbackScrambleKey As String, applicationName As String, applicationVersion As String, applicationIcon As Bitmap)
            ' Bitmap and Icon are turned into a WPF ImageSource before they are stored.
            InitializeImpl("", fallbackScrambleKey, applicationName, applicationVersion, TypeConvertFromImageSourceToImageSource(applicationIcon))
        End Sub
        Public Sub Initialize(fallbackScrambleKey As String, applicationName As String, applicationVersion As String, applicationIcon As Icon)
            InitializeImpl("", fallbackScrambleKey, applicationName, applicationVersion, TypeConvertFromImageSourceToIcon(applicationIcon))
        End Sub

        ''' <summary>
        ''' A non-empty product code here causes InitializeImpl to create and configure the
        ''' LicenseSpring manager.
        ''' </summary>
        Public Sub Initialize(productCode As String, fallbackScrambleKey As String, applicationName As String, applicationVersion As String, applicationIcon As ImageSource)
            InitializeImpl(productCode, fallbackScrambleKey, applicationName, applicationVersion, applicationIcon)
        End Sub
        Public Sub Initialize(productCode As String, fallbackScrambleKey As String, applicationName As String, applicationVersion As String, applicationIcon As Bitmap)
            InitializeImpl(productCode, fallbackScrambleKey, applicationName, applicationVersion, TypeConvertFromImageSourceToImageSource(applicationIcon))
        End Sub
        Public Sub Initialize(productCode As String, fallbackScrambleKey As String, applicationName As String, applicationVersion As String, applicationIcon As Icon)
            InitializeImpl(productCode, fallbackScrambleKey, applicationName, applicationVersion, TypeConvertFromImageSourceToIcon(applicationIcon))
        End Sub
        ''' <summary>
        ''' Once a call succeeds, later calls return at once. Changing the name, version or icon
        ''' therefore needs another Instance name. The name is assigned first because
        ''' OnlineLicenseLocalStoragePath depends on it.
        ''' </summary>
        Private Sub InitializeImpl(productCode As String, fallbackScrambleKey As String, applicationName As String, applicationVersion As String, applicationIcon As ImageSource)
            If _initialized Then
                Return
            End If

            _applicationName = applicationName
            _applicationVersion = applicationVersion
            _applicationIcon = applicationIcon

            'Initialisation gestionnaire fallback
            '------------------------------------
            _fallbackScrambleKey = fallbackScrambleKey
            Try
                ' An empty scramble key skips the fallback license. Any constructor error is
                ' swallowed and leaves _fallbackLicense as Nothing. In both cases ValidateLicense
                ' later opens the window on the Online page.
                If Not String.IsNullOrEmpty(_fallbackScrambleKey) Then _fallbackLicense = New Resources.FallbackLicense(_fallbackScrambleKey, _applicationName, OnlineLicenseLocalStoragePath)
            Catch ex As Exception
            End Try

            'Vérification et création du répertoire d'enregistrement de la license online
            '----------------------------------------------------------------------------
            Try
                ' The folder must exist before LicenseSpring is given it as LicenseFilePath. A
                ' failure reaches the caller of Initialize as an ApplicationException with a
                ' localized message.
                If Not Directory.Exists(OnlineLicenseLocalStoragePath) Then
                    Dim createdDirectory As DirectoryInfo = Directory.CreateDirectory(OnlineLicenseLocalStoragePath)
                End If
            Catch ex As Exception
                Throw New ApplicationException(Resources.Messages.ImpossibleDeCréerLeRépertoirePourEnregistrerLaLicence)
            End Try

            Try
                If Not String.IsNullOrEmpty(productCode) Then
                    'Initialisation gestionnaire online
                    '----------------------------------
                    Dim options As New ExtendedOptions With {.LicenseFilePath = OnlineLicenseLocalStoragePath, .CollectNetworkInfo = True}
                    ' The configuration bundles the credentials, the product code, the application
                    ' name and version, and options that point local storage at the shared folder.
                    Dim lsLicense As New LicenseSpring.Configuration(_apiKey, _apiSecret, productCode, applicationName, applicationVersion, options)
                    Dim factory As New LicenseManagerFactory()
                    _licenseManagerOnline = factory.CreateLicenseManager()
                    _licenseManagerOnline.Initialize(lsLicense)
                End If
            Catch ex As Exception
                ' Any factory or Initialize failure is reported to the caller of Initialize as one
                ' localized ApplicationException.
                Throw New ApplicationException(Resources.Messages.ImpossibleDInitialiserLeGestionnaireDeLicence)
            End Try

            _initialized = True
        End Sub
        ''' <summary>
        ''' Saves the icon into memory, rewinds the stream and decodes it with OnLoad. The frame
        ''' keeps its pixels after Using disposes the stream; without OnLoad the image would depend
        ''' on the closed stream.
        ''' </summary>
        Private Shared Function TypeConvertFromImageSourceToIcon(sourceIcon As Icon) As ImageSource
            Using stream = New MemoryStream()
                sourceIcon.Save(stream)
                Dim position As Long = stream.Seek(0, SeekOrigin.Begin)
                Return BitmapFrame.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
            End Using
        End Function
        ''' <summary>
        ''' Same method as for the icon, but the bitmap is written as PNG before it is decoded.
        ''' </summary>
        Private Shared Function TypeConvertFromImageSourceToImageSource(sourceBitmap As Bitmap) As ImageSource
            Using stream = New MemoryStream()
                sourceBitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                Dim position As Long = stream.Seek(0, SeekOrigin.Begin)
                Return BitmapFrame.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
            End Using
        End Function

        ' Licence validity '
        ' ---------------- ' 
        Public Function ValidateLicense() As Boolean
            Return ValidateLicenseImpl()
        End Function
        ''' <summary>
        ''' CheckInitialized sits outside the Try, so an uninitialized call reaches the caller as
        ''' InvalidOperationException. If a fallback key is present but invalid, an error box
        ''' appears first and the online license is still tried.
        ''' </summary>
        Private Function ValidateLicenseImpl() As Boolean
            CheckInitialized()

            Try
                Dim fallbackLicenseOk = FallbackLicenseExists() AndAlso CheckFallbackLicence()
                If fallbackLicenseOk Then Return True

                Dim onlineLicenseOk = OnlineLicenseExists() AndAlso CheckOnlineLicenseImpl()
                If onlineLicenseOk Then Return True

                ' Without an online manager the window opens on ProductNumber. Without a fallback
                ' it opens on Online. When both exist, Nothing is passed and the user chooses.
                If _licenseManagerOnline Is Nothing Then Return ShowWndLicense(LicenseType.ProductNumber)
                If _fallbackLicense Is Nothing Then Return ShowWndLicense(LicenseType.Online)
                Return ShowWndLicense()
            Catch ex As ApplicationException
                Dim result As MessageBoxResult = MessageBox.Show(ex.Message, _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            Catch ex As Exception
                WndUnexpectedException.Show(Me, ex)
                Return False
            End Try
        End Function

        ' Register Licence '
        ' ---------------- '
        Public Sub RegisterLicense()
            ' Uses the same page selection as validation, but it also forces Online when an online
            ' license already exists. The window result is ignored, and CheckInitialized is not
            ' called here.
            If _licenseManagerOnline IsNot Nothing Then
                If OnlineLicenseExists() OrElse _fallbackLicense Is Nothing Then
                    Dim checkLicenseImplResult = ShowWndLicense(LicenseType.Online)
                Else
                    Dim checkLicenseImplResult = ShowWndLicense()
                End If
            Else
                Dim checkLicenseImplResult = ShowWndLicense(LicenseType.ProductNumber)
            End If

        End Sub
        ''' <summary>
        ''' A confirmed dialog validates again through ValidateLicense. If that still finds no valid
        ''' license, the window can open again. A cancelled or closed dialog returns False.
        ''' </summary>
        Private Function ShowWndLicense(Optional selectedType As LicenseType? = Nothing) As Boolean

            Dim licenseWindow As New WndLicense(Me, selectedType)

            If licenseWindow.ShowDialog() Then
                Return ValidateLicense()
            Else
                Return False
            End If

        End Function

        ' Online License ' 
        ' --------------'
        Public Function OnlineLicenseExists() As Boolean
            ' True only when an online manager exists and LicenseSpring reports a current license.
            ' A license that is present can still be invalid.
            Return _licenseManagerOnline IsNot Nothing AndAlso _licenseManagerOnline.CurrentLicense() IsNot Nothing
        End Function

        ' Fallback License '
        ' ----------------'
        Public Function FallbackLicenseExists() As Boolean
            ' The fallback license counts as existing only when the object was created and holds a
            ' non-empty Key.
            Return _fallbackLicense IsNot Nothing AndAlso Not String.IsNullOrEmpty(_fallbackLicense.Key)
        End Function
#End Region

#Region "Private Methods"
        Private Sub CheckInitialized()
            If Not _initialized Then Throw New InvalidOperationException(General.Base64Decode("VGhpcyBMaWNlbnNlTWFuYWdlciBoYXNuJ3QgYmVlbiBpbml0aWFsaXplZA"))
        End Sub

        ''' <summary>
        ''' The first call asks the server to check the license, opens the local storage file to all
        ''' users and shows the trial notice once. Online failures are turned into a message box
        ''' with False, or into an ApplicationException for the offline grace rules.
        ''' </summary>
        Private Function CheckOnlineLicenseImpl() As Boolean
            Try
                If Not _checkLocalStorage Then
                    Dim installationFileOptions As IInstallationFileOptions = Nothing
                    ' Check contacts the server. When it cannot reach the server, it throws
                    ' NetworkException, which leads to the offline grace handling below.
                    Dim checkedFile As InstallationFile = _licenseManagerOnline.CurrentLicense().Check(installationFileOptions)

                    'Possibilité de modification du tampon local'
                    Try
                        ' When the stored file exists, an Allow FullControl rule for the WorldSid
                        ' (Everyone) is added. Any permission error is ignored.
                        Dim licenseFilePath = Path.Combine(OnlineLicenseLocalStoragePath, General.Base64Decode(Resources.Messages.TE9DQUxfU1RPUkFHRQ))
                        If File.Exists(licenseFilePath) Then
                            Dim licenseFile = New FileInfo(licenseFilePath)
                            Dim accesControl As FileSecurity = licenseFile.GetAccessControl()
                            accesControl.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.FullControl, InheritanceFlags.None,
                                                                   PropagationFlags.NoPropagateInherit,
                                                                   AccessControlType.Allow))
                            licenseFile.SetAccessControl(accesControl)
                        End If
                    Catch ex As Exception
                    End Try
                    ' This is set even when the permission step failed, so that step and the
                    ' server Check are not tried again on this instance.
                    _checkLocalStorage = True
                End If

                If Not _trialNotificationOnce AndAlso _licenseManagerOnline.CurrentLicense() IsNot Nothing AndAlso _licenseManagerOnline.CurrentLicense().IsValid() AndAlso _licenseManagerOnline.CurrentLicense().IsTrial() Then
                    Dim currentLicenseTrialDaysRemaining As Integer = _licenseManagerOnline.CurrentLicense().DaysRemaining()
                    ' DaysRemaining fills the first slot. A decoded suffix fills the second slot
                    ' only when more than one day remains: 3 days gets the suffix, and 1 day gets
                    ' an empty string.
                    Dim result As MessageBoxResult = MessageBox.Show(String.Format(Resources.Messages.VotreLicenceDÉvaluationExpireDans0Jour1, _licenseManagerOnline.CurrentLicense().DaysRemaining(), If(_licenseManagerOnline.CurrentLicense().DaysRemaining() > 1, General.Base64Decode(Resources.Messages.cw), "")), _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)

                    _trialNotificationOnce = True
                End If
                Return True
            Catch ex As NetworkException
                ' Offline handling. A license that is valid locally stays usable for 30 days after
                ' LastCheckDate. For example, 12.3 days gives Ceiling 13 and 17 days remaining. At
                ' 29.5 days the result is 0, which still returns True. Beyond 30 days an exception
                ' is thrown.
                If _licenseManagerOnline.CurrentLicense().IsValid() Then
                    Dim localCheck = DateTime.Now - _licenseManagerOnline.CurrentLicense().LastCheckDate()
                    If localCheck.TotalDays > 30 Then
                        Throw New ApplicationException(Resources.Messages.LeDélaiDeValidationDeLicenceEstExpiréVousDevezVousConnecterÀInternetPourRéactiverLaLicence)
                    Else
                        Dim daysRemaining As Double = 30 - Math.Ceiling(localCheck.TotalDays)
                        ' Exactly 1 uses the singular message. Any other count is written as a
                        ' number followed by the plural text.
                        Dim messageFinal As String = If(daysRemaining = 1, Resources.Messages._1JourRestantAvantDeDevoirValiderLaLicenceParInternet, daysRemaining.ToString() & Resources.Messages.JoursRestantsAvantDeDevoirValiderLaLicenceParInternet)

                        Dim result As MessageBoxResult = MessageBox.Show(messageFinal, _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                        Return True
                    End If
                Else
                    ' Thrown from inside a Catch, so the sibling catch clauses below do not see
                    ' it; it reaches ValidateLicenseImpl, which shows its message.
                    Throw New ApplicationException(Resources.Messages.VousNAvezPasDeConnexionInternetVotreLicenceNePeutPasÊtreVérifiée)
                End If
            Catch ex As LicenseInactiveException
                ' The contact address is the owner email from the current license. Returning False
                ' lets ValidateLicenseImpl go on to the license window.
                Dim result As MessageBoxResult = MessageBox.Show(String.Format(Resources.Messages.VotreLicenceEstInactiveVeuillezContacter0, _licenseManagerOnline.CurrentLicense().Owner().Email), _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            Catch ex As LicenseDeletedException
                Dim result As MessageBoxResult = MessageBox.Show(String.Format(Resources.Messages.VotreLicenceAÉtéSuppriméeVeuillezContacter0, _licenseManagerOnline.CurrentLicense().Owner().Email), _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            Catch ex As LicenseDisabledException
                Dim result As MessageBoxResult = MessageBox.Show(String.Format(Resources.Messages.VotreLicenceAÉtéDésactivéeVeuillezContacter0, _licenseManagerOnline.CurrentLicense().Owner().Email), _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            Catch ex As TrialLicenseExpiredException
                Dim result As MessageBoxResult = MessageBox.Show(Resources.Messages.VotreLicenceDÉvaluationEstExpirée, _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            Catch ex As LicenseExpiredException
                Dim result As MessageBoxResult = MessageBox.Show(Resources.Messages.VotreLicenceEstExpirée, _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            Catch ex As Exception
                Dim result As MessageBoxResult = MessageBox.Show(ex.Message, _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            End Try

        End Function

        Private Function CheckFallbackLicence() As Boolean
            ' The Nothing test makes the method safe to call even without a fallback. Any invalid
            ' state shows the error message before returning False.
            If (_fallbackLicense Is Nothing) OrElse (Not _fallbackLicense.IsValid()) Then
                Dim result As MessageBoxResult = MessageBox.Show(Resources.Messages.ErreurLeNuméroDeLicenceEstInvalideVeuillezContacterSupportValvobexCa, _applicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            Else
                Return True
            End If
        End Function
#End Region

#Region "Actions"
        ''' <summary>
        ''' The online license takes priority over the fallback. A network failure during
        ''' deactivation skips ClearLocalStorage and becomes an ApplicationException. Other
        ''' exceptions reach the caller.
        ''' </summary>
        Public Sub DeactivateLicense()
            CheckInitialized()

            If OnlineLicenseExists() Then
                Try
                    Dim deactivateCurrentLicense As Boolean = _licenseManagerOnline.CurrentLicense().Deactivate(False)
                    ' Clearing storage after deactivation makes OnlineLicenseExists return False,
                    ' so the next validation no longer finds the old license.
                    _licenseManagerOnline.ClearLocalStorage()
                Catch x As NetworkException
                    Throw New ApplicationException(Resources.Messages.VousDevezÊtreConnectéÀInternetPourDésactiverVotreLicence)
                End Try
            ElseIf FallbackLicenseExists() Then
                _fallbackLicense.Deactivate()
            Else
                Throw New ApplicationException(Resources.Messages.AucuneLicenceActive)
            End If
        End Sub

#Region "Online License"
        ''' <summary>
        ''' Throws ApplicationException unless the online license is valid. Like the other members
        ''' below, it dereferences _licenseManagerOnline and so needs an instance initialized with a
        ''' product code.
        ''' </summary>
        Public ReadOnly Property TimesActivated As Integer
            Get
                CheckInitialized()

                CheckOnlineLicense()
                Return CInt(_licenseManagerOnline.CurrentLicense().TimesActivated())
            End Get
        End Property
        Public ReadOnly Property MaxActivations As Integer
            Get
                CheckInitialized()
                CheckOnlineLicense()
                Return CInt(_licenseManagerOnline.CurrentLicense().MaxActivations())
            End Get
        End Property
        Public ReadOnly Property Key As String
            Get
                CheckInitialized()
                Dim currentLicense As ILicense = _licenseManagerOnline.CurrentLicense()
                ' The key is read without any validity check. The result is Nothing when no
                ' license is stored.
                Return If(currentLicense Is Nothing, Nothing, currentLicense.Key())
            End Get
        End Property

        Public Function OnlineLicenseIsValid() As Boolean
            Dim currentLicense As ILicense = _licenseManagerOnline.CurrentLicense()
            Return currentLicense IsNot Nothing AndAlso currentLicense.IsValid()
        End Function

        Public Function OnlineLicenseIsPerpetual() As Boolean
            Dim currentLicense As ILicense = _licenseManagerOnline.CurrentLicense()
            Return currentLicense IsNot Nothing AndAlso currentLicense.Type() = LicenseSpring.LicenseType.Perpetual
        End Function

        Public Function OnlineLicenseIsTimeLimited() As Boolean
            Dim currentLicense As ILicense = _licenseManagerOnline.CurrentLicense()
            Return currentLicense IsNot Nothing AndAlso currentLicense.Type() = LicenseSpring.LicenseType.TimeLimited
        End Function

        Public Function OnlineLicenseExpiryDate() As DateTime?
            Dim currentLicense As ILicense = _licenseManagerOnline.CurrentLicense()
            ' Without a current license this returns Nothing, not a default date.
            Return If(currentLicense Is Nothing, CType(Nothing, DateTime?), currentLicense.ValidityPeriod())
        End Function

        Public Function OnlineLicenseIsExpired() As Boolean
            Dim currentLicense As ILicense = _licenseManagerOnline.CurrentLicense()
            Return (If(currentLicense IsNot Nothing, currentLicense.IsExpired(), False))
        End Function

        Public Function OnlineLicenseIsTrial() As Boolean
            Dim currentLicense As ILicense = _licenseManagerOnline.CurrentLicense()
            Return (currentLicense IsNot Nothing) AndAlso currentLicense.IsTrial()
        End Function

        Public Function OnlineLicenseTrialDaysRemaining() As Integer
            Dim currentLicense As ILicense = _licenseManagerOnline.CurrentLicense()
            ' Returns 0 when there is no current license, the same as an exhausted trial.
            Return If(currentLicense IsNot Nothing, currentLicense.DaysRemaining(), 0)
        End Function
#End Region

#Region "Fallback license"
        Public Function FallbackLicenseIsValid() As Boolean
            Return _fallbackLicense IsNot Nothing AndAlso _fallbackLicense.IsValid()
        End Function

        Public ReadOnly Property FallbackLicenseProductNumber As String
            Get
                ' This needs a fallback license that was created. When the scramble key was empty
                ' or its constructor failed, the field is Nothing.
                Return _fallbackLicense.ProductNumber
            End Get
        End Property

        Public ReadOnly Property FallbackLicenseKey As String
            Get
                Return _fallbackLicense.Key
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Turns a missing or invalid online license into the localized "no active license"
        ''' ApplicationException used by the count properties.
        ''' </summary>
        Private Sub CheckOnlineLicense()
            If OnlineLicenseIsValid() Then Return
            Throw New ApplicationException(Resources.Messages.AucuneLicenceActive)
        End Sub

        ''' <summary>
        ''' Passes the identifier straight to LicenseSpring. Exceptions are not caught here, so they
        ''' reach the caller.
        ''' </summary>
        Friend Function ActivateOnlineLicense(licenseID As LicenseID) As ILicense
            Return _licenseManagerOnline.ActivateLicense(licenseID)
        End Function
#End Region

    End Class
End Namespace
