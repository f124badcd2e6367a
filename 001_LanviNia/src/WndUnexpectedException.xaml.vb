' Modal error dialog for an unhandled exception, opened only through the shared Show method
' because the constructor is private. It builds a text report of application name, version,
' exception type, message and stack trace, and shows it in txtDetails. It can also open a mailto
' link carrying the same report to the support address.
Imports System.Windows

Namespace LanviNia
Partial Public Class WndUnexpectedException
    Private ReadOnly _licenseManager As LicenseManager
    Private _exception As Exception

    Private Sub New(ByVal licenseManager As LicenseManager, ByVal exception As Exception)
        InitializeComponent()

        _licenseManager = licenseManager
        _exception = exception
        txtDetails.Text = ErrorMessage(exception)
        Icon = licenseManager._applicationIcon
    End Sub

    Private Sub btnExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnExit.Click
        Close()
    End Sub

    Private Sub btnSendErrorReport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSendErrorReport.Click
        ' Line feeds are turned into URL-encoded CR LF pairs so the report keeps its line breaks
        ' in the mail body.
        System.Diagnostics.Process.Start(String.Format("mailto:support@vendor.example?Subject=[Error Report] {1}&body={0}", ErrorMessage(_exception).Replace(vbLf, "%0D%0A"), _licenseManager._applicationName.Replace(vbLf, "%0D%0A")))
    End Sub

    Public Shared Sub Show(ByVal licenseManager As LanviNia.LicenseManager, ByVal exception As System.Exception)
        Dim wnd As New WndUnexpectedException(licenseManager, exception)
        wnd.ShowDialog()
    End Sub

    Private Function ErrorMessage(ByVal _exception As Exception) As String
        Dim message = ""
        message += _licenseManager._applicationName + vbLf + _licenseManager._applicationVersion + vbLf
        message += vbLf
        message += _exception.GetType().ToString() & vbLf & _exception.Message & vbLf & _exception.StackTrace
        Return message
    End Function
End Class
End Namespace
