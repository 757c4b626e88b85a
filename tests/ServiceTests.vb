Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports PRILATEC

' The service level: service settings and presets, instrument details, probe calibration, the
' Peltier control against the TEC board stand-in, recording a service, restoring defaults and
' the span calibration.
Public Class ServiceTests
    Private Shared ReadOnly stubs As String = Environment.GetEnvironmentVariable("INSTRUMENT_STUBS")
    Private Shared ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory

    ' Job 1: the pre-calibration preset sets and saves what checkpresetsetup looks for (and starts
    ' telnet through the OS command); a later change of the admin PIN makes the preset unknown.
    <Fact>
    Public Sub precalibration_preset_is_applied_saved_and_recognised()
        loadall()
        Using f As New MenuServiceSettings
            f.setpresetsetup(0)
            Assert.Equal(CByte(0), f.checkpresetsetup())
            config.service.debugmode = classconfig.classservice.debugmodes.off
            config.service.load()
            Assert.Equal(classconfig.classservice.debugmodes.reading, config.service.debugmode)
            Assert.Equal(CByte(0), config.service.setupwizard)
            Assert.Equal("start TEL0:", File.ReadAllText(Path.Combine(stubs, "services")).Trim())
            users.member(2).pin = "111"
            Assert.Equal(CByte(2), f.checkpresetsetup())
        End Using
    End Sub

    ' Job 1: instrument details (serial number, model, notes) survive a save and a new load.
    <Fact>
    Public Sub instrument_details_round_trip()
        loadall()
        instrument.serialno = "PA12345"
        instrument.model = "ADS455"
        instrument.modlist = "heater" & vbTab & "filter"
        instrument.save()
        instrument.modlist_save()
        instrument.serialno = "PA00000"
        instrument.model = "ADP430"
        instrument.modlist = "none"
        instrument.load()
        Assert.Equal("PA12345", instrument.serialno)
        Assert.Equal("ADS455", instrument.model)
        Assert.Equal("heater" & vbTab & "filter", instrument.modlist)
    End Sub

    ' Job 2: a probe's scale factor (the probe calibration) is saved, reloaded and scales that
    ' probe's temperature read from the TEC board.
    <Fact>
    Public Sub probe_scale_factor_is_saved_and_scales_the_temperature()
        loadall()
        tec.collecttempdata(0)
        Dim neutral As Single = tec.teccontrol.tempdegc(1)
        tec.tempconsts.scalefactor(1) = 30000
        tec.tempconsts.save()
        tec.tempconsts.scalefactor(1) = 20000
        tec.tempconsts.load()
        Assert.Equal(30000, tec.tempconsts.scalefactor(1))
        tec.collecttempdata(0)
        Assert.InRange(neutral, 21.5F, 22.5F)
        Assert.True(tec.teccontrol.tempdegc(1) > neutral + 5, "ratio 1.025 should read well above ambient")
        Assert.Equal(neutral, tec.teccontrol.tempdegcunscaled(1), 2)
        tec.tempconsts.scalefactor(1) = 20000
        tec.tempconsts.save()
    End Sub

    ' Job 2: the sensor's own probe (Pol Sample): Const and Calib (aim 21 °C at 20 °C) go to the
    ' sensor, which then reads the aim, and the constant is kept in the sensor's memory.
    <Fact>
    Public Sub pol_sample_constant_and_calibration_are_kept_by_the_sensor()
        loadall()
        openpol()
        pol.getinfo()
        instrument.usepeltier = 0
        Dim nv As String = Path.Combine(stubs, "sensor-nv")
        Using f As New MenuServiceCalibrationProbes
            Dim click = Sub(name As String) f.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, EventArgs.Empty})
            Try
                f.Show()
                answering(Of frmOBDAREX_Msgpopup)(Keys.F1, Sub() drive(Of frmOBDAREX_NumericalEntry)(Sub() click("picboxSoftB_Click"), Sub(n) strokes(n, "20100", Keys.Enter)))
                Assert.Equal(20100, polgetprobeconst())
                Assert.Contains("probeconst=20100", File.ReadAllLines(nv))
                answering(Of frmOBDAREX_Msgpopup)(Keys.F1, Sub() drive(Of frmOBDAREX_NumericalEntry)(Sub() click("picboxSoftC_Click"), Sub(n) strokes(n, "21", Keys.Enter)))
                pol.collect()
                Assert.Equal(21.0, pol.temps(0), 2)
                Assert.Contains("probeconst=" & polgetprobeconst(), File.ReadAllLines(nv))
                ' Opened from diagnostics, with the settings off, the keys change nothing.
                Dim kept As Integer = polgetprobeconst()
                f.disablesettings = True
                answering(Of frmOBDAREX_NumericalEntry)(Keys.F1, Sub()
                                                                    click("picboxSoftB_Click")
                                                                    click("picboxSoftC_Click")
                                                                End Sub)
                Assert.Equal(kept, polgetprobeconst())
            Finally
                polsetprobeconst(20000)
                pol.savenv()
                instrument.usepeltier = 1
            End Try
        End Using
    End Sub

    ' Job 3: the Peltier control, through the board stand-in, reaches stable at the stage's own
    ' temperature; a new setpoint starts it up again, and a method's setpoint is held within the
    ' service control limits while a test's is not.
    <Fact>
    Public Sub tec_control_reaches_stable_and_leaves_it_on_a_new_setpoint()
        loadall()
        config.temp.mode = 1
        Assert.True(tec.teccontrol.setup())
        tec.teccontrol.setpointfromactmethod = False
        ' The stage's own temperature (earlier tests may have left the board warm) is reached at once.
        Dim here As Single = CSng(Math.Round(tec.teccontrol.tempdegc(4), 1))
        tec.changepeltiersetpoint(here)
        tec.teccontrol.start()
        Try
            Dim watch As Stopwatch = Stopwatch.StartNew
            Do
                Threading.Thread.Sleep(200)
                tec.teccontrol.calcstatus()
            Loop Until tec.teccontrol.status = tec.classteccontrol.statuses.stable Or watch.ElapsedMilliseconds > 8000
            Assert.Equal(tec.classteccontrol.statuses.stable, tec.teccontrol.status)
            Assert.True(tec.intick())
            tec.changepeltiersetpoint(here + 20.0F)
            Assert.Equal(here + 20.0F, tec.teccontrol.setpoint)
            Threading.Thread.Sleep(1500)
            tec.teccontrol.calcstatus()
            Assert.Equal(tec.classteccontrol.statuses.startingup, tec.teccontrol.status)
            Assert.False(tec.intick())
            tec.teccontrol.setpointfromactmethod = True
            tec.changepeltiersetpoint(80.0F)
            Assert.Equal(config.service.maxcontroltemp, tec.teccontrol.setpoint)
            tec.changepeltiersetpoint(-5.0F)
            Assert.Equal(config.service.mincontroltemp, tec.teccontrol.setpoint)
        Finally
            tec.teccontrol.setpointfromactmethod = True
            tec.switchpeltier(False, True)
        End Try
    End Sub

    ' Job 4: a recorded service is read back as the last service, and the service interval is
    ' kept in the configuration.
    <Fact>
    Public Sub recorded_service_and_interval_are_read_back()
        loadall()
        Dim ev As New classMaintenance.classServiceInspection.classEvent(New Date(2026, 3, 5, 14, 30, 0), "J O'Neil", _
            classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised, "Acme", "0123", "R-77")
        maintenance.serviceinspection.lastservice.Copy(ev)
        maintenance.serviceinspection.lastservice.save()
        maintenance.serviceinspection.recommendedfrequency = classMaintenance.classServiceInspection.enumrecommendedfreqency.halfyear
        maintenance.serviceinspection.save_recommendedfrequency()
        maintenance.serviceinspection.recommendedfrequency = classMaintenance.classServiceInspection.enumrecommendedfreqency.none
        maintenance.load(0, False)
        maintenance.serviceinspection.load_recommendedfrequency()
        With maintenance.serviceinspection
            Assert.Equal(New Date(2026, 3, 5, 14, 30, 0), .lastservice.timedate)
            Assert.Equal("J O'Neil", .lastservice.engineer)
            Assert.Equal(classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised, .lastservice.engineerauthorisation)
            Assert.Equal("Acme", .lastservice.engineercompany)
            Assert.Equal("R-77", .lastservice.reportno)
            Assert.Equal(classMaintenance.classServiceInspection.enumrecommendedfreqency.halfyear, .recommendedfrequency)
        End With
    End Sub

    ' The due date follows the interval from the last service; none is never due.
    <Fact>
    Public Sub next_service_due_follows_the_interval()
        loadall()
        With maintenance.serviceinspection
            .lastservice.timedate = Now.AddMonths(-13)
            .recommendedfrequency = classMaintenance.classServiceInspection.enumrecommendedfreqency.annually
            Assert.True(.overdue())
            Assert.Equal("Overdue", .daysuntilnextdue(True))
            .recommendedfrequency = classMaintenance.classServiceInspection.enumrecommendedfreqency.month18
            Assert.False(.overdue())
            Assert.True(.soon(TimeSpan.FromDays(200)))
            Assert.False(.soon(TimeSpan.FromDays(100)))
            .recommendedfrequency = classMaintenance.classServiceInspection.enumrecommendedfreqency.none
            Assert.False(.overdue())
            Assert.Equal("Not scheduled", .daysuntilnextdue(True))
            Assert.False(String.IsNullOrEmpty(.daysuntilnextdue(False)))
        End With
    End Sub

    ' Job 4: "All" at the standby level (3) restores the users but leaves the calibration; at
    ' level 4 the calibration goes back to the factory span.
    <Fact>
    Public Sub restore_all_defaults_keeps_to_the_level()
        loadall()
        openpol()
        optics.calib.factory.spanconst = 1.0R
        optics.calib.current.spanconst = 1.25R
        users.member(2).pin = "999"
        Using f As New MenuServiceToolsDefault
            f.deflevel = 3
            f.setuptext(True)
            menus.curpos = 6
            menus.action = classmenu.menuaction.selected
            answering(Of frmOBDAREX_Msgpopup)(Keys.F3, Sub() f.menuactions())
            Assert.Equal("000", users.member(2).pin)
            Assert.Equal(1.25R, optics.calib.current.spanconst)
            ' With the built-in methods hidden, the default methods still come back.
            methods.hidenom = 1
            f.deflevel = 4
            f.setuptext(True)
            menus.curpos = 6
            menus.action = classmenu.menuaction.selected
            answering(Of frmOBDAREX_Msgpopup)(Keys.F3, Sub() f.menuactions())
        End Using
        Assert.Equal(1.0R, optics.calib.current.spanconst)
        Assert.Equal("span", methods.items(1).name)
        menus.clear(True)
    End Sub

    ' Job 5: a span at a stable angle gives the constant that makes the reading the aim, and the
    ' constant is saved in sensor.sdf (still there after loading again); its details name the aim
    ' given, not a value left from an earlier numeric entry.
    <Fact>
    Public Sub span_computes_and_saves_the_constant()
        loadall()
        File.WriteAllText(Path.Combine(stubs, "sensor-angle"), "9.9" & vbLf)
        openpol()
        methods.selected = 1
        numin.value = 11.5
        optics.executespan(10.0)
        Assert.StartsWith("10.0", optics.calib.current.lastspandetails)
        Dim spanconst As Double = optics.calib.current.spanconst
        Assert.NotEqual(1.0R, spanconst)
        optics.calcpol(True, True)
        Assert.Equal(10.0, optics.result.reading, 2)
        optics.calib.save()
        optics.calib.current.spanconst = 1.0R
        optics.calib.load()
        Assert.Equal(spanconst, optics.calib.current.spanconst, 6)
        File.WriteAllText(Path.Combine(stubs, "sensor-angle"), "0" & vbLf)
        methods.selected = 0
    End Sub
End Class
