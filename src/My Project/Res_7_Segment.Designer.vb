' The strongly typed access to Res_7_Segment.resx, in the form the resource designer writes it.
Namespace My.Resources
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Res_7_Segment
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("PRILATEC.Res_7_Segment", GetType(Res_7_Segment).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property background() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("background"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbd9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbd9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbdblank() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbdblank"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbddot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbddot"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbdminus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbdminus"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbw9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbw9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbwblank() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbwblank"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbwdot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbwdot"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fbwminus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fbwminus"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdd9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdd9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fddblank() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fddblank"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdddot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdddot"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fddminus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fddminus"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdw9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdw9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdwblank() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdwblank"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdwdot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdwdot"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fdwminus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fdwminus"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbd9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbd9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbdblank() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbdblank"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbddot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbddot"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbdminus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbdminus"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbw9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbw9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbwblank() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbwblank"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbwdot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbwdot"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sbwminus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sbwminus"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdd9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdd9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sddblank() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sddblank"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdddot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdddot"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sddminus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sddminus"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw0() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw0"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdw9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdw9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdwblank() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdwblank"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdwdot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdwdot"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sdwminus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sdwminus"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
