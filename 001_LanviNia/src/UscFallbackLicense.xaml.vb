Namespace LanviNia
    ''' <summary>
    ''' Registration page for the fallback license. It shows the manager's product number, and
    ''' RegisterLicense activates the typed license number after removing a decoded separator. The
    ''' manager must have a fallback license, otherwise the constructor fails.
    ''' </summary>
    Public Class UscFallbackLicense
        Implements IRegisterLicense

        Private _licenseManager As LicenseManager

        Public Sub New(licenseManager As LicenseManager)
            Me._licenseManager = licenseManager
            InitializeComponent()
            Me.txtNumeroProduit.Text = licenseManager.FallbackLicenseObj.ProductNumber
        End Sub

        Public Sub RegisterLicense() Implements IRegisterLicense.RegisterLicense
            If Not _licenseManager.FallbackLicenseObj.Activate(Me.txtNumeroLicense.Text.Replace(General.Base64Decode(Global.Resources.Messages.LQ), "")) Then
                ' Thrown when activation returns False, so the caller can show the localized
                ' error.
                Throw New ApplicationException(Global.Resources.Messages.ErreurMauvaisNuméroDeLicence)
            End If
        End Sub
    End Class
End Namespace
