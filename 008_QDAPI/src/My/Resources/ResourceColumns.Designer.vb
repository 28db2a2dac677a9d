Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class ResourceColumns

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("QDAPI.ResourceColumns", GetType(ResourceColumns).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Address.
        '''</summary>
        Friend Shared ReadOnly Property Address() As String
            Get
                Return ResourceManager.GetString("Address", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à BoundDateTime.
        '''</summary>
        Friend Shared ReadOnly Property BoundDateTime() As String
            Get
                Return ResourceManager.GetString("BoundDateTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à City.
        '''</summary>
        Friend Shared ReadOnly Property City() As String
            Get
                Return ResourceManager.GetString("City", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Company.
        '''</summary>
        Friend Shared ReadOnly Property Company() As String
            Get
                Return ResourceManager.GetString("Company", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à ContactCustomerID.
        '''</summary>
        Friend Shared ReadOnly Property ContactCustomerID() As String
            Get
                Return ResourceManager.GetString("ContactCustomerID", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à ContactName.
        '''</summary>
        Friend Shared ReadOnly Property ContactName() As String
            Get
                Return ResourceManager.GetString("ContactName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à CostAccountant.
        '''</summary>
        Friend Shared ReadOnly Property CostAccountant() As String
            Get
                Return ResourceManager.GetString("CostAccountant", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à CostAccountantID.
        '''</summary>
        Friend Shared ReadOnly Property CostAccountantID() As String
            Get
                Return ResourceManager.GetString("CostAccountantID", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Country.
        '''</summary>
        Friend Shared ReadOnly Property Country() As String
            Get
                Return ResourceManager.GetString("Country", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à CustomerNr.
        '''</summary>
        Friend Shared ReadOnly Property CustomerNr() As String
            Get
                Return ResourceManager.GetString("CustomerNr", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Email.
        '''</summary>
        Friend Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à EstimatedAmount.
        '''</summary>
        Friend Shared ReadOnly Property EstimatedAmount() As String
            Get
                Return ResourceManager.GetString("EstimatedAmount", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à EstimatedPrice.
        '''</summary>
        Friend Shared ReadOnly Property EstimatedPrice() As String
            Get
                Return ResourceManager.GetString("EstimatedPrice", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à EstimatedPriceCurrency.
        '''</summary>
        Friend Shared ReadOnly Property EstimatedPriceCurrency() As String
            Get
                Return ResourceManager.GetString("EstimatedPriceCurrency", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à EstimateNumber.
        '''</summary>
        Friend Shared ReadOnly Property EstimateNumber() As String
            Get
                Return ResourceManager.GetString("EstimateNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Fax.
        '''</summary>
        Friend Shared ReadOnly Property Fax() As String
            Get
                Return ResourceManager.GetString("Fax", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à LimitDate.
        '''</summary>
        Friend Shared ReadOnly Property LimitDate() As String
            Get
                Return ResourceManager.GetString("LimitDate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Phone.
        '''</summary>
        Friend Shared ReadOnly Property Phone() As String
            Get
                Return ResourceManager.GetString("Phone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à ProjectKind.
        '''</summary>
        Friend Shared ReadOnly Property ProjectKind() As String
            Get
                Return ResourceManager.GetString("ProjectKind", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à ProjectKindsID.
        '''</summary>
        Friend Shared ReadOnly Property ProjectKindsID() As String
            Get
                Return ResourceManager.GetString("ProjectKindsID", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à ProjectManager.
        '''</summary>
        Friend Shared ReadOnly Property ProjectManager() As String
            Get
                Return ResourceManager.GetString("ProjectManager", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à ProjectManagerID.
        '''</summary>
        Friend Shared ReadOnly Property ProjectManagerID() As String
            Get
                Return ResourceManager.GetString("ProjectManagerID", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Result.
        '''</summary>
        Friend Shared ReadOnly Property Result() As String
            Get
                Return ResourceManager.GetString("Result", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Revision.
        '''</summary>
        Friend Shared ReadOnly Property Revision() As String
            Get
                Return ResourceManager.GetString("Revision", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Title.
        '''</summary>
        Friend Shared ReadOnly Property Title() As String
            Get
                Return ResourceManager.GetString("Title", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à ZipCode.
        '''</summary>
        Friend Shared ReadOnly Property ZipCode() As String
            Get
                Return ResourceManager.GetString("ZipCode", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
