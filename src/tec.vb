Imports System.IO
Imports System.Threading

''' <summary>
''' Peltier temperature control of the sample stage. Once started, a background thread exchanges a
''' data block with the TEC board every second (TEC_Send_Command: 8 bytes out, 44 back, layout in
''' the board stand-in stubs/native/tec.c), works out the seven probe temperatures and sends the
''' board the aim temperature for its Peltier control sensor.
''' </summary>
Module tec
    ''' <summary>
    ''' TXLENGTH and RXLENGTH are the buffer sizes passed to TEC_Send_Command. exchange fills tx
    ''' bytes 0 to 7 and reads reply fields up to byte 43, so any reply shorter than RXLENGTH counts
    ''' as a failed exchange.
    ''' </summary>
    Const TXLENGTH As Short = 8
    Const RXLENGTH As Short = 44
    ''' <summary>
    ''' CYCLEMS sets the pause between control cycles and is also the integration step (CYCLEMS /
    ''' 1000 = 1 second). Changing it changes both the loop period and how fast the integral builds.
    ''' </summary>
    Const CYCLEMS As Integer = 1000
    ''' <summary>
    ''' NOOFHISTORY is the number of columns of per-second history, 240 at one cycle per second. The
    ''' slope window is capped by how many columns are filled.
    ''' </summary>
    Const NOOFHISTORY As Integer = 240

    Public teccontrol As New classteccontrol
    Public tempconsts As New classtempconsts
    ''' <summary>
    ''' Builds one calibration object per probe channel, 0 to 6. Select creates a separate instance
    ''' for each, so one channel can be recalibrated without touching the others.
    ''' </summary>
    Public tecsensorcalib() As classsensorcalib = Enumerable.Range(0, 7).Select(Function(i) New classsensorcalib).ToArray()
    Public peltier As New classpeltier
    Public tecdatablocktx As New classtecdatablocktx
    Public tecdatablockrx As New classtecdatablockrx
    ''' <summary>
    ''' peltiercontrol is 1 after switchpeltier(True, …) and 0 otherwise. It gates the status, the
    ''' in-tick test and control bit 0 sent to the board.
    ''' </summary>
    Public peltiercontrol As Integer
    ''' <summary>
    ''' peltierfanmaxspeed is the highest raw fan speed seen in any reply. exchange only ever raises
    ''' it.
    ''' </summary>
    Public peltierfanmaxspeed As Integer
    Public peltierfanrawspeed As Integer
    ''' <summary>
    ''' TECtemperr holds byte 38 of the last good reply. Any nonzero value gives status errorprobes
    ''' and keeps the stage out of tick.
    ''' </summary>
    Public TECtemperr As Integer
    Public PsuVer As String = "-"
    ' PID on the stage temperature, and per set (A below ambient, B near, C above) the band beyond
    ' which the aim is pushed instead (diffToSet, by slopeToSet per degree; the integral is held),
    ' the band within which the integral builds while the temperature moves less than
    ' slopeFromSet per second (diffFromSet) and the number of seconds the slope is taken over
    ' (slopeqty). Saved with tempconsts.
    Public tecP As Double = 2.0
    Public tecI As Double = 0.05
    Public tecD As Double = 10.0
    Public setA_diffToSet As Double = 2.0
    Public setA_diffFromSet As Double = 0.5
    Public setA_slopeToSet As Double = 1.0
    Public setA_slopeFromSet As Double = 0.05
    Public setA_slopeqty As Double = 5
    Public setB_diffToSet As Double = 2.0
    Public setB_diffFromSet As Double = 0.5
    Public setB_slopeToSet As Double = 1.0
    Public setB_slopeFromSet As Double = 0.05
    Public setB_slopeqty As Double = 5
    Public setC_diffToSet As Double = 2.0
    Public setC_diffFromSet As Double = 0.5
    Public setC_slopeToSet As Double = 1.0
    Public setC_slopeFromSet As Double = 0.05
    Public setC_slopeqty As Double = 5
    ''' <summary>
    ''' load and save find each of these fields by name through reflection. Every entry must match a
    ''' Public Double field of this module exactly, or GetField finds nothing for it.
    ''' </summary>
    Private ReadOnly constnames() As String = {"tecP", "tecI", "tecD", _
        "setA_diffToSet", "setA_diffFromSet", "setA_slopeToSet", "setA_slopeFromSet", "setA_slopeqty", _
        "setB_diffToSet", "setB_diffFromSet", "setB_slopeToSet", "setB_slopeFromSet", "setB_slopeqty", _
        "setC_diffToSet", "setC_diffFromSet", "setC_slopeToSet", "setC_slopeFromSet", "setC_slopeqty"}
    ''' <summary>
    ''' commerrors counts consecutive failed exchanges and is reset to 0 by the next good one.
    ''' calcstatus reports errorcomms at 3 or more, and setup succeeds only when it is 0.
    ''' </summary>
    Private commerrors As Integer
    ''' <summary>
    ''' integral is the accumulated stage error in degree-seconds. It grows only near the setpoint
    ''' while the stage is nearly still, and changepeltiersetpoint resets it.
    ''' </summary>
    Private integral As Double

    Public Class classteccontrol
        Public Enum statuses
            notready
            startingup
            stable
            unstable
            errorprobes
            errorcomms
            disabled
        End Enum
        Public setpoint As Single = 20.0
        Public setpointfromactmethod As Boolean = True
        ''' <summary>
        ''' While teccontrolfix is True, control leaves taim unchanged and exchange sets bit 2 of
        ''' the flag byte.
        ''' </summary>
        Public teccontrolfix As Boolean
        'channels: 0 prism, 1 ext ambient, 2 spare1 (internal ambient), 3 spare2, 4 combination, 5 peltier control, 6 hot side
        Public tempdegc() As Single = {-99, -99, -99, -99, -99, -99, -99, -99}
        ''' <summary>
        ''' Channel temperatures converted without the per-channel scale factor, for comparison with
        ''' tempdegc.
        ''' </summary>
        Public tempdegcunscaled(7) As Single
        ''' <summary>
        ''' taim is the aim sent to the board as a Single in tx bytes 4 to 7. control keeps it
        ''' within 15 degrees of setpoint.
        ''' </summary>
        Public taim As Single = 20.0
        ''' <summary>
        ''' In automatic fan mode, a hot-side reading (channel 6) above thotlimit forces the fan to
        ''' 100.
        ''' </summary>
        Public thotlimit As Single = 60.0
        Public status As statuses = statuses.notready
        ''' <summary>
        ''' pause skips control but keeps the thread sleeping, so history and aim freeze until it is
        ''' cleared.
        ''' </summary>
        Public pause As Boolean
        Public timerInStabTol As New Stopwatch
        'rows 0-6 the channels, row 7 the aim; column 0 is the latest second
        Public previoustemps(7, NOOFHISTORY - 1) As Single
        ''' <summary>
        ''' noofprevioustemps is the number of filled history columns, from 0 up to NOOFHISTORY.
        ''' </summary>
        Public noofprevioustemps As Integer
        ''' <summary>
        ''' reached is set the first time the stage is in tick after a setpoint change. It is what
        ''' separates unstable from startingup.
        ''' </summary>
        Friend reached As Boolean
        Private controlthread As Thread

        ''' <summary>
        ''' setup resets the board and asks for its status. It fails if either call throws or
        ''' openstatus is 0, then tries one exchange and succeeds only if that exchange worked.
        ''' </summary>
        Public Function setup() As Boolean
            Dim openstatus, command, ack, count As Short
            Try
                TEC_Reset()
                TEC_Status(openstatus, command, ack, count)
            Catch ex As Exception
                Return False
            End Try
            If openstatus = 0 Then Return False
            collecttempdata(0)
            Return commerrors = 0
        End Function

        ''' <summary>
        ''' Switches Peltier and fans on each time it is called, but creates the control thread only
        ''' on the first call. The thread is a background thread, so it does not keep the program
        ''' alive.
        ''' </summary>
        Public Sub start()
            switchpeltier(True, True)
            If controlthread Is Nothing Then
                controlthread = New Thread(AddressOf controlloop)
                controlthread.IsBackground = True
                controlthread.Start()
            End If
        End Sub

        ''' <summary>
        ''' The order of the tests sets priority. For example, with commerrors 3 and TECtemperr 5
        ''' the status is errorcomms, and a stage in tick is stable whatever happened before.
        ''' </summary>
        Public Sub calcstatus()
            If controlthread Is Nothing Or peltiercontrol <> 1 Then
                status = statuses.notready
            ElseIf commerrors >= 3 Then
                status = statuses.errorcomms
            ElseIf TECtemperr <> 0 Then
                status = statuses.errorprobes
            ElseIf intick() Then
                reached = True
                status = statuses.stable
            ElseIf reached Then
                status = statuses.unstable
            Else
                status = statuses.startingup
            End If
        End Sub

        ''' <summary>
        ''' Exceptions are swallowed so that one failed cycle does not end the thread. The period is
        ''' CYCLEMS plus the time control takes.
        ''' </summary>
        Private Sub controlloop()
            Do
                Try
                    If Not pause Then control()
                Catch ex As Exception
                End Try
                Thread.Sleep(CYCLEMS)
            Loop
        End Sub

        Private Sub control()
            Dim i, row, n As Integer
            Dim e, slope, aim, diffToSet, diffFromSet, slopeToSet, slopeFromSet, slopeqty As Double
            ' The board is driven only when the Peltier is switched on and the temperature mode is
            ' not 0.
            Dim active As Boolean = peltiercontrol = 1 And config.temp.mode <> 0

            ' The exchange comes first, so the history and the error use this second's readings.
            collecttempdata(0)
            ' Shifts every row one column older, dropping the oldest, before column 0 is
            ' overwritten.
            For i = NOOFHISTORY - 1 To 1 Step -1
                For row = 0 To 7
                    previoustemps(row, i) = previoustemps(row, i - 1)
                Next
            Next
            For row = 0 To 6
                previoustemps(row, 0) = tempdegc(row)
            Next
            previoustemps(7, 0) = taim
            If noofprevioustemps < NOOFHISTORY Then noofprevioustemps += 1

            ' The parameter set is chosen by external ambient (channel 1) relative to setpoint.
            ' For example, with setpoint 20, ambient 25 gives A, 17 gives C and 21 gives B.
            If tempdegc(1) > setpoint + 2 Then
                diffToSet = setA_diffToSet : diffFromSet = setA_diffFromSet : slopeToSet = setA_slopeToSet : slopeFromSet = setA_slopeFromSet : slopeqty = setA_slopeqty
            ElseIf tempdegc(1) < setpoint - 2 Then
                diffToSet = setC_diffToSet : diffFromSet = setC_diffFromSet : slopeToSet = setC_slopeToSet : slopeFromSet = setC_slopeFromSet : slopeqty = setC_slopeqty
            Else
                diffToSet = setB_diffToSet : diffFromSet = setB_diffFromSet : slopeToSet = setB_slopeToSet : slopeFromSet = setB_slopeFromSet : slopeqty = setB_slopeqty
            End If
            ' The slope window is slopeqty seconds, limited to the filled history minus one and at
            ' least 1. For example, slopeqty 5 with 3 readings held gives n = 2.
            n = Math.Max(1, Math.Min(CInt(slopeqty), noofprevioustemps - 1))
            ' Slope of the combination channel in degrees per second. For example, 24.0 now and
            ' 23.5 five seconds ago with n = 5 gives 0.1.
            slope = (previoustemps(4, 0) - previoustemps(4, n)) / n
            e = setpoint - tempdegc(4)

            ' Each second with control active, no errors and the combination channel within the
            ' accuracy limit adds one to the in-tick count. Any other second restarts the count.
            If active And commerrors = 0 And TECtemperr = 0 And Math.Abs(setpoint - tempdegc(4)) <= instrument.peltieraccuracylimit Then
                peltier.status = 0
                peltier.prevcount += 1
            Else
                peltier.status = 1
                peltier.prevcount = 0
            End If
            ' A deadband of ±0.01 degrees per second counts as steady.
            If slope > 0.01 Then
                peltier.direction = 1
            ElseIf slope < -0.01 Then
                peltier.direction = -1
            Else
                peltier.direction = 0
            End If
            ' heatcool follows the sign of VOut and is 0 when VOut is exactly 0.
            peltier.heatcool = Math.Sign(tecdatablockrx.volt(0))

            If active And Not teccontrolfix Then
                ' The aim is raised by tecadjust % of the distance from ambient for the heat lost to it.
                aim = setpoint + (setpoint - tempdegc(1)) * config.service.tecadjust / 100
                ' Far from the setpoint the aim is pushed in proportion to the error and the
                ' integral is held. For example, e = 5 with slopeToSet 1 adds 5.
                If Math.Abs(e) > diffToSet Then
                    aim += e * slopeToSet
                Else
                    ' With the defaults, e = 0.3, integral 4 and slope 0.02 add 2 × 0.3 + 0.05 × 4
                    ' − 10 × 0.02 = 0.6 to the aim.
                    If Math.Abs(e) < diffFromSet And Math.Abs(slope) <= slopeFromSet Then integral += e * CYCLEMS / 1000
                    aim += tecP * e + tecI * integral - tecD * slope
                End If
                ' For example, setpoint 20 and a computed aim of 40 give taim = 35.
                taim = CSng(Math.Max(setpoint - 15, Math.Min(setpoint + 15, aim)))
            End If

            ' Fan mode 0 is automatic: 30 % plus up to 70 % scaled by |VOut| / 15, so VOut 7.5
            ' gives 65. Any other mode gives a fixed 25 % per step, so mode 4 gives 100.
            If config.service.fanmode = 0 Then
                If tempdegc(6) > thotlimit Then
                    tecdatablocktx.fanpower = 100
                Else
                    tecdatablocktx.fanpower = CInt(30 + 70 * Math.Min(1, Math.Abs(tecdatablockrx.volt(0)) / 15))
                End If
            Else
                tecdatablocktx.fanpower = config.service.fanmode * 25
            End If

            ' When enabled, one CSV line is appended per cycle: time, setpoint, aim, channels 0 to
            ' 6, fan power, board temperature, VOut and VOutMon.
            If config.service.recordtempdata = 1 Then
                Directory.CreateDirectory(userPath)
                File.AppendAllText(userPath & "tempdata.csv", Now.ToString("yyyy-MM-dd HH:mm:ss") & "," & setpoint.ToString() & "," & taim.ToString() & "," & _
                                   String.Join(",", tempdegc.Take(7)) & "," & tecdatablocktx.fanpower.ToString() & "," & tecdatablockrx.pcbtemp.ToString() & "," & _
                                   tecdatablockrx.volt(0).ToString() & "," & tecdatablockrx.volt(1).ToString() & vbCrLf)
            End If

            ' Time the stage has stayed within the selected method's stability tolerance (once methods are loaded).
            If methods.selected < methods.items.Count AndAlso Math.Abs(e) <= methods.items(methods.selected).stability.value Then
                ' The stopwatch starts only when the stage enters the tolerance. Any second
                ' outside resets it to zero, so it measures continuous time within tolerance.
                If Not timerInStabTol.IsRunning Then timerInStabTol.Start()
            Else
                timerInStabTol.Reset()
            End If
        End Sub
    End Class

    Public Class classtempconsts
        ' Resistance ratio 0.95 to 1.05 over 0 to 40000 (20000 = 1.00), per channel.
        Public scalefactor() As Integer = {20000, 20000, 20000, 20000, 20000, 20000, 20000}

        ''' <summary>
        ''' Reads the scale factors, the PID and the set constants from instrument.sdf table
        ''' tempconsts (lookup, value); rows that are missing are added with the current values.
        ''' </summary>
        Public Sub load()
            ' Get_Table returns each record's lookup in data(0, r) and its value in data(1, r).
            Dim data(1, 40) As String
            Dim columns, records, i As Integer
            Dim values As New Dictionary(Of String, Double)
            SQL.DB_Open(True, classinstrument.INSTRUMENTDB, "<db-password>")
            If SQL.Get_Table("tempconsts", data, columns, records, "", "lookup,value", "") Then
                For i = 0 To records - 1
                    values(data(0, i)) = Val(data(1, i))
                Next
            Else
                ' If the table cannot be read, it is created. No values were read, so every
                ' constant below is then added with its current value.
                SQL.Create_Table("tempconsts", "lookup nvarchar(50), value float")
            End If
            For i = 0 To scalefactor.Length - 1
                If values.ContainsKey("scalefactor" & i) Then
                    ' CInt rounds the stored Double to the nearest integer.
                    scalefactor(i) = CInt(values("scalefactor" & i))
                Else
                    SQL.Add_To_Table("tempconsts", "lookup,value", "'scalefactor" & i & "'," & scalefactor(i).ToString())
                End If
            Next
            For Each name As String In constnames
                If values.ContainsKey(name) Then
                    ' Sets the module field of the same name through reflection. Stored values are
                    ' Double, matching the field type.
                    GetType(tec).GetField(name).SetValue(Nothing, values(name))
                Else
                    ' Str always uses a dot for the decimal point but puts a leading space before
                    ' positive numbers, hence the Trim.
                    SQL.Add_To_Table("tempconsts", "lookup,value", "'" & name & "'," & Str(GetType(tec).GetField(name).GetValue(Nothing)).Trim())
                End If
            Next
            SQL.DB_Open(False, "", "")
        End Sub

        ''' <summary>
        ''' Writes each current value to the row with its lookup name. Rows are added only by load,
        ''' so load must have run on this database first.
        ''' </summary>
        Public Sub save()
            Dim i As Integer
            SQL.DB_Open(True, classinstrument.INSTRUMENTDB, "<db-password>")
            For i = 0 To scalefactor.Length - 1
                SQL.Set_Text_Generic("value", "tempconsts", "lookup='scalefactor" & i & "'", scalefactor(i).ToString())
            Next
            For Each name As String In constnames
                SQL.Set_Text_Generic("value", "tempconsts", "lookup='" & name & "'", Str(GetType(tec).GetField(name).GetValue(Nothing)).Trim())
            Next
            SQL.DB_Open(False, "", "")
        End Sub
    End Class

    ''' <summary>Callendar-Van Dusen coefficients of a channel's probe (Pt100).</summary>
    Public Class classsensorcalib
        ''' <summary>
        ''' With C at 0 this is the quadratic Pt100 curve. For example, 100 °C gives 100 × (1 +
        ''' 0.39083 − 0.005775) ≈ 138.51 Ω.
        ''' </summary>
        Public A As Single = 0.0039083
        Public B As Single = -0.0000005775
        Public C As Single = 0.0
        Public Ro As Single = 100.0
    End Class

    Public Class classpeltier
        Public status As Integer = 1 '0 = in tick
        Public prevcount As Integer 'seconds in tick
        Public direction As Integer 'stage temperature rising 1, falling -1
        Public heatcool As Integer 'drive heating 1, cooling -1
    End Class

    Public Class classtecdatablocktx
        Public fanon As Boolean
        Public fanpower As Integer = 100
    End Class

    Public Class classtecdatablockrx
        Public resistance(6) As Single
        Public volt(1) As Single 'VOut, VOutMon
        Public pcbtemp As Integer
        Public presserdown As Boolean
    End Class

    Public Function convertdegctoohm(ByVal t As Single, ByVal A As Single, ByVal B As Single, ByVal C As Single, ByVal Ro As Single) As Single
        ' The C term is applied at every temperature, so C must stay 0 for the curve to remain
        ' quadratic above 0 °C.
        Return Ro * (1 + A * t + B * t * t + C * (t - 100) * t * t * t)
    End Function

    ''' <summary>
    ''' Inverts the curve by Newton's method. It starts from the linear estimate, then takes four
    ''' steps using the derivative Ro(A + 2Bt + Ct²(4t − 300)). For example, 138.51 Ω starts near
    ''' 98.5 and converges to 100.
    ''' </summary>
    Private Function convertohmtodegc(ByVal r As Single, ByVal cal As classsensorcalib) As Single
        Dim t As Single = (r / cal.Ro - 1) / cal.A
        For i As Integer = 1 To 4
            t -= (convertdegctoohm(t, cal.A, cal.B, cal.C, cal.Ro) - r) / (cal.Ro * (cal.A + 2 * cal.B * t + cal.C * (4 * t - 300) * t * t))
        Next
        Return t
    End Function

    ''' <summary>
    ''' tx layout: byte 0 is 1; byte 1 holds flags (bit 0 control, bit 1 fix, bit 2 fan); byte 2 is
    ''' fan power; byte 3 is 0; bytes 4 to 7 are taim. The reply is accepted only at full length
    ''' with reply byte 6.
    ''' </summary>
    Private Function exchange() As Boolean
        Dim tx(TXLENGTH - 1) As Byte, rx(RXLENGTH - 1) As Byte, reply(0) As Byte
        Dim i As Integer
        tx(0) = 1
        If peltiercontrol = 1 And config.temp.mode <> 0 Then tx(1) = 1
        If teccontrol.teccontrolfix Then tx(1) = tx(1) Or 2
        If tecdatablocktx.fanon Then tx(1) = tx(1) Or 4
        tx(2) = CByte(tecdatablocktx.fanpower)
        BitConverter.GetBytes(teccontrol.taim).CopyTo(tx, 4)
        If TEC_Send_Command(TXLENGTH, tx, RXLENGTH, rx, reply) < RXLENGTH Or reply(0) <> 6 Then Return False
        For i = 0 To 6
            ' rx bytes 0 to 27 hold seven Single resistances, one per channel, followed by VOut at
            ' byte 28 and VOutMon at byte 32.
            tecdatablockrx.resistance(i) = BitConverter.ToSingle(rx, i * 4)
        Next
        tecdatablockrx.volt(0) = BitConverter.ToSingle(rx, 28)
        tecdatablockrx.volt(1) = BitConverter.ToSingle(rx, 32)
        ' Byte 36 is read as a signed byte. For example, 250 gives −6.
        tecdatablockrx.pcbtemp = If(rx(36) > 127, rx(36) - 256, rx(36))
        tecdatablockrx.presserdown = (rx(37) And 1) <> 0
        TECtemperr = rx(38)
        PsuVer = rx(39).ToString() & "." & rx(40).ToString()
        instrument.softwareinfo.tecboard.outputcodever = rx(39).ToString() : instrument.softwareinfo.tecboard.outputrev = rx(40).ToString()
        ' Bytes 42 and 43 hold the raw fan speed as an unsigned 16-bit value.
        peltierfanrawspeed = BitConverter.ToUInt16(rx, 42)
        If peltierfanrawspeed > peltierfanmaxspeed Then peltierfanmaxspeed = peltierfanrawspeed
        Return True
    End Function

    ''' <summary>
    ''' Exchanges one block with the board and works out the temperatures; mode 1 resets the board
    ''' first (retry after a probe error).
    ''' </summary>
    Public Sub collecttempdata(ByVal mode As Integer)
        Dim factor As Single
        ' The lock serialises exchanges between the control thread and the calls from other code
        ' (switchpeltier, Fan, FanSetPower, setup).
        SyncLock tecdatablockrx
            Try
                If mode = 1 Then TEC_Reset()
                If exchange() Then
                    commerrors = 0
                    For i As Integer = 0 To 6
                        optics.workings.temprt(i) = tecdatablockrx.resistance(i)
                        teccontrol.tempdegcunscaled(i) = convertohmtodegc(tecdatablockrx.resistance(i), tecsensorcalib(i))
                        ' Maps 0 to 40000 onto a multiplier of 0.95 to 1.05, applied to the
                        ' resistance before conversion. For example, 24000 gives 0.95 + 24000 ×
                        ' 0.1 / 40000 = 1.01.
                        factor = 0.95 + tempconsts.scalefactor(i) * (1.05 - 0.95) / 40000
                        teccontrol.tempdegc(i) = convertohmtodegc(tecdatablockrx.resistance(i) * factor, tecsensorcalib(i))
                    Next
                Else
                    ' A failed exchange leaves the previous temperatures in place and only raises
                    ' the error count.
                    commerrors += 1
                End If
            Catch ex As Exception
                commerrors += 1
            End Try
        End SyncLock
    End Sub

    Public Function intick() As Boolean
        ' peltier.status is set to 0 only by control, on a second that meets the in-tick
        ' conditions.
        Return peltiercontrol = 1 And peltier.status = 0
    End Function

    Public Function presserposition() As Boolean
        Return tecdatablockrx.presserdown
    End Function

    ''' <summary>
    ''' A setpoint from the active method is kept within the service control limits; the service
    ''' tests clear setpointfromactmethod to set any temperature.
    ''' </summary>
    Public Sub changepeltiersetpoint(ByVal t As Single)
        ' Only method setpoints are clamped. For example, with maxcontroltemp 60 a method setting
        ' of 80 gives 60.
        If teccontrol.setpointfromactmethod Then
            If t > config.service.maxcontroltemp Then t = config.service.maxcontroltemp
            If t < config.service.mincontroltemp Then t = config.service.mincontroltemp
        End If
        ' A new setpoint clears reached, the integral and the tick count, so the status returns to
        ' startingup. Setting the same value again keeps them.
        If t <> teccontrol.setpoint Then
            teccontrol.setpoint = t
            teccontrol.reached = False
            integral = 0
            peltier.status = 1
            peltier.prevcount = 0
        End If
    End Sub

    Public Sub switchpeltier(ByVal switchon As Boolean, ByVal switchfans As Boolean)
        peltiercontrol = If(switchon, 1, 0)
        If switchfans Then tecdatablocktx.fanon = switchon
        Try
            ' Errors from Peltier_Output are ignored. The exchange that follows sends the new
            ' control flag without waiting for the next cycle.
            Peltier_Output(peltiercontrol)
        Catch ex As Exception
        End Try
        collecttempdata(0)
    End Sub

    Public Sub startstoppeltier()
        ' The Peltier runs only when the instrument has one and the temperature mode is not 0. The
        ' method setpoint is applied only for a valid selected method.
        If instrument.usepeltier <> 0 And config.temp.mode <> 0 Then
            switchpeltier(True, True)
            If teccontrol.setpointfromactmethod And methods.selected < methods.items.Count Then changepeltiersetpoint(methods.items(methods.selected).settemp)
        Else
            switchpeltier(False, True)
        End If
    End Sub

    Public Sub Fan(ByVal state As Integer)
        ' The fan flag is sent at once through an immediate exchange.
        tecdatablocktx.fanon = state <> 0
        collecttempdata(0)
    End Sub

    Public Sub FanSetPower(ByVal power As Integer)
        ' control sets fanpower again on every cycle, so this value lasts only until the next
        ' unpaused cycle.
        tecdatablocktx.fanpower = power
        collecttempdata(0)
    End Sub
End Module
