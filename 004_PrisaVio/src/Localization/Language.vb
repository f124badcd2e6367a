' Chooses the application language from the saved setting, filling in a default from the system
' culture when none is set. It then applies that language to formatting, resource lookup and WPF
' elements, so it belongs at startup, before resources are read or windows are built.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup

Namespace Localization
Public Class Language

    Public Shared Sub Initialize()

        ' A value of 0 means no choice yet. An English system picks English, any other picks
        ' French, and the choice is written back to the setting.
        If My.Settings.Language = 0 Then
            If CultureInfo.CurrentCulture.TwoLetterISOLanguageName = "en" Then
                My.Settings.Language = Languages.English
            Else
                My.Settings.Language = Languages.French
            End If
        End If

        Dim culture As String = ""
        Select Case My.Settings.Language
            Case Languages.French
                culture = "fr"
            Case Languages.English
                culture = "en"
            Case Else
                culture = "fr"
        End Select

        ' The original number format is kept, so decimal and group separators follow the system
        ' while text follows the chosen language.
        Dim numberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        Dim newCulture As New CultureInfo(culture)
        newCulture.NumberFormat = numberFormatInfo

        CultureInfo.CurrentCulture = newCulture
        CultureInfo.CurrentUICulture = newCulture
        CultureInfo.DefaultThreadCurrentCulture = newCulture
        CultureInfo.DefaultThreadCurrentUICulture = newCulture
        Thread.CurrentThread.CurrentCulture = newCulture
        Thread.CurrentThread.CurrentUICulture = newCulture
        My.Resources.Resources.Culture = newCulture

        ' WPF elements otherwise default their Language to en-US, which sets the culture used in
        ' bindings. Overriding the default metadata applies the chosen culture app-wide.
        FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(culture)))
    End Sub

End Class
End Namespace
