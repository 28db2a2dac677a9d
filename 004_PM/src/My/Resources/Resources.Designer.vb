Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Strongly typed access to My/Resources/Resources.resx.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("PM.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property AffectationDUneCategorie() As String
            Get
                Return ResourceManager.GetString("AffectationDUneCategorie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AllowOnlyManualInstall() As String
            Get
                Return ResourceManager.GetString("AllowOnlyManualInstall", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AppRestartNeeded() As String
            Get
                Return ResourceManager.GetString("AppRestartNeeded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AtLeastOneFileWrong() As String
            Get
                Return ResourceManager.GetString("AtLeastOneFileWrong", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BUTTON_EDIT_TOOLTIP_FILTERS() As String
            Get
                Return ResourceManager.GetString("BUTTON_EDIT_TOOLTIP_FILTERS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BUTTON_SET_DEFAULT_FILTER_TOOLTIP() As String
            Get
                Return ResourceManager.GetString("BUTTON_SET_DEFAULT_FILTER_TOOLTIP", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BranchePrecedente() As String
            Get
                Return ResourceManager.GetString("BranchePrecedente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BranchesPrecedentes() As String
            Get
                Return ResourceManager.GetString("BranchesPrecedentes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CannotFind() As String
            Get
                Return ResourceManager.GetString("CannotFind", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CaratcresInterdits() As String
            Get
                Return ResourceManager.GetString("CaratcresInterdits", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Categorie() As String
            Get
                Return ResourceManager.GetString("Categorie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CategorieIndex() As String
            Get
                Return ResourceManager.GetString("CategorieIndex", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CetteOperationVaAffecterLaCategorieRTousLesUtilisateurs() As String
            Get
                Return ResourceManager.GetString("CetteOperationVaAffecterLaCategorieRTousLesUtilisateurs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChildEstimatesGridName() As String
            Get
                Return ResourceManager.GetString("ChildEstimatesGridName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnHasDocument() As String
            Get
                Return ResourceManager.GetString("ColumnHasDocument", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnNumberOfDocuments() As String
            Get
                Return ResourceManager.GetString("ColumnNumberOfDocuments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnVersion() As String
            Get
                Return ResourceManager.GetString("ColumnVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfirmezVousLoperation() As String
            Get
                Return ResourceManager.GetString("ConfirmezVousLoperation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DateDeCreation() As String
            Get
                Return ResourceManager.GetString("DateDeCreation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DisableUpdates() As String
            Get
                Return ResourceManager.GetString("DisableUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Document() As String
            Get
                Return ResourceManager.GetString("Document", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DocumentAbsent() As String
            Get
                Return ResourceManager.GetString("DocumentAbsent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DocumentDejrOuvert() As String
            Get
                Return ResourceManager.GetString("DocumentDejrOuvert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DocumentTypeLinkToDirectory() As String
            Get
                Return ResourceManager.GetString("DocumentTypeLinkToDirectory", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DocumentsAssociesAuProjetSelectionne() As String
            Get
                Return ResourceManager.GetString("DocumentsAssociesAuProjetSelectionne", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadCurrentVersion() As String
            Get
                Return ResourceManager.GetString("DownloadCurrentVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadDestinationFile() As String
            Get
                Return ResourceManager.GetString("DownloadDestinationFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadNewVersion() As String
            Get
                Return ResourceManager.GetString("DownloadNewVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadPromptOfficial() As String
            Get
                Return ResourceManager.GetString("DownloadPromptOfficial", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadPromptOfficialBeta() As String
            Get
                Return ResourceManager.GetString("DownloadPromptOfficialBeta", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadSourceFile() As String
            Get
                Return ResourceManager.GetString("DownloadSourceFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DroitsInsuffisants() As String
            Get
                Return ResourceManager.GetString("DroitsInsuffisants", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EmbDocAddLinkToDirectory() As String
            Get
                Return ResourceManager.GetString("EmbDocAddLinkToDirectory", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EmbDocLinkToDirectoryAdded() As String
            Get
                Return ResourceManager.GetString("EmbDocLinkToDirectoryAdded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EmbDocLinktoDirectoryAlreadyExists() As String
            Get
                Return ResourceManager.GetString("EmbDocLinktoDirectoryAlreadyExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Enabled() As String
            Get
                Return ResourceManager.GetString("Enabled", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Erreur() As String
            Get
                Return ResourceManager.GetString("Erreur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErreurDExport() As String
            Get
                Return ResourceManager.GetString("ErreurDExport", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErreurDeConnexion() As String
            Get
                Return ResourceManager.GetString("ErreurDeConnexion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EstimateDeleteQuestion() As String
            Get
                Return ResourceManager.GetString("EstimateDeleteQuestion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EstimateDeleted() As String
            Get
                Return ResourceManager.GetString("EstimateDeleted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EstimateLinkDeleted() As String
            Get
                Return ResourceManager.GetString("EstimateLinkDeleted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EstimateOrLinkDeleteQuestion() As String
            Get
                Return ResourceManager.GetString("EstimateOrLinkDeleteQuestion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FILTER_LIST() As String
            Get
                Return ResourceManager.GetString("FILTER_LIST", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GestionDesEtatsEtRapportsCommuns() As String
            Get
                Return ResourceManager.GetString("GestionDesEtatsEtRapportsCommuns", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO1() As String
            Get
                Return ResourceManager.GetString("INFO1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO11() As String
            Get
                Return ResourceManager.GetString("INFO11", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO119() As String
            Get
                Return ResourceManager.GetString("INFO119", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO120() As String
            Get
                Return ResourceManager.GetString("INFO120", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO121() As String
            Get
                Return ResourceManager.GetString("INFO121", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO122() As String
            Get
                Return ResourceManager.GetString("INFO122", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO123() As String
            Get
                Return ResourceManager.GetString("INFO123", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO125() As String
            Get
                Return ResourceManager.GetString("INFO125", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO126() As String
            Get
                Return ResourceManager.GetString("INFO126", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO127() As String
            Get
                Return ResourceManager.GetString("INFO127", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO128() As String
            Get
                Return ResourceManager.GetString("INFO128", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO132() As String
            Get
                Return ResourceManager.GetString("INFO132", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO137() As String
            Get
                Return ResourceManager.GetString("INFO137", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO139() As String
            Get
                Return ResourceManager.GetString("INFO139", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO14() As String
            Get
                Return ResourceManager.GetString("INFO14", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO140() As String
            Get
                Return ResourceManager.GetString("INFO140", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO15() As String
            Get
                Return ResourceManager.GetString("INFO15", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO155() As String
            Get
                Return ResourceManager.GetString("INFO155", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO16() As String
            Get
                Return ResourceManager.GetString("INFO16", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO162() As String
            Get
                Return ResourceManager.GetString("INFO162", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO2() As String
            Get
                Return ResourceManager.GetString("INFO2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO22() As String
            Get
                Return ResourceManager.GetString("INFO22", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO240() As String
            Get
                Return ResourceManager.GetString("INFO240", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO243() As String
            Get
                Return ResourceManager.GetString("INFO243", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO244() As String
            Get
                Return ResourceManager.GetString("INFO244", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO248() As String
            Get
                Return ResourceManager.GetString("INFO248", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO249() As String
            Get
                Return ResourceManager.GetString("INFO249", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO268() As String
            Get
                Return ResourceManager.GetString("INFO268", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO269() As String
            Get
                Return ResourceManager.GetString("INFO269", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO270() As String
            Get
                Return ResourceManager.GetString("INFO270", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO271() As String
            Get
                Return ResourceManager.GetString("INFO271", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO272() As String
            Get
                Return ResourceManager.GetString("INFO272", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO273() As String
            Get
                Return ResourceManager.GetString("INFO273", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO274() As String
            Get
                Return ResourceManager.GetString("INFO274", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO275() As String
            Get
                Return ResourceManager.GetString("INFO275", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO276() As String
            Get
                Return ResourceManager.GetString("INFO276", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO277() As String
            Get
                Return ResourceManager.GetString("INFO277", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO278() As String
            Get
                Return ResourceManager.GetString("INFO278", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO280() As String
            Get
                Return ResourceManager.GetString("INFO280", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO281() As String
            Get
                Return ResourceManager.GetString("INFO281", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO284() As String
            Get
                Return ResourceManager.GetString("INFO284", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO285() As String
            Get
                Return ResourceManager.GetString("INFO285", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INFO286() As String
            Get
                Return ResourceManager.GetString("INFO286", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImpossibleDAcccderPrincipal() As String
            Get
                Return ResourceManager.GetString("ImpossibleDAcccderPrincipal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImpossibleDAppliquerLesModifications() As String
            Get
                Return ResourceManager.GetString("ImpossibleDAppliquerLesModifications", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImpossibleDAppliquerLesRcglesDeNumerotation() As String
            Get
                Return ResourceManager.GetString("ImpossibleDAppliquerLesRcglesDeNumerotation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImpossibleDInscrireLeFichierDansLaBase() As String
            Get
                Return ResourceManager.GetString("ImpossibleDInscrireLeFichierDansLaBase", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImpossibleDOuvrirLeDocument() As String
            Get
                Return ResourceManager.GetString("ImpossibleDOuvrirLeDocument", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImpossibleDOuvrirLeDocumentParLeLien() As String
            Get
                Return ResourceManager.GetString("ImpossibleDOuvrirLeDocumentParLeLien", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImpossibleDeSupprimerLeFichierDeLaBase() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeSupprimerLeFichierDeLaBase", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImpossibleDeSupprimerLeFichierTemporaire() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeSupprimerLeFichierTemporaire", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InscriptionImpossible() As String
            Get
                Return ResourceManager.GetString("InscriptionImpossible", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IntegrityAltered() As String
            Get
                Return ResourceManager.GetString("IntegrityAltered", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LastChangeDate() As String
            Get
                Return ResourceManager.GetString("LastChangeDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LastQdvPath() As String
            Get
                Return ResourceManager.GetString("LastQdvPath", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeDocumentSpecifieNEstPasDisponible() As String
            Get
                Return ResourceManager.GetString("LeDocumentSpecifieNEstPasDisponible", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenceInvalide() As String
            Get
                Return ResourceManager.GetString("LicenceInvalide", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseNamedUsers() As String
            Get
                Return ResourceManager.GetString("LicenseNamedUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseSimultaneousUsers() As String
            Get
                Return ResourceManager.GetString("LicenseSimultaneousUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Lien() As String
            Get
                Return ResourceManager.GetString("Lien", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ListImportFromExcelDataTruncatedWarning() As String
            Get
                Return ResourceManager.GetString("ListImportFromExcelDataTruncatedWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ListImportFromExcelFailed() As String
            Get
                Return ResourceManager.GetString("ListImportFromExcelFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ListItemInUse() As String
            Get
                Return ResourceManager.GetString("ListItemInUse", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ListeDesUtilisateurs() As String
            Get
                Return ResourceManager.GetString("ListeDesUtilisateurs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainFormText() As String
            Get
                Return ResourceManager.GetString("MainFormText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MandatoryFieldIsEmpty() As String
            Get
                Return ResourceManager.GetString("MandatoryFieldIsEmpty", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ModificationImpossible() As String
            Get
                Return ResourceManager.GetString("ModificationImpossible", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxAboveMaxFileSize() As String
            Get
                Return ResourceManager.GetString("MsgBoxAboveMaxFileSize", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxAboveMaxFileSizeTitle() As String
            Get
                Return ResourceManager.GetString("MsgBoxAboveMaxFileSizeTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxApplyChangesQ() As String
            Get
                Return ResourceManager.GetString("MsgBoxApplyChangesQ", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxApplyUpdate() As String
            Get
                Return ResourceManager.GetString("MsgBoxApplyUpdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxCancelChangesQ() As String
            Get
                Return ResourceManager.GetString("MsgBoxCancelChangesQ", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxCodeRequestError() As String
            Get
                Return ResourceManager.GetString("MsgBoxCodeRequestError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxDisallowedExtension() As String
            Get
                Return ResourceManager.GetString("MsgBoxDisallowedExtension", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxDisallowedExtensionTitle() As String
            Get
                Return ResourceManager.GetString("MsgBoxDisallowedExtensionTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxDocumentNotSaved() As String
            Get
                Return ResourceManager.GetString("MsgBoxDocumentNotSaved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxDocumentSaved() As String
            Get
                Return ResourceManager.GetString("MsgBoxDocumentSaved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxDownloadCancelled() As String
            Get
                Return ResourceManager.GetString("MsgBoxDownloadCancelled", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxDownloadError() As String
            Get
                Return ResourceManager.GetString("MsgBoxDownloadError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxEmbDocDirectoryNotFound() As String
            Get
                Return ResourceManager.GetString("MsgBoxEmbDocDirectoryNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxImportListCompleted() As String
            Get
                Return ResourceManager.GetString("MsgBoxImportListCompleted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxImportListInfo() As String
            Get
                Return ResourceManager.GetString("MsgBoxImportListInfo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxNoFreeLicenseAvailable() As String
            Get
                Return ResourceManager.GetString("MsgBoxNoFreeLicenseAvailable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxNoFreeSimLicenseAvailable() As String
            Get
                Return ResourceManager.GetString("MsgBoxNoFreeSimLicenseAvailable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxProjectEstimateNotAvailable() As String
            Get
                Return ResourceManager.GetString("MsgBoxProjectEstimateNotAvailable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxProjectIsBeingEditedBy() As String
            Get
                Return ResourceManager.GetString("MsgBoxProjectIsBeingEditedBy", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxProjectIsNotActiveAnymore() As String
            Get
                Return ResourceManager.GetString("MsgBoxProjectIsNotActiveAnymore", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxRemoveBUAndWorkbook() As String
            Get
                Return ResourceManager.GetString("MsgBoxRemoveBUAndWorkbook", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxRemoveEmbDoc() As String
            Get
                Return ResourceManager.GetString("MsgBoxRemoveEmbDoc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxThisOperationIsNotAllow() As String
            Get
                Return ResourceManager.GetString("MsgBoxThisOperationIsNotAllow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxUserAlreadyConnected() As String
            Get
                Return ResourceManager.GetString("MsgBoxUserAlreadyConnected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxUserAlreadyConnectedTitle() As String
            Get
                Return ResourceManager.GetString("MsgBoxUserAlreadyConnectedTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxWriteCodeError() As String
            Get
                Return ResourceManager.GetString("MsgBoxWriteCodeError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxWriteCodeErrorCount() As String
            Get
                Return ResourceManager.GetString("MsgBoxWriteCodeErrorCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxWriteCodeErrorTitle() As String
            Get
                Return ResourceManager.GetString("MsgBoxWriteCodeErrorTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxWriteCodeInfo() As String
            Get
                Return ResourceManager.GetString("MsgBoxWriteCodeInfo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBoxWriteCodeInfoTitle() As String
            Get
                Return ResourceManager.GetString("MsgBoxWriteCodeInfoTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_BridgeEstimateExists_Overwrite() As String
            Get
                Return ResourceManager.GetString("MsgBox_BridgeEstimateExists_Overwrite", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_CreateNewProjectVersion() As String
            Get
                Return ResourceManager.GetString("MsgBox_CreateNewProjectVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_DomainIsNotAccessible() As String
            Get
                Return ResourceManager.GetString("MsgBox_DomainIsNotAccessible", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_DomainIsNotAccessible_Title() As String
            Get
                Return ResourceManager.GetString("MsgBox_DomainIsNotAccessible_Title", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_EmptyNumber() As String
            Get
                Return ResourceManager.GetString("MsgBox_EmptyNumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_LinkEstimate_ProjectRefersToEstimate() As String
            Get
                Return ResourceManager.GetString("MsgBox_LinkEstimate_ProjectRefersToEstimate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_LinkEstimate_Title() As String
            Get
                Return ResourceManager.GetString("MsgBox_LinkEstimate_Title", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_NewProjectVersionCreated() As String
            Get
                Return ResourceManager.GetString("MsgBox_NewProjectVersionCreated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_ProjectNotExists() As String
            Get
                Return ResourceManager.GetString("MsgBox_ProjectNotExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_RecordChangedOrDeleted() As String
            Get
                Return ResourceManager.GetString("MsgBox_RecordChangedOrDeleted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBox_UnZipFileToFailed() As String
            Get
                Return ResourceManager.GetString("MsgBox_UnZipFileToFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NTAccountFormText() As String
            Get
                Return ResourceManager.GetString("NTAccountFormText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Natif() As String
            Get
                Return ResourceManager.GetString("Natif", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewProjectVersion() As String
            Get
                Return ResourceManager.GetString("NewProjectVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Numero() As String
            Get
                Return ResourceManager.GetString("Numero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PMUserDocumentationNotExists() As String
            Get
                Return ResourceManager.GetString("PMUserDocumentationNotExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Partage() As String
            Get
                Return ResourceManager.GetString("Partage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PasAutorise() As String
            Get
                Return ResourceManager.GetString("PasAutorise", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PasDeNomDUtilisateur() As String
            Get
                Return ResourceManager.GetString("PasDeNomDUtilisateur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Personnel() As String
            Get
                Return ResourceManager.GetString("Personnel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PleaseReinstall() As String
            Get
                Return ResourceManager.GetString("PleaseReinstall", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProMoPlusWillBeUpdated() As String
            Get
                Return ResourceManager.GetString("ProMoPlusWillBeUpdated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProjectAlreadyHasEstimate() As String
            Get
                Return ResourceManager.GetString("ProjectAlreadyHasEstimate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProjectVersionsGridName() As String
            Get
                Return ResourceManager.GetString("ProjectVersionsGridName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QRemplacerLeFichier() As String
            Get
                Return ResourceManager.GetString("QRemplacerLeFichier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION1() As String
            Get
                Return ResourceManager.GetString("QUESTION1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION2() As String
            Get
                Return ResourceManager.GetString("QUESTION2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION3() As String
            Get
                Return ResourceManager.GetString("QUESTION3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION4() As String
            Get
                Return ResourceManager.GetString("QUESTION4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION5() As String
            Get
                Return ResourceManager.GetString("QUESTION5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION53() As String
            Get
                Return ResourceManager.GetString("QUESTION53", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION54() As String
            Get
                Return ResourceManager.GetString("QUESTION54", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION55() As String
            Get
                Return ResourceManager.GetString("QUESTION55", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION56() As String
            Get
                Return ResourceManager.GetString("QUESTION56", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION57() As String
            Get
                Return ResourceManager.GetString("QUESTION57", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION59() As String
            Get
                Return ResourceManager.GetString("QUESTION59", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION62() As String
            Get
                Return ResourceManager.GetString("QUESTION62", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION63() As String
            Get
                Return ResourceManager.GetString("QUESTION63", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION66() As String
            Get
                Return ResourceManager.GetString("QUESTION66", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUESTION_CONTINUE_SAVING() As String
            Get
                Return ResourceManager.GetString("QUESTION_CONTINUE_SAVING", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RemoveAllItems() As String
            Get
                Return ResourceManager.GetString("RemoveAllItems", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RemplacementImpossible() As String
            Get
                Return ResourceManager.GetString("RemplacementImpossible", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReportAllColumnsAsDisplayed() As String
            Get
                Return ResourceManager.GetString("ReportAllColumnsAsDisplayed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReportBuiltInSample() As String
            Get
                Return ResourceManager.GetString("ReportBuiltInSample", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReportFieldMnemonic() As String
            Get
                Return ResourceManager.GetString("ReportFieldMnemonic", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReportFieldNumberOfProjects() As String
            Get
                Return ResourceManager.GetString("ReportFieldNumberOfProjects", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReportFieldPercentOfProjects() As String
            Get
                Return ResourceManager.GetString("ReportFieldPercentOfProjects", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReportsWindowText() As String
            Get
                Return ResourceManager.GetString("ReportsWindowText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveDocument() As String
            Get
                Return ResourceManager.GetString("SaveDocument", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectNTGroup() As String
            Get
                Return ResourceManager.GetString("SelectNTGroup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectNTUser() As String
            Get
                Return ResourceManager.GetString("SelectNTUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Splsh_screen_small() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Splsh_screen_small", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SubFormText_ParentNumberID() As String
            Get
                Return ResourceManager.GetString("SubFormText_ParentNumberID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SumOfNumberLenghtsParts() As String
            Get
                Return ResourceManager.GetString("SumOfNumberLenghtsParts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SuppressionImpossible() As String
            Get
                Return ResourceManager.GetString("SuppressionImpossible", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SupprimerReport() As String
            Get
                Return ResourceManager.GetString("SupprimerReport", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TexteManquant() As String
            Get
                Return ResourceManager.GetString("TexteManquant", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tous() As String
            Get
                Return ResourceManager.GetString("Tous", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TouteLaBase() As String
            Get
                Return ResourceManager.GetString("TouteLaBase", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnCategorieDoitImperativementComporterUnTexte() As String
            Get
                Return ResourceManager.GetString("UnCategorieDoitImperativementComporterUnTexte", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnCategorieNePeutPasComporterLesCaractcres() As String
            Get
                Return ResourceManager.GetString("UnCategorieNePeutPasComporterLesCaractcres", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UpdateFrom() As String
            Get
                Return ResourceManager.GetString("UpdateFrom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property User_Blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("User_Blue", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Utilisateur() As String
            Get
                Return ResourceManager.GetString("Utilisateur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ValidationReviewInAdministration() As String
            Get
                Return ResourceManager.GetString("ValidationReviewInAdministration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _new() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_new", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property edit() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("edit", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property search() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("search", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
