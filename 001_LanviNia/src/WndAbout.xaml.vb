' Fills an About window with the product name, version, a localized long date and the current
' license state, and lets the user open the web site, compose an email or change the online
' license. The constructor sets the fields the rest of the window reads, then calls
' AfficherLicence. AfficherLicence chooses between the fallback-license panel and the
' online-license panel from the license manager's state. After a license change, the same display
' routine runs again to refresh the window.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Web
Imports LanviNia
Imports System.Globalization
Imports Resources

Namespace LanviNia
Public Class WndAbout

    ''' <summary>
    ''' Product name used for the title, the name label and the email request.
    ''' </summary>
    Private ReadOnly _productName As String
    Private _licenseManager As LicenseManager

    Public Sub New(productName As String, version As String, productDate As Date, logo As ImageSource, licenseManager As LicenseManager, Optional cultureInfoOverride As CultureInfo = Nothing)
        _productName = productName
        _licenseManager = licenseManager
        ' Title is built before InitializeComponent, with one resource string in the product name
        ' replaced by another for display.
        Title = Messages.ÀProposDe & productName.Replace(ResourceLoader.bq(3986), ResourceLoader.bq(3759))
        InitializeComponent()
        imgLogo.Source = logo
        lblProductName.Text = _productName
        lblVersion.Content = version


        ' When no override is passed, the current culture formats the date.
        Dim cultureToUse As CultureInfo = If(cultureInfoOverride, CultureInfo.CurrentCulture) 'prends la culture de l'application ou de l,'utilisateur

        ' Picks the first long-date ("D") pattern of the culture that contains neither of two
        ' resource strings, falling back to a resource-string format when none qualifies, then
        ' formats the date with that culture.
        lblDate.Content = productDate.ToString(If(cultureToUse.DateTimeFormat.GetAllDateTimePatterns("D"c).FirstOrDefault(Function(s) Not s.Contains(ResourceLoader.bq(4666)) AndAlso Not s.Contains(ResourceLoader.bq(4673))), ResourceLoader.bq(4273)), cultureToUse)


        AfficherLicence()
    End Sub

    Private Sub AfficherLicence()

        ' A valid fallback license takes precedence: its panel shows the product number and key,
        ' and the online panel is hidden.
        If _licenseManager.FallbackLicenseIsValid() Then
            gridOnlineLicense.Visibility = Visibility.Collapsed
            gridFallbackLicense.Visibility = Visibility.Visible
            txtProductNumber.Text = _licenseManager.FallbackLicenseProductNumber
            txtLicenseNumber.Text = _licenseManager.FallbackLicenseKey
            Return
        End If

        ' Otherwise the online panel is shown, and its info label depends on license type, tested
        ' in the order trial, perpetual, time-limited.
        If _licenseManager.OnlineLicenseExists() Then
            gridOnlineLicense.Visibility = Visibility.Visible
            gridFallbackLicense.Visibility = Visibility.Collapsed
            txtOnlineLicenseNumber.Text = _licenseManager.Key
            If _licenseManager.OnlineLicenseIsTrial() Then
                Dim evaluationRestante = _licenseManager.OnlineLicenseTrialDaysRemaining()
                ' The day count fills placeholder 0, and placeholder 1 gets a resource-string
                ' suffix only when more than one day remains, so 1 day gives an empty suffix.
                lblOnlineLicenseInfo.Content = String.Format(Messages.Évaluation0Jour1Restant1, evaluationRestante, If(evaluationRestante > 1, ResourceLoader.bq(3596), ""))
            ElseIf _licenseManager.OnlineLicenseIsPerpetual() Then
                lblOnlineLicenseInfo.Content = Messages.Perpétuelle
            ElseIf _licenseManager.OnlineLicenseIsTimeLimited() Then
                If _licenseManager.OnlineLicenseIsExpired() Then
                    lblOnlineLicenseInfo.Content = Messages.Expirée
                Else
                    ' The expiry date uses a resource-string format; the null-conditional yields
                    ' Nothing when the manager returns no date.
                    lblOnlineLicenseInfo.Content = Messages.Expiration & String.Format(ResourceLoader.bq(4072), _licenseManager.OnlineLicenseExpiryDate()?.ToString(ResourceLoader.bq(4085)))
                End If
            Else
                ' A license of none of these types keeps the key shown and leaves the info label
                ' as it was.
                Return
            End If
        Else
            ' With no online license, the online panel shows an empty key and the "none" message.
            gridOnlineLicense.Visibility = Visibility.Visible
            gridFallbackLicense.Visibility = Visibility.Collapsed
            txtOnlineLicenseNumber.Text = ""
            lblOnlineLicenseInfo.Content = Messages.Aucune
        End If

    End Sub

    Private Sub btnWebSite(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim process = System.Diagnostics.Process.Start(ResourceLoader.bq(4106))
    End Sub

    Private Sub btnEmail(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Opens the shell handler for a resource string followed by the product name, with the
        ' same replacement as the title, URL-path-encoded.
        Dim process = System.Diagnostics.Process.Start(ResourceLoader.bq(4141) + HttpUtility.UrlPathEncode(_productName.Replace(ResourceLoader.bq(3986), ResourceLoader.bq(3759))))
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub BtnModifyOnlineLicense_OnClick(sender As Object, e As RoutedEventArgs)
        ' Runs the license manager's own registration flow, then rebuilds the display to show the
        ' new license state.
        _licenseManager.RegisterLicense()
        AfficherLicence()
    End Sub

End Class
End Namespace
