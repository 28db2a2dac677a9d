' The project's strings (Resources.resx), as My.Resources.
Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("LorsaTro.Common.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property CannotIdentifyHardware() As String
            Get
                Return ResourceManager.GetString("CannotIdentifyHardware", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GotNoResponseFromServer() As String
            Get
                Return ResourceManager.GetString("GotNoResponseFromServer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GotNoResponseFromServer2() As String
            Get
                Return ResourceManager.GetString("GotNoResponseFromServer2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GotNoResponseFromServer3() As String
            Get
                Return ResourceManager.GetString("GotNoResponseFromServer3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ObsoleteServer() As String
            Get
                Return ResourceManager.GetString("ObsoleteServer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CodeDoesntMatch() As String
            Get
                Return ResourceManager.GetString("CodeDoesntMatch", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InvalidName() As String
            Get
                Return ResourceManager.GetString("InvalidName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoLicenceFound() As String
            Get
                Return ResourceManager.GetString("NoLicenceFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CorporateLicenceUnreadable() As String
            Get
                Return ResourceManager.GetString("CorporateLicenceUnreadable", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
