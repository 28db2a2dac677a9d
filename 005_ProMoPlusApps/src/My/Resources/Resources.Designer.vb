Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ProMoPlus.Apps.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Fichiers Excel (*.xls*)|*.xls*|Tous les fichiers (*.*)|*.*.
        '''</summary>
        Friend ReadOnly Property DialogFilter_TemplateExcelFiles() As String
            Get
                Return ResourceManager.GetString("DialogFilter_TemplateExcelFiles", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entrez le chemin du serveur esclave SVP.
        '''</summary>
        Friend ReadOnly Property EntrezLeCheminDuServeurEsclaveSVP() As String
            Get
                Return ResourceManager.GetString("EntrezLeCheminDuServeurEsclaveSVP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entrez le nom du serveur pour le serveur maître SVP.
        '''</summary>
        Friend ReadOnly Property EntrezLeCheminDuServeurSVP() As String
            Get
                Return ResourceManager.GetString("EntrezLeCheminDuServeurSVP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entrez le nom de la base sur le serveur SVP.
        '''</summary>
        Friend ReadOnly Property EntrezLeNomDeLaBaseSVP() As String
            Get
                Return ResourceManager.GetString("EntrezLeNomDeLaBaseSVP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entrez votre mot de passe pour le serveur esclave SVP.
        '''</summary>
        Friend ReadOnly Property EntrezVotreMotDePassePourLeServeurEsclaveSVP() As String
            Get
                Return ResourceManager.GetString("EntrezVotreMotDePassePourLeServeurEsclaveSVP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entrez votre mot de passe SVP.
        '''</summary>
        Friend ReadOnly Property EntrezVotreMotDePasseSVP() As String
            Get
                Return ResourceManager.GetString("EntrezVotreMotDePasseSVP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entrez votre Nom d&apos;utilisateur pour le serveur esclave SVP (si besoin).
        '''</summary>
        Friend ReadOnly Property EntrezVotreNomDUtilisateurPourLeServeurEsclaveSVP() As String
            Get
                Return ResourceManager.GetString("EntrezVotreNomDUtilisateurPourLeServeurEsclaveSVP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entrez votre Nom d&apos;utilisateur SVP.
        '''</summary>
        Friend ReadOnly Property EntrezVotreNomDUtilisateurSVP() As String
            Get
                Return ResourceManager.GetString("EntrezVotreNomDUtilisateurSVP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le modèle PM Template a échoué des validations. Veuillez regarder le journal des erreurs !.
        '''</summary>
        Friend ReadOnly Property FailedTemplateValidations() As String
            Get
                Return ResourceManager.GetString("FailedTemplateValidations", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Icon semblable à (Icône).
        '''</summary>
        Friend ReadOnly Property Icone_ProMoPlus_5_Size() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("Icone_ProMoPlus_5_Size", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Import des données de devis depuis XL: au moins une colonne obligatoire est absente de la feuille &quot;donnees&quot;.
        '''</summary>
        Friend ReadOnly Property ListImportFromExcelMissingColumn() As String
            Get
                Return ResourceManager.GetString("ListImportFromExcelMissingColumn", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Import des données de devis depuis XL: la feuille &quot;donnees&quot; est absente.
        '''</summary>
        Friend ReadOnly Property ListImportFromExcelMissingDataWorksheet() As String
            Get
                Return ResourceManager.GetString("ListImportFromExcelMissingDataWorksheet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Pour ajouter le modèle PM dans l&apos;application, vous devez d&apos;abord spécifier un nom à votre application.
        '''</summary>
        Friend ReadOnly Property MsgBox_AddTemplate() As String
            Get
                Return ResourceManager.GetString("MsgBox_AddTemplate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Il est nécessaire de valider le modèle pour créer l&apos;application PM. Le modèle doit être valide pour lancer la création du fichier SQL, c&apos;est pourquoi la validation est requise.
        '''</summary>
        Friend ReadOnly Property MsgBox_CreateSQLFile() As String
            Get
                Return ResourceManager.GetString("MsgBox_CreateSQLFile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Information.
        '''</summary>
        Friend ReadOnly Property MsgBox_CreateSQLFile_Title() As String
            Get
                Return ResourceManager.GetString("MsgBox_CreateSQLFile_Title", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Il est nécessaire d&apos;avoir déclaré une application PM pour avoir la possibilité de créer un modèle PM Template. Veuillez déclarez une application PM ou sélectionnez une application plus tard dans la liste déroulante !.
        '''</summary>
        Friend ReadOnly Property MsgBox_PMApplicationCreated() As String
            Get
                Return ResourceManager.GetString("MsgBox_PMApplicationCreated", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Attention.
        '''</summary>
        Friend ReadOnly Property MsgBox_PMApplicationCreated_Title() As String
            Get
                Return ResourceManager.GetString("MsgBox_PMApplicationCreated_Title", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Il est nécessaire de sauvegarder  le modèle pour créer l&apos;application PM. Veuillez confirmer la création du modèle dans votre application !.
        '''</summary>
        Friend ReadOnly Property MsgBox_PMTemplateSaved() As String
            Get
                Return ResourceManager.GetString("MsgBox_PMTemplateSaved", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Information.
        '''</summary>
        Friend ReadOnly Property MsgBox_PMTemplateSaved_Title() As String
            Get
                Return ResourceManager.GetString("MsgBox_PMTemplateSaved_Title", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Il est nécessaire de créer le fichier SQL lié au modèle pour créer l&apos;application PM. Veuillez confirmer la création du fichier SQL dans votre application !.
        '''</summary>
        Friend ReadOnly Property MsgBox_SQLFileCreated() As String
            Get
                Return ResourceManager.GetString("MsgBox_SQLFileCreated", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Information.
        '''</summary>
        Friend ReadOnly Property MsgBox_SQLFileCreated_Title() As String
            Get
                Return ResourceManager.GetString("MsgBox_SQLFileCreated_Title", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Voulez-vous supprimer les fichiers journaux ?.
        '''</summary>
        Friend ReadOnly Property MsgboxDeleteInternalPMLogFile() As String
            Get
                Return ResourceManager.GetString("MsgboxDeleteInternalPMLogFile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Etes-vous sûr de vouloir supprimer l&apos;application PM et ses données ?.
        '''</summary>
        Friend ReadOnly Property MsgBoxDeletePMapp() As String
            Get
                Return ResourceManager.GetString("MsgBoxDeletePMapp", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Attention.
        '''</summary>
        Friend ReadOnly Property MsgBoxDeletePMappCaption() As String
            Get
                Return ResourceManager.GetString("MsgBoxDeletePMappCaption", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Voulez-vous supprimer toutes les données de l&apos;application PM dans les fichiers journaux ?.
        '''</summary>
        Friend ReadOnly Property MsgBoxDeletePMappLogFile() As String
            Get
                Return ResourceManager.GetString("MsgBoxDeletePMappLogFile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le fichier du modèle PM Template est supposé avoir un fichier Excel. Veuillez renseigner un fichier Excel valide !.
        '''</summary>
        Friend ReadOnly Property MsgBoxInvalidPMTemplateExcelFile() As String
            Get
                Return ResourceManager.GetString("MsgBoxInvalidPMTemplateExcelFile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Veuillez Spécifier le nom de la base SVP.
        '''</summary>
        Friend ReadOnly Property MsgBoxLicensingDatabaseIsEmpty() As String
            Get
                Return ResourceManager.GetString("MsgBoxLicensingDatabaseIsEmpty", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Vous devez saisir un nom de mot de passe.
        '''</summary>
        Friend ReadOnly Property MsgBoxLicensingPasswordIsEmpty() As String
            Get
                Return ResourceManager.GetString("MsgBoxLicensingPasswordIsEmpty", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Veuillez Spécifier le nom du serveur SVP.
        '''</summary>
        Friend ReadOnly Property MsgBoxLicensingServerIsEmpty() As String
            Get
                Return ResourceManager.GetString("MsgBoxLicensingServerIsEmpty", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Veuillez indiquer un nom d&apos;utilisateur SVP.
        '''</summary>
        Friend ReadOnly Property MsgBoxLicensingUserNameIsEmpty() As String
            Get
                Return ResourceManager.GetString("MsgBoxLicensingUserNameIsEmpty", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Vous devez saisir un nouveau nom pour créer une nouvelle application PM !.
        '''</summary>
        Friend ReadOnly Property MsgBoxNewPMappName() As String
            Get
                Return ResourceManager.GetString("MsgBoxNewPMappName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Nom d&apos;application incorrect.
        '''</summary>
        Friend ReadOnly Property MsgBoxNewPMappNameCaption() As String
            Get
                Return ResourceManager.GetString("MsgBoxNewPMappNameCaption", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Ce nom d&apos;application existe déjà depuis longtemps. Veuillez choisir un autre nom SVP.
        '''</summary>
        Friend ReadOnly Property MsgBoxPMappNameAlreadyExists() As String
            Get
                Return ResourceManager.GetString("MsgBoxPMappNameAlreadyExists", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Veuillez nommer votre application SVP.
        '''</summary>
        Friend ReadOnly Property MsgBoxPMappNameIsEmpty() As String
            Get
                Return ResourceManager.GetString("MsgBoxPMappNameIsEmpty", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Pas de mots de passe.
        '''</summary>
        Friend ReadOnly Property PasDeMotDePasse() As String
            Get
                Return ResourceManager.GetString("PasDeMotDePasse", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Pas de nom.
        '''</summary>
        Friend ReadOnly Property PasDeNom() As String
            Get
                Return ResourceManager.GetString("PasDeNom", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Pas de nom de base.
        '''</summary>
        Friend ReadOnly Property PasDeNomDeBase() As String
            Get
                Return ResourceManager.GetString("PasDeNomDeBase", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Pas de nom d&apos;utilisateur.
        '''</summary>
        Friend ReadOnly Property PasDeNomDUtilisateur() As String
            Get
                Return ResourceManager.GetString("PasDeNomDUtilisateur", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Pas de serveur.
        '''</summary>
        Friend ReadOnly Property PasDeServeur() As String
            Get
                Return ResourceManager.GetString("PasDeServeur", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Pas de serveur esclave.
        '''</summary>
        Friend ReadOnly Property PasDeServeurEscalave() As String
            Get
                Return ResourceManager.GetString("PasDeServeurEscalave", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Serveur distant.
        '''</summary>
        Friend ReadOnly Property Remotelink() As String
            Get
                Return ResourceManager.GetString("Remotelink", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sélectionnez un modèle SVP.
        '''</summary>
        Friend ReadOnly Property SelectTEMPLATE() As String
            Get
                Return ResourceManager.GetString("SelectTEMPLATE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Serveur distant.
        '''</summary>
        Friend ReadOnly Property ServeurDistant() As String
            Get
                Return ResourceManager.GetString("ServeurDistant", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Serveur unique.
        '''</summary>
        Friend ReadOnly Property ServeurUnique() As String
            Get
                Return ResourceManager.GetString("ServeurUnique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à AZERTYUIOPQSDFGHJKLMWXCVBNazertyuiopqsdfghjklmwxcvbn0123456789&apos;+àç$ù°^¨!§#&quot;‰‘’“€¿?@()[]{}|.,;:–_&quot;/&apos;.
        '''</summary>
        Friend ReadOnly Property SupportedChars() As String
            Get
                Return ResourceManager.GetString("SupportedChars", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à La réparation de modèle PM est un succès !.
        '''</summary>
        Friend ReadOnly Property TemplateRepairSuccessful() As String
            Get
                Return ResourceManager.GetString("TemplateRepairSuccessful", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à La validation du modèle PM est un succès !.
        '''</summary>
        Friend ReadOnly Property TemplateValidationSuccesful() As String
            Get
                Return ResourceManager.GetString("TemplateValidationSuccesful", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Tou(te)s.
        '''</summary>
        Friend ReadOnly Property Tous() As String
            Get
                Return ResourceManager.GetString("Tous", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The data making up the project number have changed.
        '''</summary>
        Friend ReadOnly Property LesDonneesComposant() As String
            Get
                Return ResourceManager.GetString("LesDonneesComposant", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Change the project number?
        '''</summary>
        Friend ReadOnly Property QModifierLeNumeroDeProjet() As String
            Get
                Return ResourceManager.GetString("QModifierLeNumeroDeProjet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Do you want to change the project number {0} into {1}?
        '''</summary>
        Friend ReadOnly Property QVoulezVousChangerLeNumeroDeProjet() As String
            Get
                Return ResourceManager.GetString("QVoulezVousChangerLeNumeroDeProjet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Select the master profile folder
        '''</summary>
        Friend ReadOnly Property SelectMasterProfileFolder() As String
            Get
                Return ResourceManager.GetString("SelectMasterProfileFolder", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
