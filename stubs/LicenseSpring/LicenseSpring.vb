' Stand-in for the LicenseSpring SDK (LicenseSpring.dll), the client of an online licence server.
' Plain stand-in: it contacts no server and always refuses. No licence is ever current (CurrentLicense is
' Nothing), and activation throws LicenseNotFoundException, as the server answers for an unknown key.
' Only the types and members LanviNia calls.

Namespace LicenseSpring

    Public Class ExtendedOptions
        Public Property LicenseFilePath As String
        Public Property CollectNetworkInfo As Boolean
    End Class

    Public Class Configuration
        ''' <summary>
        ''' There is no server to reach, so nothing of the configuration is kept.
        ''' </summary>
        Public Sub New(apiKey As String, sharedKey As String, productCode As String, appName As String, appVersion As String, options As ExtendedOptions)
        End Sub
    End Class

    Public Class LicenseManagerFactory
        Public Function CreateLicenseManager() As LicenseManager
            Return New LicenseManager()
        End Function
    End Class

    Public Class LicenseManager
        Public Sub Initialize(configuration As Configuration)
        End Sub

        ''' <summary>
        ''' No licence is ever current here.
        ''' </summary>
        Public Function CurrentLicense() As ILicense
            Return Nothing
        End Function

        ''' <summary>
        ''' Refuses every key, as the server does for a key it does not know.
        ''' </summary>
        Public Function ActivateLicense(licenseID As LicenseID) As ILicense
            Throw New LicenseNotFoundException("Unknown licence key.")
        End Function

        ''' <summary>
        ''' Nothing is ever stored, so there is nothing to clear.
        ''' </summary>
        Public Sub ClearLocalStorage()
        End Sub
    End Class

    Public Class LicenseID
        ''' <summary>
        ''' There is no server to send the key to, so it is not kept.
        ''' </summary>
        Public Shared Function FromKey(key As String) As LicenseID
            Return New LicenseID()
        End Function
    End Class

    Public Enum LicenseType
        Perpetual
        TimeLimited
    End Enum

    Public Interface IInstallationFileOptions
    End Interface

    Public Class InstallationFile
    End Class

    Public Class Customer
        Public Property Email As String
    End Class

    Public Interface ILicense
        Function Check(Optional options As IInstallationFileOptions = Nothing) As InstallationFile
        Function IsValid() As Boolean
        Function IsTrial() As Boolean
        Function IsExpired() As Boolean
        Function DaysRemaining() As Integer
        Function LastCheckDate() As Date
        Function ValidityPeriod() As Date?
        Function Owner() As Customer
        Function Deactivate(value As Boolean) As Boolean
        Function TimesActivated() As Integer
        Function MaxActivations() As Integer
        Function Key() As String
        Function [Type]() As LicenseType
    End Interface

    Public Class NetworkException
        Inherits Exception
    End Class

    Public Class LicenseActivationException
        Inherits Exception
    End Class

    Public Class LicenseNotFoundException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LicenseInactiveException
        Inherits Exception
    End Class

    Public Class LicenseDeletedException
        Inherits Exception
    End Class

    Public Class LicenseDisabledException
        Inherits Exception
    End Class

    Public Class LicenseExpiredException
        Inherits Exception
    End Class

    Public Class TrialLicenseExpiredException
        Inherits Exception
    End Class

End Namespace
