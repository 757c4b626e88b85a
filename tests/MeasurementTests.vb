Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports PRILATEC
Imports WinKeys = System.Windows.Forms.Keys

' The start, the measurement display and its jobs: the sensor line (COM3), the readings of the
' main scales, recording a result, method selection, the remote commands on COM2, power off and
' the start-up lock.

Public Class MeasurementTests
    ''' <summary>
    ''' Path.Combine throws ArgumentNullException if INSTRUMENT_STUBS is not set, so every test that
    ''' writes or reads a stub file needs the variable.
    ''' </summary>
    Private Shared ReadOnly stubs As String = Environment.GetEnvironmentVariable("INSTRUMENT_STUBS")
    ''' <summary>
    ''' The power-up tests make this the working directory, so any relative path the loading opens
    ''' resolves against the folder the test binaries run from.
    ''' </summary>
    Private Shared ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' The stub's text is the angle, optionally followed by a temperature: the sensor test writes
    ''' "12.5 25.3" and then reads 12.5 back as pol.phaseavg and 25.3 as pol.temps(0).
    ''' </summary>
    Private Shared Sub angle(ByVal text As String)
        File.WriteAllText(Path.Combine(stubs, "sensor-angle"), text & vbLf)
    End Sub

    ' Runs a private member of the measurement display, as its keys do.
    Private Shared Function md(ByVal name As String, ParamArray args() As Object) As Object
        ' Going through My.Forms gives the same default instance on each call, so state set by one
        ' md call is still there for the next.
        Dim f As frmMeasurementDisplay = Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay
        ' Its one-second timer runs from the designer on; the display is not loaded here.
        f.timerBackgroundTasksOneSecond.Enabled = False
        ' The member is looked up by name alone, so an overloaded name would make GetMethod throw
        ' AmbiguousMatchException; args must match the member's parameters in count and type.
        Return f.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(f, args)
    End Function

    ' A reading of method 0 on scale name from the zeroed phase degrees (20 °C, no TC, 200 mm).
    Private Shared Function readingof(ByVal name As String, ByVal degrees As Double) As Double
        ' Each call sets method 0 and the polarimeter inputs to the same values, so only the scale
        ' name and the phase differ between calls; the 200 mm tube is the 2 dm used in the worked
        ' numbers below.
        methods.selected = 0
        methods.items(0).scale = name
        methods.items(0).tc = "none"
        methods.items(0).multi = 1
        methods.items(0).tubelength = 200
        pol.absod = 0.1
        pol.od = 0
        pol.cvled = calib.current.vledsp
        pol.temps(0) = 20
        optics.phaseavgzerooff = 0
        workings.phase = degrees
        calcpol(True, False)
        ' The caller reads the returned value, but the shared result object also keeps it, which
        ' takereading relies on.
        Return result.reading
    End Function

    <Fact>
    Public Sub start_power_up_loading_reads_everything_and_closes_itself()
        ' Starts from fresh databases so the names asserted below come from the loading and not
        ' from an earlier test.
        testsupport.freshdatabases()
        Directory.SetCurrentDirectory(bin)
        ' The display's own timers, left running by an earlier test or started with it here, must not
        ' draw an empty method list or Peltier icons not made yet.
        Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay.TimerHalfSecond.Enabled = False
        Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled = False
        ' With the list emptied, the later check that method 0 is "normal" can only pass if the
        ' loading fills the list again.
        methods.items.Clear()
        ' An FTP value the device does not hold yet is set.
        Using ftp = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FTPD", True)
            ' Passing False means no exception is thrown when the value is already missing; the
            ' assertion then shows that the loading writes "0" itself.
            ftp.DeleteValue("AllowAnonymous", False)
        End Using
        Dim shown As DialogResult
        ' The popup raised during loading is answered with F1, and the dialog result of the
        ' loading form is kept for the OK check.
        answering(Of frmOBDAREX_Msgpopup)(WinKeys.F1, Sub() shown = Global.PRILATEC.My.MyProject.Forms.frmPowerUpLoading.ShowDialog())
        Assert.Equal(DialogResult.OK, shown)
        Assert.Equal("0", Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FTPD").GetValue("AllowAnonymous"))
        Assert.True(ComPol.IsOpen)
        Assert.Equal("normal", methods.items(0).name)
        Assert.True(scales.findindex("iss (°z)", True) >= 0)
        Assert.Equal("administrator", users.member(2).name)
        Assert.NotEqual("", lang.names(6))
    End Sub

    <Fact>
    Public Sub left_held_at_power_up_opens_the_backup_restore_list()
        testsupport.freshdatabases()
        Directory.SetCurrentDirectory(bin)
        Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay.TimerHalfSecond.Enabled = False
        Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled = False
        alist.title = ""
        ' A new instance is used rather than the default form, so the Shown handler is attached
        ' only to this showing.
        Dim f As New frmPowerUpLoading
        ' Left goes down as the message loop hands a key on: the focused control may spend it first.
        AddHandler f.Shown, Sub()
                                Dim target As Control = If(f.ActiveControl, CType(f, Control))
                                ' A WM_KEYDOWN for Left is offered first to the focused control's
                                ' PreProcessMessage; only if that returns False is it sent on to
                                ' the form.
                                Dim m As Message = Message.Create(target.Handle, &H100, New IntPtr(CInt(WinKeys.Left)), IntPtr.Zero)
                                If Not target.PreProcessMessage(m) Then sendkey(f, &H100, WinKeys.Left)
                            End Sub
        ' The handlers are nested: the outer one answers the list dialog with F1 and the inner one
        ' answers the popup with F1 while the form is shown.
        answering(Of frmOBDAREX_ListDialog)(WinKeys.F1, Sub() answering(Of frmOBDAREX_Msgpopup)(WinKeys.F1, Sub() f.ShowDialog()))
        ' alist.title was cleared above, so this title can only come from the list opened during
        ' this run.
        Assert.Equal("Backup / Restore Settings", alist.title)
    End Sub

    <Fact>
    Public Sub sensor_reading_follows_the_angle_and_a_zero_takes_it_off()
        loadall()
        openpol()
        angle("12.5 25.3")
        Assert.True(pol.collect())
        Assert.Equal(12.5, pol.phaseavg, 3)
        Assert.Equal(25.3, pol.temps(0), 3)
        Dim first As Integer = pol.polbuf
        Assert.True(pol.collect())
        ' The test accepts either a larger buffer count or a count of exactly 6 after the second
        ' collect.
        Assert.True(pol.polbuf > first Or pol.polbuf = 6)
        ' The zero is put down to the user logged in.
        users.loggedin = 2
        zeropol()
        ' Logging out again keeps later tests from running as user 2.
        users.loggedin = 0
        Assert.Equal(users.member(2).name, calib.current.lastzeroby)
        calcpol(True, True)
        Assert.Equal(0, result.reading, 2)
        ' The zero was taken at 12.5, so an angle of 13.5 should read 13.5 - 12.5 = 1.0.
        angle("13.5")
        pol.collect()
        calcpol(True, True)
        Assert.Equal(1.0, result.reading, 2)
        ' Resets the stub to 0 so later tests start from a zero angle.
        angle("0")
    End Sub

    <Fact>
    Public Sub switching_on_gives_up_on_a_sensor_that_never_answers()
        loadall()
        ' A line with nothing at its far end stands for the sensor.
        Dim line As String = Path.Combine(stubs, "silent")
        ' socat links two pseudo-terminals, and nothing reads the far end, so the program's port
        ' gets no answer.
        Dim relay As Process = Process.Start("socat", "PTY,link=" & line & ",rawer PTY,link=" & line & "-far,rawer")
        Dim sensor As IO.Ports.SerialPort = ComPol
        Try
            ' The link file appears only once socat has started, so the port is not opened until
            ' it exists.
            Do Until File.Exists(line)
                Threading.Thread.Sleep(50)
            Loop
            ComPol = New IO.Ports.SerialPort(line, 19200)
            ComPol.Open()
            pol.running = False
            Dim gaveup As Boolean
            ' A background thread with a 60 s Join keeps a hanging switchpolon from holding up the
            ' run; gaveup is True only when switchpolon returns False.
            Dim switching As New Threading.Thread(Sub() gaveup = Not switchpolon()) With {.IsBackground = True}
            switching.Start()
            Assert.True(switching.Join(60000) AndAlso gaveup)
        Finally
            ' The real port is put back and the relay is killed even when the assertion fails.
            ComPol.Close()
            ComPol = sensor
            relay.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub readings_of_the_main_scales()
        loadall()
        ' On the angular scale the reading equals the phase: 10 gives 10.
        Assert.Equal(10.0, readingof("angular (°a)", 10), 3)
        ' 100 °Z = 34.626 °A.
        Assert.Equal(28.88, readingof("iss (°z)", 10), 2)
        ' Specific rotation = degrees / (concentration g/100 ml / 100 * tube dm).
        result.eqconsts(EQCONTS_SPARE0) = 10
        ' Concentration 10 in a 2 dm tube gives 10 / (10 / 100 * 2) = 50.
        Assert.Equal(50.0, readingof("specific rotation", 10), 2)
        ' Concentration = degrees / (constant * tube dm); no constant gives the marker.
        result.eqconsts(EQCONTS_SCALER) = 0.665
        ' 10 / (0.665 * 2) = 7.5188.
        Assert.Equal(7.5188, readingof("concentration", 10), 3)
        result.eqconsts(EQCONTS_SCALER) = 0
        Assert.Equal(9999999, readingof("concentration", 10))
        ' A zero offset is taken off the phase first.
        optics.phaseavgzerooff = -2
        ' With the offset at -2, a phase of 12 reads 12 - 2 = 10.
        workings.phase = 12
        methods.items(0).scale = "angular (°a)"
        calcpol(True, False)
        Assert.Equal(10.0, result.reading, 3)
        ' Resets the offset so later readings are not shifted.
        optics.phaseavgzerooff = 0
    End Sub

    Private Function record(ByVal mode As Integer, ByVal printer As Integer) As String
        Dim out As String = Path.Combine(stubs, "usb-printer.out")
        ' The old output is deleted first, so a missing file afterwards means nothing was printed
        ' and the function returns "".
        If File.Exists(out) Then File.Delete(out)
        ' The mode and printer are saved here and put back after saveorprintresult, so later tests
        ' keep the configured values.
        Dim previous() As Integer = {config.record.mode, config.record.printer}
        config.record.mode = mode
        config.record.printer = printer
        config.glp.batch = 0
        config.glp.loguser = 0
        result.saved = 2
        md("saveorprintresult")
        config.record.mode = previous(0)
        config.record.printer = previous(1)
        Return If(File.Exists(out), File.ReadAllText(out), "")
    End Function

    Private Sub takereading(ByVal degrees As Double)
        loadall()
        openpol()
        readingof("angular (°a)", degrees)
        ' The printed record shows this status as "Stability: Ok".
        result.stabstatus = stabstatusvalue(2)
    End Sub

    <Fact>
    Public Sub record_prints_24_columns_to_the_usb_printer()
        takereading(12.34)
        Dim text As String = record(1, 2)
        ' The printer output is split on CRLF, so each element is one printed line.
        Dim lines() As String = text.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Contains("Reading:   ('a) 12.34", lines)
        Assert.Contains("Stability: Ok", lines)
        Assert.Contains("Tube Len:  (mm) 200", lines)
        ' Each printed line must fit the 24-column width.
        Assert.All(lines, Sub(l) Assert.True(l.Length <= 24, l))
        ' Mode 1 only prints: nothing is added to the saved results.
        Assert.Equal(0, result.noofsavedresults(False))
    End Sub

    <Fact>
    Public Sub record_saves_to_results_and_reads_back()
        takereading(-3.21)
        ' Mode 2 prints nothing and saves one result; mode 3 then adds a second.
        Assert.Equal("", record(2, 2))
        Assert.Equal(1, result.noofsavedresults(False))
        record(3, 2)
        Assert.Equal(2, result.noofsavedresults(False))
        result.reading = 0
        ' The reading is cleared first, so -3.21 can only come from the saved record.
        result.loadfromdatabase(0)
        Assert.Equal(-3.21, result.reading, 2)
        Assert.Equal("'a", result.selectedscale)
    End Sub

    <Fact>
    Public Sub record_refuses_to_save_when_the_store_is_full()
        takereading(2.5)
        ' A limit of 1 lets the first record fill the store, so each later save raises the popup.
        optics.MAXSAVEDRESULTS = 1
        Try
            record(2, 2)
            answering(Of frmOBDAREX_Msgpopup)(WinKeys.F1, Sub() record(2, 2))
            Assert.Equal(1L, result.noofsavedresults(False))
            answering(Of frmOBDAREX_Msgpopup)(WinKeys.F1, Sub() record(3, 2))
            Assert.Equal(1L, result.noofsavedresults(False))
        Finally
            ' The limit is restored even when an assertion fails.
            optics.MAXSAVEDRESULTS = 9000
        End Try
    End Sub

    <Fact>
    Public Sub record_to_the_pdf_printer_writes_a_pdf_under_the_month()
        takereading(5.5)
        ' The folder is named from the current year and month; deleting it first lets Single find
        ' exactly one PDF, and Single throws if there is none or more than one.
        Dim folder As String = "/SDMemory/PRILATEC/User/PDFs/" & Now.ToString("yyyy") & "/" & Now.ToString("MM")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        record(1, 3)
        Dim pdf As String = Directory.GetFiles(folder, "*.pdf").Single()
        Assert.StartsWith("%PDF", File.ReadAllText(pdf).Substring(0, 4))
    End Sub

    <Fact>
    Public Sub record_statistics_and_multiple_record_open_their_screens()
        takereading(1.5)
        statresults.count = 0
        ' Record mode 4 opens the statistics screen, which is answered with F1; the count going
        ' from 0 to 1 shows the reading was added.
        answering(Of frmPrintStatistics)(WinKeys.F1, Sub() record(4, 2))
        Assert.Equal(1, statresults.count)
        ' A multiple record run takes each reading from the sensor thread, which soft key B's
        ' formLeaving pauses; the angle moves to 2° after the first reading.
        config.record.multiinterval = 1
        autozero = AUTOZERODONE
        angle("1")
        pol.start()
        pol.pause = True
        Dim seen As Boolean, until As Date = Now.AddSeconds(20)
        Dim timer As New Timer With {.Interval = 200}
        ' Once the multiple-results screen is up, each tick moves the angle to 2 and presses F1
        ' when a line ending in " 2.00" has been printed, or after 20 s; AndAlso binds tighter
        ' than Or, so the timeout alone is enough to stop the run.
        AddHandler timer.Tick, Sub()
                                   Dim f As Form = Global.PRILATEC.My.MyProject.Forms.frmMultiResults
                                   If Not f.Visible Then Return
                                   seen = True
                                   angle("2")
                                   Dim out As String = Path.Combine(stubs, "usb-printer.out")
                                   If File.Exists(out) AndAlso File.ReadAllText(out).Contains(" 2.00" & vbCrLf) Or Now > until Then
                                       sendkey(f, &H100, WinKeys.F1) : sendkey(f, &H101, WinKeys.F1)
                                   End If
                               End Sub
        timer.Start()
        Dim printed As String = record(5, 2)
        timer.Dispose()
        ' The sensor thread is ended and waited for, with the message loop kept running, before
        ' the shared state is reset for the next test.
        pol.finish = True : pol.pause = False
        Do While pol.trdPolarimeter IsNot Nothing
            Application.DoEvents()
        Loop
        pol.finish = False : autozero = AUTOZERODETECT : angle("0")
        Assert.True(seen)
        ' The run must print a reading of 2.00, which the angle reaches only after the first
        ' reading.
        Assert.Matches("Reading: \('a\) \w+ +2\.00\r", printed)
    End Sub

    <Fact>
    Public Sub method_selection_by_number()
        loadall()
        methods.usemethods = 1
        methods.selectmeth = 1
        Dim f As Form = Global.PRILATEC.My.MyProject.Forms.frmMethodSelectByNo
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   If Not f.Visible Then Return
                                   timer.Stop()
                                   ' Typing "2" and then F4 picks the method numbered 2, which is
                                   ' index 1 in methods.selected.
                                   sendkey(f, &H100, WinKeys.D2) : sendkey(f, &H102, AscW("2"c)) : sendkey(f, &H101, WinKeys.D2)
                                   sendkey(f, &H100, WinKeys.F4) : sendkey(f, &H101, WinKeys.F4)
                               End Sub
        timer.Start()
        md("methodSelection")
        timer.Dispose()
        Assert.Equal(1, CInt(methods.selected))
        ' The selection and method settings are reset so later tests use method 0.
        methods.selected = 0
        methods.usemethods = 0
        methods.selectmeth = 0
    End Sub

    ' What the program wrote to the other end of COM2, until a second passes without more.
    Private Shared Function hostread(ByVal host As FileStream) As String
        ' Reads are collected until one of them gets no data within 1000 ms; what was gathered up
        ' to then is returned.
        Dim received As String = "", buffer(4095) As Byte
        Do
            Dim read = host.ReadAsync(buffer, 0, buffer.Length)
            If Not read.Wait(1000) Then Return received
            received &= System.Text.Encoding.ASCII.GetString(buffer, 0, read.Result)
        Loop
    End Function

    <Fact>
    Public Sub remote_commands_on_com2_are_answered()
        takereading(-19.84)
        If Not ComPort1.IsOpen Then ComPort1.Open()
        Using host As New FileStream(Path.Combine(bin, "COM2-host"), FileMode.Open, FileAccess.ReadWrite)
            ' Each send writes the bytes to the host end of COM2, marks the sensor paused and lets
            ' serialinterface handle whatever has arrived on ComPort1.
            Dim send = Sub(t As String)
                           host.Write(System.Text.Encoding.ASCII.GetBytes(t), 0, t.Length)
                           host.Flush()
                           pol.status = classPol.statuses.paused
                           md("serialinterface", ComPort1)
                       End Sub
            Dim spanconst As Double = calib.current.spanconst
            ' A profile number below 1 and a span aim that is not a number are refused.
            send(vbCr & "R" & ChrW(18) & "1" & "S2" & "PC0" & vbCrLf & ChrW(27) & "CSx" & vbCrLf)
            send(ChrW(2) & ChrW(2))
            Dim received As String = hostread(host)
            Dim lines() As String = received.Replace(vbCr, "").Split(ChrW(10))
            Assert.Equal("- 19.84 Ok 'a nc 0.0od 20.0'C", lines(0))
            Assert.Matches("^\d\d:\d\d:\d\d,\d\d/\d\d/\d\d,-19\.84,Ok,'a,nc,0\.0,20\.0$", lines(1))
            ' The reply drops the first two characters of the serial number.
            Assert.Equal(" " & software.appcode & " " & instrument.model & " No." & instrument.serialno.Substring(2), lines(2))
            Assert.Equal("Scale(1..9)=?", lines(3))
            Assert.Equal("Scale: (2) 'z", lines(4))
            Assert.Equal("iss (°z)", methods.items(0).scale)
            Assert.Equal({"P", "Incorrect", "Factory calibrate(S)=?", "Factory Span Aim=?", "Cancelled"}, lines.Skip(5).Take(5))
            ' The refused commands leave the method selection and the span constant as they were.
            Assert.Equal(0, methods.selected)
            Assert.Equal(spanconst, calib.current.spanconst)
            ' The terminal bypass ends with its marker and one line end.
            Dim eol As String = ComPort1.NewLine
            Assert.EndsWith(eol & ">Terminal On>" & eol & "<Terminal Off<" & eol, received)
        End Using
        ComPort1.Close()
        pol.pause = False
    End Sub

    <Fact>
    Public Sub power_off_asks_then_switches_off()
        loadall()
        openpol()
        Dim f As Form = Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay
        ' A long click on soft key A raises the power-off question, and F3 answers it.
        answering(Of frmOBDAREX_Msgpopup)(WinKeys.F3, Sub() md("picboxSoftA_LongClick", Nothing, EventArgs.Empty))
        Assert.Equal(DialogResult.OK, f.DialogResult)
        ' The power-led stub reads 2 after the switch-off.
        Assert.Equal("2", File.ReadAllText(Path.Combine(stubs, "power-led")).Trim())
        ' count(255, False) - 1 is the index of the last log entry, which must be the switch-off.
        syslog.load(syslog.count(255, False) - 1)
        Assert.Equal("Instrument switched OFF.", syslog.text)
        ' The default display instance is reused by other tests, so its DialogResult is reset.
        f.DialogResult = DialogResult.None
        pol.pause = False
    End Sub

    <Fact>
    Public Sub unlock_screen_stays_locked_without_the_key()
        loadall()
        config.service.startuplock = 1
        Dim f As Form = Global.PRILATEC.My.MyProject.Forms.frmUnlockScreen
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   If Not f.Visible Then Return
                                   timer.Stop()
                                   ' Fourteen "1" characters are typed while the popup is answered
                                   ' with F4.
                                   answering(Of frmOBDAREX_Msgpopup)(WinKeys.F4, Sub()
                                                                                  For i = 1 To 14
                                                                                      sendkey(f, &H102, AscW("1"c))
                                                                                  Next
                                                                              End Sub)
                                   Application.DoEvents()
                                   ' If the form is still open after the keys, it is aborted, so
                                   ' Abort here means the keys did not unlock it.
                                   If f.DialogResult = DialogResult.None Then f.DialogResult = DialogResult.Abort
                               End Sub
        timer.Start()
        Dim shown As DialogResult = f.ShowDialog()
        timer.Dispose()
        Assert.Equal(DialogResult.Abort, shown)
        ' The lock setting is unchanged, and it is reset below for later tests.
        Assert.Equal(1, CInt(config.service.startuplock))
        config.service.startuplock = 0
    End Sub

    <Fact>
    Public Sub limits_flag_readings_outside_after_rounding_to_the_shown_digits()
        loadall()
        Dim limits As New classmethods.classmethod.classlimits.classlimititem
        methods.items(0).limits.items.Clear()
        methods.items(0).limits.items.Add(limits)
        limits.parameter = classmethods.classmethod.classlimits.parameters.reading
        limits.lower = -1
        limits.upper = 2
        methods.selected = 0
        result.selectedmethod = 0
        ' With two decimals, 2.004 shows as 2.00 and stays within the upper limit 2, while 2.01 is
        ' over it and -1.01 is under -1.
        result.numformat = &H23
        For Each c In {New With {.r = 1.5, .lo = 0, .hi = 0}, New With {.r = 2.004, .lo = 0, .hi = 0},
                       New With {.r = 2.01, .lo = 0, .hi = 1}, New With {.r = -1.01, .lo = 1, .hi = 0}}
            result.reading = c.r
            checklimits()
            Assert.Equal(c.lo, CInt(result.limlo And 1))
            Assert.Equal(c.hi, CInt(result.limhi And 1))
            ' A limit counts as failed exactly when one of the two flags is set.
            Assert.Equal(c.lo + c.hi = 1, result.limitfailed(classmethods.classmethod.classlimits.parameters.reading))
        Next
        methods.items(0).limits.items.Clear()
    End Sub

    <Fact>
    Public Sub reading_waits_for_stability_before_it_is_taken()
        loadall()
        methods.selected = 0
        methods.items(0).stability.mode = classmethods.classmethod.classstability.methods.fixed
        methods.items(0).stability.noof = 3
        ' In fixed mode with 3 readings and the buffer timer reset, calcpol keeps the previous
        ' reading of 123 and sets saved to 1.
        pol.timerBufferFull.Reset()
        result.saved = 0
        result.reading = 123
        calcpol(False, False)
        Assert.Equal(1, CInt(result.saved))
        Assert.Equal(123, result.reading)
        methods.items(0).stability.mode = classmethods.classmethod.classstability.methods.none
        ' With no stability mode, the phase is taken straight away: 4 reads 4.
        workings.phase = 4
        calcpol(False, False)
        Assert.Equal(4, result.reading, 3)
    End Sub

    <Fact>
    Public Sub numbers_are_formatted_and_out_of_range_readings_dashed()
        ' Under format &H23, -10000 through 999.99 count as valid, while 10000.5 and -10001 do
        ' not.
        Assert.True(validreading(999.99, &H23))
        Assert.True(validreading(-10000, &H23))
        Assert.False(validreading(10000.5, &H23))
        Assert.False(validreading(-10001, &H23))
        Assert.Equal("12.35", formatreading(12.345, &H23).Trim())
        ' An out-of-range value is shown as dashes in the shape of the format: "---.--" for &H23
        ' and "-.-" for &H11.
        Assert.Equal("---.--", formatreading(123456, &H23))
        Assert.Equal("-.-", formatreading(-123, &H11))
    End Sub
End Class
