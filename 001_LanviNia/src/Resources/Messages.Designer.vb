Namespace Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Messages
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources.Messages", GetType(Messages).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 1 jour restant avant de devoir valider la licence par Internet..
        '''</summary>
        Friend Shared ReadOnly Property _1JourRestantAvantDeDevoirValiderLaLicenceParInternet() As String
            Get
                Return ResourceManager.GetString("_1JourRestantAvantDeDevoirValiderLaLicenceParInternet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Aucune.
        '''</summary>
        Friend Shared ReadOnly Property Aucune() As String
            Get
                Return ResourceManager.GetString("Aucune", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Aucune licence active..
        '''</summary>
        Friend Shared ReadOnly Property AucuneLicenceActive() As String
            Get
                Return ResourceManager.GetString("AucuneLicenceActive", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to CompanyDataFolder.
        '''</summary>
        Friend Shared ReadOnly Property CompanyDataFolder() As String
            Get
                Return ResourceManager.GetString("CompanyDataFolder", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to cw.
        '''</summary>
        Friend Shared ReadOnly Property cw() As String
            Get
                Return ResourceManager.GetString("cw", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Erreur : impossible d'activer la licence..
        '''</summary>
        Friend Shared ReadOnly Property ErreurImpossibleDActiverLaLicence() As String
            Get
                Return ResourceManager.GetString("ErreurImpossibleDActiverLaLicence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Erreur : le numéro de licence est invalide. Veuillez contacter support@vendor.example..
        '''</summary>
        Friend Shared ReadOnly Property ErreurLeNuméroDeLicenceEstInvalideVeuillezContacterSupportValvobexCa() As String
            Get
                Return ResourceManager.GetString("ErreurLeNuméroDeLicenceEstInvalideVeuillezContacterSupportValvobexCa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Erreur : mauvais numéro de licence..
        '''</summary>
        Friend Shared ReadOnly Property ErreurMauvaisNuméroDeLicence() As String
            Get
                Return ResourceManager.GetString("ErreurMauvaisNuméroDeLicence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Expiration.
        '''</summary>
        Friend Shared ReadOnly Property Expiration() As String
            Get
                Return ResourceManager.GetString("Expiration", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Expirée.
        '''</summary>
        Friend Shared ReadOnly Property Expirée() As String
            Get
                Return ResourceManager.GetString("Expirée", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Impossible de créer le répertoire pour enregistrer la licence..
        '''</summary>
        Friend Shared ReadOnly Property ImpossibleDeCréerLeRépertoirePourEnregistrerLaLicence() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeCréerLeRépertoirePourEnregistrerLaLicence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Impossible d'initialiser le gestionnaire de licence..
        '''</summary>
        Friend Shared ReadOnly Property ImpossibleDInitialiserLeGestionnaireDeLicence() As String
            Get
                Return ResourceManager.GetString("ImpossibleDInitialiserLeGestionnaireDeLicence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ImRvdCI.
        '''</summary>
        Friend Shared ReadOnly Property ImRvdCI() As String
            Get
                Return ResourceManager.GetString("ImRvdCI", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to JixPbmcixWZXJzaWVuPQ.
        '''</summary>
        Friend Shared ReadOnly Property JixPbmcixWZXJzaWVuPQ() As String
            Get
                Return ResourceManager.GetString("JixPbmcixWZXJzaWVuPQ", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to jours restants avant de devoir valider la licence par Internet..
        '''</summary>
        Friend Shared ReadOnly Property JoursRestantsAvantDeDevoirValiderLaLicenceParInternet() As String
            Get
                Return ResourceManager.GetString("JoursRestantsAvantDeDevoirValiderLaLicenceParInternet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to LCBDdWx0dXJlPXVz.
        '''</summary>
        Friend Shared ReadOnly Property LCBDdWx0dXJlPXVz() As String
            Get
                Return ResourceManager.GetString("LCBDdWx0dXJlPXVz", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Le délai de validation de licence est expiré. Vous devez vous connecter à Internet pour réactiver la licence..
        '''</summary>
        Friend Shared ReadOnly Property LeDélaiDeValidationDeLicenceEstExpiréVousDevezVousConnecterÀInternetPourRéactiverLaLicence() As String
            Get
                Return ResourceManager.GetString("LeDélaiDeValidationDeLicenceEstExpiréVousDevezVousConnecterÀInternetPourRéactiverLaLicence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Le numéro de licence doit être dans le format suivant :.
        '''</summary>
        Friend Shared ReadOnly Property LeNuméroDeLicenceDoitÊtreDansLeFormatSuivant() As String
            Get
                Return ResourceManager.GetString("LeNuméroDeLicenceDoitÊtreDansLeFormatSuivant", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Le produit a été enregistré avec succès..
        '''</summary>
        Friend Shared ReadOnly Property LeProduitAÉtéEnregistréAvecSuccès() As String
            Get
                Return ResourceManager.GetString("LeProduitAÉtéEnregistréAvecSuccès", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to LmRsbA.
        '''</summary>
        Friend Shared ReadOnly Property LmRsbA() As String
            Get
                Return ResourceManager.GetString("LmRsbA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to LQ.
        '''</summary>
        Friend Shared ReadOnly Property LQ() As String
            Get
                Return ResourceManager.GetString("LQ", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Perpétuelle.
        '''</summary>
        Friend Shared ReadOnly Property Perpétuelle() As String
            Get
                Return ResourceManager.GetString("Perpétuelle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TE9DQUxfU1RPUkFHRQ.
        '''</summary>
        Friend Shared ReadOnly Property TE9DQUxfU1RPUkFHRQ() As String
            Get
                Return ResourceManager.GetString("TE9DQUxfU1RPUkFHRQ", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TGljZW5zZVNwcmluZy5kbGw.
        '''</summary>
        Friend Shared ReadOnly Property TGljZW5zZVNwcmluZy5kbGw() As String
            Get
                Return ResourceManager.GetString("TGljZW5zZVNwcmluZy5kbGw", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Votre licence a été désactivée. Veuillez contacter {0}..
        '''</summary>
        Friend Shared ReadOnly Property VotreLicenceAÉtéDésactivéeVeuillezContacter0() As String
            Get
                Return ResourceManager.GetString("VotreLicenceAÉtéDésactivéeVeuillezContacter0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Votre licence a été supprimée. Veuillez contacter {0}..
        '''</summary>
        Friend Shared ReadOnly Property VotreLicenceAÉtéSuppriméeVeuillezContacter0() As String
            Get
                Return ResourceManager.GetString("VotreLicenceAÉtéSuppriméeVeuillezContacter0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Votre licence d'évaluation est expirée..
        '''</summary>
        Friend Shared ReadOnly Property VotreLicenceDÉvaluationEstExpirée() As String
            Get
                Return ResourceManager.GetString("VotreLicenceDÉvaluationEstExpirée", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Votre licence d'évaluation expire dans {0} jour{1}..
        '''</summary>
        Friend Shared ReadOnly Property VotreLicenceDÉvaluationExpireDans0Jour1() As String
            Get
                Return ResourceManager.GetString("VotreLicenceDÉvaluationExpireDans0Jour1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Votre licence est expirée..
        '''</summary>
        Friend Shared ReadOnly Property VotreLicenceEstExpirée() As String
            Get
                Return ResourceManager.GetString("VotreLicenceEstExpirée", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Votre licence est inactive. Veuillez contacter {0}..
        '''</summary>
        Friend Shared ReadOnly Property VotreLicenceEstInactiveVeuillezContacter0() As String
            Get
                Return ResourceManager.GetString("VotreLicenceEstInactiveVeuillezContacter0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Vous devez saisir le numéro de licence..
        '''</summary>
        Friend Shared ReadOnly Property VousDevezSaisirLeNuméroDeLicence() As String
            Get
                Return ResourceManager.GetString("VousDevezSaisirLeNuméroDeLicence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Vous devez être connecté à Internet pour désactiver votre licence..
        '''</summary>
        Friend Shared ReadOnly Property VousDevezÊtreConnectéÀInternetPourDésactiverVotreLicence() As String
            Get
                Return ResourceManager.GetString("VousDevezÊtreConnectéÀInternetPourDésactiverVotreLicence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Vous n'avez pas de connexion Internet, votre licence ne peut pas être vérifiée..
        '''</summary>
        Friend Shared ReadOnly Property VousNAvezPasDeConnexionInternetVotreLicenceNePeutPasÊtreVérifiée() As String
            Get
                Return ResourceManager.GetString("VousNAvezPasDeConnexionInternetVotreLicenceNePeutPasÊtreVérifiée", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Première utilisation.
        '''</summary>
        Friend Shared ReadOnly Property WndLicense_PremièreUtilisation() As String
            Get
                Return ResourceManager.GetString("WndLicense_PremièreUtilisation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to X0Q.
        '''</summary>
        Friend Shared ReadOnly Property X0Q() As String
            Get
                Return ResourceManager.GetString("X0Q", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to À propos de.
        '''</summary>
        Friend Shared ReadOnly Property ÀProposDe() As String
            Get
                Return ResourceManager.GetString("ÀProposDe", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Évaluation : {0} jour{1} restant{1}.
        '''</summary>
        Friend Shared ReadOnly Property Évaluation0Jour1Restant1() As String
            Get
                Return ResourceManager.GetString("Évaluation0Jour1Restant1", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
