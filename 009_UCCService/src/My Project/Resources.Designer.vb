' The project's images (Resources.resx), as My.Resources.
Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("UCCService.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property logotype_galrotec2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("logotype_galrotec2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
