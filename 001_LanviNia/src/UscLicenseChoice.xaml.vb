Imports System.Windows

Namespace LanviNia
    ''' <summary>
    ''' Choice page whose two buttons raise OnChoiceSelected with Online or ProductNumber. The
    ''' subscriber decides what happens next.
    ''' </summary>
    Public Class UscLicenseChoice
        Public Class ChoiceSelectedEventArgs
            Inherits EventArgs
            Public ReadOnly Property LicenseType As LicenseManager.LicenseType

            Public Sub New(licenseType As LicenseManager.LicenseType)
                Me.LicenseType = licenseType
            End Sub
        End Class

        ''' <summary>
        ''' Subscribers read the chosen value from ChoiceSelectedEventArgs.LicenseType. This control
        ''' performs no other work.
        ''' </summary>
        Public Event OnChoiceSelected As EventHandler(Of ChoiceSelectedEventArgs)

        Private Sub BtnNewLicense_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
            RaiseEvent OnChoiceSelected(Me, New ChoiceSelectedEventArgs(LicenseManager.LicenseType.Online))
        End Sub
        Private Sub BtnFallbackLicense_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
            RaiseEvent OnChoiceSelected(Me, New ChoiceSelectedEventArgs(LicenseManager.LicenseType.ProductNumber))
        End Sub
    End Class
End Namespace
