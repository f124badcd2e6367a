' Dialog that collects license registration for the product described by a LicenseManager. A
' license type is chosen either through the UscLicenseChoice event or by the constructor's
' optional argument. That choice swaps a UscNewLicense or UscFallbackLicense view into
' ContentControl and enables the register button. Clicking the button calls RegisterLicense on the
' current view through IRegisterLicense and shows either a success message or the exception
' message. Only on success does the window close with DialogResult True.
Imports System.Windows
Imports System.Windows.Input

Namespace LanviNia
Class WndLicense
    Private ReadOnly _licenseManager As LicenseManager

    ''' <summary>
    ''' Title is built from ProductName, so the fields are set first. A preselected license type is
    ''' applied only after InitializeComponent because OnLicenseTypeSelected uses ContentControl and
    ''' btnEnregistrer.
    ''' </summary>
    Sub New(ByVal licenseManager As LicenseManager, Optional ByVal licenseType As LicenseManager.LicenseType? = Nothing)
        _licenseManager = licenseManager
        _ProductName = _licenseManager._applicationName
        _ProductVersion = _licenseManager._applicationVersion
        Icon = _licenseManager._applicationIcon
        Title = ProductName + " - " + Global.Resources.Messages.WndLicense_PremièreUtilisation

        InitializeComponent()

        If (licenseType.HasValue) Then
            OnLicenseTypeSelected(licenseType.Value)
        End If
    End Sub

    Private _ProductName As String
    Public ReadOnly Property ProductName As String
        Get
            Return _ProductName
        End Get
    End Property

    Private _ProductVersion As String
    Public ReadOnly Property ProductVersion As String
        Get
            Return _ProductVersion
        End Get
    End Property

    Private Sub btnWebSite(sender As System.Object, e As System.Windows.RoutedEventArgs)
        System.Diagnostics.Process.Start("http://www.vendor.example")
    End Sub

    Private Sub btnEmail(sender As System.Object, e As System.Windows.RoutedEventArgs)
        System.Diagnostics.Process.Start("mailto:support@vendor.example?subject=" + ProductName)
    End Sub

    Private Sub UscLicenseChoice_OnOnChoiceSelected(sender As Object, e As UscLicenseChoice.ChoiceSelectedEventArgs)
        OnLicenseTypeSelected(e.LicenseType)
    End Sub

    Private Sub OnLicenseTypeSelected(ByVal licenseType As LicenseManager.LicenseType)

        ' Any other enum value throws NotSupportedException, leaving the previous view and button
        ' state unchanged.
        Select Case licenseType
            Case LicenseManager.LicenseType.Online
                ContentControl.Content = New UscNewLicense(_licenseManager)
                btnEnregistrer.IsEnabled = True

            Case LicenseManager.LicenseType.ProductNumber
                ContentControl.Content = New UscFallbackLicense(_licenseManager)
                btnEnregistrer.IsEnabled = True

            Case Else
                Throw New NotSupportedException
        End Select
    End Sub

    Private Sub btnEnregistrer_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnEnregistrer.Click
        Try
            Mouse.OverrideCursor = Cursors.Wait
            ' This fails with an exception if the content is not an IRegisterLicense. The Catch
            ' reports that failure, like any registration error, and the window stays open for
            ' another attempt.
            CType(ContentControl.Content, IRegisterLicense).RegisterLicense()

            Mouse.OverrideCursor = Nothing
            MessageBox.Show(Me, Global.Resources.Messages.LeProduitAÉtéEnregistréAvecSuccès, Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)

            DialogResult = True
            Close()
        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

End Class

End Namespace
