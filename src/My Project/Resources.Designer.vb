' The strongly typed access to Resources.resx, in the form the resource designer writes it.
Namespace My.Resources
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("PRILATEC.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property bmSplashADP() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bmSplashADP"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bmSplashADS() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bmSplashADS"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_RFIDsymbols() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_RFIDsymbols"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_RFIDsymbolsSmall() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_RFIDsymbolsSmall"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_contactinfo0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_contactinfo0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_contactinfo1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_contactinfo1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_contactinfo2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_contactinfo2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_defaultheaderlogo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_defaultheaderlogo"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_largerwhiteongrey() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_largerwhiteongrey"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_peltiericons() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_peltiericons"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_poweruplogo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_poweruplogo"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_smallergreyonwhite() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_smallergreyonwhite"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_smallpling() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_smallpling"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_tinywhiteonblack() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_tinywhiteonblack"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_usericons() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bm_usericons"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
