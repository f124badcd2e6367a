' Collects a four-group license key through four text boxes and activates it online through the
' shared license manager. Pasting a dash-separated key into any box fills all four boxes at once,
' and typing a complete group moves focus to the next box. RegisterLicense, the IRegisterLicense
' entry point, checks that every group holds exactly four characters, joins the groups, asks the
' license manager for online activation, checks the resulting license and then deactivates any
' fallback license. Library license failures are rethrown as ApplicationException carrying a
' localized message for the caller to show.
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Resources

Namespace LanviNia

    Partial Public Class UscNewLicense
        Implements IRegisterLicense

        ''' <summary>
        ''' License manager supplied by the caller, used for online activation and for deactivating
        ''' the fallback license once activation succeeds.
        ''' </summary>
        Private ReadOnly _licenseManager As LicenseManager


#Region "Constructor"

        Public Sub New(licenseManager As LicenseManager)
            _licenseManager = licenseManager

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            DataObject.AddPastingHandler(txtNumeroLicense1, AddressOf OnPaste)
            ' All four boxes share one paste handler, so a full key pasted into any group fills
            ' every group.
            DataObject.AddPastingHandler(txtNumeroLicense2, AddressOf OnPaste)
            DataObject.AddPastingHandler(txtNumeroLicense3, AddressOf OnPaste)
            DataObject.AddPastingHandler(txtNumeroLicense4, AddressOf OnPaste)

        End Sub

        ''' <summary>
        ''' Permet de controler le coller dans le textbox pour remplir le numéro de licence automatiquement
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub OnPaste(sender As Object, e As DataObjectPastingEventArgs)
            Dim data = e.SourceDataObject

            ' Only Unicode text is handled, with format conversion allowed; any other paste keeps
            ' its default behavior.
            If Not data.GetDataPresent(DataFormats.UnicodeText, True) Then
                Return
            End If

            Dim text = CStr(data.GetData(DataFormats.UnicodeText))

            ' For example "ABCD-EFGH-IJKL-MNOP" splits into four parts, while text with any other
            ' number of dashes is left to the normal paste into the single box.
            Dim splittedText = text.Split("-"c)

            If splittedText.Count = 4 Then
                ' Each part is trimmed and cut to its first four characters, so " abcdef" becomes
                ' "abcd".
                txtNumeroLicense1.Text = New String(splittedText(0).Trim().Take(4).ToArray())
                txtNumeroLicense2.Text = New String(splittedText(1).Trim().Take(4).ToArray())
                txtNumeroLicense3.Text = New String(splittedText(2).Trim().Take(4).ToArray())
                txtNumeroLicense4.Text = New String(splittedText(3).Trim().Take(4).ToArray())
                ' Only a successful four-part split marks the event handled; otherwise other
                ' handlers still receive it.
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Déplace automatiquement le focus lors de l'ajout dans le textbox
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub TxtNumeroLicense_OnTextChanged(sender As Object, e As TextChangedEventArgs)
            ' A change that adds more than one character at once, such as a paste or setting Text
            ' from OnPaste, does not move focus.
            If e.Changes.Any AndAlso e.Changes.First().AddedLength > 1 Then
                Return
            End If

            Dim actived = CType(sender, TextBox)

            ' Focus advances only once the box holds at least four characters, which is one
            ' complete group.
            If actived.Text.Length < 4 Then
                Return
            End If

            Dim moved As Boolean = actived.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        End Sub


#End Region

#Region "Imlémentation de IRegisterLicense"

        ''' <summary>
        ''' Controle les saisies utilisateurs et essaie d'ouvrir la licence
        ''' </summary>
        Public Sub RegisterLicense() Implements IRegisterLicense.RegisterLicense
            ' Validation errors and activation failures reach the caller as ApplicationException.
            ValiderEtActiverLicence()
        End Sub

        Private Sub ValiderEtActiverLicence()

            'On test d'abord si les groupes de caractère du numéro de licence sont bien remplis
            For Each licenseGroup As TextBox In {txtNumeroLicense1, txtNumeroLicense2, txtNumeroLicense3, txtNumeroLicense4}
                ' An empty group gets its own message, checked before the length rule.
                If licenseGroup.Text = "" Then
                    Throw New ApplicationException(Messages.VousDevezSaisirLeNuméroDeLicence)
                End If

                ' Any length other than four gets the format message, followed by a resource
                ' string.
                If licenseGroup.Text.Length <> 4 Then
                    Throw New ApplicationException(Messages.LeNuméroDeLicenceDoitÊtreDansLeFormatSuivant + ResourceLoader.bq(3940))
                End If
            Next

            Try
                'On active la licence avec les informations saisies par l'utilisateur

                Dim licenseId = LicenseSpring.LicenseID.FromKey(String.Join(ResourceLoader.bq(3983), txtNumeroLicense1.Text, txtNumeroLicense2.Text, txtNumeroLicense3.Text, txtNumeroLicense4.Text))
                ' The key is the four groups joined with a resource-string separator and parsed
                ' into a license ID before online activation.
                Dim license = _licenseManager.ActivateOnlineLicense(licenseId)

                ' A null result is turned into LicenseNotFoundException so that it reaches the
                ' same invalid-key message as a key the library rejects.
                If license Is Nothing Then
                    Throw New LicenseSpring.LicenseNotFoundException(Nothing)
                End If

                ' Checks the freshly activated license; any LicenseSpring exception it raises is
                ' mapped by the handlers below.
                Dim file = license.Check()

                ' Once the online license is active, an existing fallback license is deactivated.
                If _licenseManager.FallbackLicenseExists() Then
                    _licenseManager.FallbackLicenseObj.Deactivate()
                End If

#Region "Handling des exceptions lancés par LicenseSpring"
            Catch ex2 As LicenseSpring.LicenseActivationException
                ' Activation failures keep the library's message, appended after a resource-string
                ' separator.
                Throw New ApplicationException(Messages.ErreurImpossibleDActiverLaLicence + ResourceLoader.bq(3986) + ex2.Message)
            Catch ex3 As LicenseSpring.NetworkException
                Throw New ApplicationException(Messages.VousNAvezPasDeConnexionInternetVotreLicenceNePeutPasÊtreVérifiée)
            Catch ex4 As LicenseSpring.LicenseNotFoundException
                Throw New ApplicationException(Messages.ErreurLeNuméroDeLicenceEstInvalideVeuillezContacterSupportValvobexCa)
            Catch ex5 As LicenseSpring.TrialLicenseExpiredException
                Throw New ApplicationException(Messages.VotreLicenceDÉvaluationEstExpirée)
            Catch ex As LicenseSpring.LicenseExpiredException
                Throw New ApplicationException(Messages.VotreLicenceEstExpirée)
            End Try
#End Region
        End Sub

#End Region

    End Class
End Namespace
