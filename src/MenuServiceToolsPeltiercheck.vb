' Runs a timed service test of the Peltier temperature control as a single state machine that
' timerCheckProgress_Tick advances once per tick, using the progress field and the stopwatch sw.
' The test waits for the controller to reach and hold a 20.0 setpoint, then fixes the drive to
' measure temperature noise, reads external ambient, controls to it, and cools 8.0 below it while
' sampling drive voltages. Failures are ORed as bits into fail, and the run ends on one of two
' result panels. Load saves the recordtempdata setting and hands setpoint control to this form,
' and Closing restores that state.
Imports System.ComponentModel

Public Class MenuServiceToolsPeltiercheck
    ''' <summary>
    ''' Off-screen bitmap that drawHeader repaints on every header timer tick; it is then shown in
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)

    ''' <summary>
    ''' Stage numbers for the progress state machine. Each is one more than the one before, and
    ''' timerCheckProgress_Tick matches each one by equality. Stages normally run in this order, but
    ''' a timeout while waiting for the first tick jumps straight to PROGRESS_DONE.
    ''' </summary>
    Const PROGRESS_START As Int32 = 0
    Const PROGRESS_WAITREACHTICK20 As Int32 = PROGRESS_START + 1
    Const PROGRESS_STAYINTICK20 As Int32 = PROGRESS_WAITREACHTICK20 + 1
    Const PROGRESS_CONSTPAUSE As Int32 = PROGRESS_STAYINTICK20 + 1
    Const PROGRESS_CONSTDRIVE As Int32 = PROGRESS_CONSTPAUSE + 1
    Const PROGRESS_MEASEXTAMB As Int32 = PROGRESS_CONSTDRIVE + 1
    Const PROGRESS_CONTROLEXTAMB As Int32 = PROGRESS_MEASEXTAMB + 1
    Const PROGRESS_EXTAMBPAUSE As Int32 = PROGRESS_CONTROLEXTAMB + 1
    Const PROGRESS_COOLING As Int32 = PROGRESS_EXTAMBPAUSE + 1
    Const PROGRESS_DONE As Int32 = PROGRESS_COOLING + 1
    Const PROGRESS_RESULTA As Int32 = PROGRESS_DONE + 1
    Const PROGRESS_RESULTB As Int32 = PROGRESS_RESULTA + 1
    ''' <summary>
    ''' progress is the current stage. fail is a bit set built from the PELTIERTEST_FAIL_ constants,
    ''' so several faults can be reported together.
    ''' </summary>
    Dim progress As Int32
    Dim fail As Int32

    Dim quit As Boolean
    ''' <summary>
    ''' Restarted at every stage change, so ElapsedMilliseconds is usually the time spent in the
    ''' current stage.
    ''' </summary>
    Dim sw As New Stopwatch
    Dim minintamb, maxintamb As Single
    Dim mintcont, maxtcont As Single
    Dim voutmon, vout As Single
    Dim backupsetpoint As Single
    ''' <summary>
    ''' sec_ values are stage durations in seconds, set when the stage reaches its tick. Because
    ''' VB's / is floating division, 83500 ms becomes 83.5.
    ''' </summary>
    Dim peakvout, peakvoutmon, sec_stab20, sec_stabextamb, sec_stab10below As Single
    Dim noise_intamb, noise_tcont As Single
    ''' <summary>
    ''' Running sums of the two drive voltages over sumcount samples taken while cooling. Their
    ''' averages decide the drive-balance check.
    ''' </summary>
    Dim sumvout, sumvoutmon, extamb As Single
    Dim sumcount As Int32
    Dim backuprecordtempdata As Byte
    ''' <summary>
    ''' Time limits below ending in MIN or TOUT are in minutes and are multiplied by 60000; ones
    ''' ending in PAUSE, TEST or SECSTAB are in seconds and are multiplied by 1000.
    ''' </summary>
    Const PELTIERTEST_MINSAT20 As Single = 5.0
    Const PELTIERTEST_MINSTOEXTAMB As Single = 10.0
    Const PELTIERTEST_STAB20TOUT   As Single =  5.0
    Const PELTIERTEST_CONSTPAUSE   As Single = 20.0
    Const PELTIERTEST_CONSTTEST    As Single = 60.0
    Const PELTIERTEST_DEGCBELOW    As Single =  8.0
    Const PELTIERTEST_SECSTABEXTAMB As Single = 30.0
    Const PELTIERTEST_TCONTSTAB As Single = 0.05
    Const PELTIERTEST_INTAMBSTAB As Single = 0.04
    Const PELTIERTEST_DRIVEBAL As Single = 0.5
    Const PELTIERTEST_MINSBELOWPASS As Single = 15.0
    Const PELTIERTEST_MINSBELOW As Single = 15.0
    Const PELTIERTEST_PROG_TCONT As Int32 = 1 << 0
    Const PELTIERTEST_PROG_INTAMB As Int32 = 1 << 1
    Const PELTIERTEST_PROG_DRIVEBAL As Int32 = 1 << 2
    Const PELTIERTEST_PROG_STABAT20 As Int32 = 1 << 3
    Const PELTIERTEST_PROG_STABATEXTAMB As Int32 = 1 << 4
    Const PELTIERTEST_PROG_SEC10BELOW As Int32 = 1 << 5
    Const PELTIERTEST_PROG_SEC10BELOWPASS As Int32 = 1 << 6
    ''' <summary>
    ''' Failure bits combined into fail. updateResultsA turns each set bit into a line of fault
    ''' text.
    ''' </summary>
    Const PELTIERTEST_FAIL_TICK20FAIL As Int32 = 1 << 0
    Const PELTIERTEST_FAIL_TICK20FAILLIMITED As Int32 = 1 << 1
    Const PELTIERTEST_FAIL_HOLDTICK20 As Int32 = 1 << 2
    Const PELTIERTEST_FAIL_TCONTUNSTAB As Int32 = 1 << 3
    Const PELTIERTEST_FAIL_INTAMBUNSTSTAB As Int32 = 1 << 4
    Const PELTIERTEST_FAIL_DRIVEUNBALANCED As Int32 = 1 << 5
    Const PELTIERTEST_FAIL_NEVERLIMITED As Int32 = 1 << 6
    Const PELTIERTEST_FAIL_STABATMINUS10 As Int32 = 1 << 7
    Const PELTIERTEST_FAIL_STABATEXTAMB As Int32 = 1 << 8

    Public buttonheld As Boolean

    ''' <summary>
    ''' Puts back the recording setting saved in Load, returns setpoint control to its normal
    ''' method, and releases the fixed drive, so closing mid-test does not leave the controller in
    ''' test mode.
    ''' </summary>
    Private Sub MenuServiceToolsPeltiercheck_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        config.service.recordtempdata = backuprecordtempdata
        teccontrol.setpointfromactmethod = True
        teccontrol.teccontrolfix = False
        timerCheckProgress.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub MenuServiceToolsPeltiercheck_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        ' progress is reset only when the test is not already running.
        If Not timerCheckProgress.Enabled Then progress = PROGRESS_START
        timerCheckProgress.Enabled = True
        timerUpdateHeader.Enabled = True
    End Sub


    ''' <summary>
    ''' The original recordtempdata value must be saved before it is forced to 1, or Closing would
    ''' restore the forced value. Clearing setpointfromactmethod lets changepeltiersetpoint calls in
    ''' this form drive the setpoint. The check timer is left off here and is started by GotFocus.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim g As Graphics
       
        g = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = globals.backgroundcolour

        backuprecordtempdata = config.service.recordtempdata
        config.service.recordtempdata = 1
        teccontrol.setpointfromactmethod = False

        sumcount = 0
        fail = 0

        progress = PROGRESS_START
        panelResultsA.Visible = False
        panelResultsB.Visible = False
        ' Both result panels sit exactly over the progress panel, so only one of the three is
        ' shown at a time.
        panelResultsA.Location = panelProgress.Location
        panelResultsB.Location = panelProgress.Location
        setuptext(True)
       
        ' Called once directly so the header is drawn before the first timer tick.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    Sub setuptext(Optional ByVal init As Boolean = False)
        
        labTitle.Font = stdfont
        labTitle.Text = menus.title
       
    End Sub
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
    End Sub

    ''' <summary>
    ''' Maps function and navigation keys onto the four soft buttons, so the keyboard gives the same
    ''' pressed look as the mouse.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim ee As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, ee)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, ee)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, ee)
            Case Keys.F4, Keys.Return
                picboxSoftD_MouseDown(sender, ee)
        End Select
    End Sub

    ''' <summary>
    ''' A key release fires the soft button's MouseUp and its click action. If buttonheld is set,
    ''' this one release is swallowed and the flag is cleared instead.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim ee As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        If Not buttonheld Then
            Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseUp(sender, ee)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseUp(sender, ee)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseUp(sender, ee)
            Case Keys.F4, Keys.Return
                picboxSoftD_MouseUp(sender, ee)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Stops both timers before closing, so no stage logic runs on a closing form. It also turns
    ''' back on the measurement display's one-second background timer.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        timerCheckProgress.Enabled = False
        timerUpdateHeader.Enabled = False
        frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled = True
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Only acts while the fail summary is shown. The next check tick, in the PROGRESS_RESULTB
    ''' branch, then draws the detailed results.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If progress = PROGRESS_RESULTA Then
            progress = PROGRESS_RESULTB
        End If

    End Sub


#Region "Boiler plate code for each button; down, up and paint"

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN

    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN

    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The D label is drawn only during PROGRESS_RESULTA. For this reason, the tick handler calls
    ''' picboxSoftD.Refresh whenever it enters or leaves that stage.
    ''' </summary>
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        If progress = PROGRESS_RESULTA Then
            drawbutton(globals.lang.keyrefs(22), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub
#End Region

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        'update Header info, time and state of charge
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)

    End Sub

    ''' <summary>
    ''' Draws the wait image at (17, 35) with its top-left pixel colour made transparent through a
    ''' colour key. A copy of the image is drawn and then disposed along with the attributes.
    ''' </summary>
    Private Sub Panel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panelProgress.Paint
        Dim bitm As Bitmap
        Dim imageAttr As Imaging.ImageAttributes
        Dim rectBitt As Rectangle

        bitm = New Bitmap(PictureBoxWait.Image)
        imageAttr = New Imaging.ImageAttributes()
        imageAttr.SetColorKey(bitm.GetPixel(0, 0), bitm.GetPixel(0, 0))

        rectBitt = New Rectangle(17, 35, bitm.Width, bitm.Height)
        e.Graphics.DrawImage(bitm, rectBitt, 0, 0, bitm.Width, bitm.Height, GraphicsUnit.Pixel, imageAttr)
        imageAttr.Dispose()
        bitm.Dispose()

    End Sub
    ''' <summary>
    ''' Each tick handles only the current stage. A stage moves on by restarting sw, setting the
    ''' next progress value and updating labProgress. Progress bar values are elapsed time over the
    ''' stage limit times 100. For example, 150000 ms into a five-minute wait gives 150000 / 300000
    ''' * 100 = 50.
    ''' </summary>
    Private Sub timerCheckProgress_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCheckProgress.Tick
        If progress = PROGRESS_START Then
            progress = PROGRESS_WAITREACHTICK20
            sw.Reset()
            sw.Start()

            bsprogressbar.minimum = 0
            bsprogressbar.maximum = 100
            bsprogressbar.value = 0

            ' The setpoint in force before the test is saved here and put back in PROGRESS_DONE.
            backupsetpoint = teccontrol.setpoint

            labProgress.Text = "Waiting to reach tick."
            ' Passes 20.0, the value of PELTIERTEST_CONSTPAUSE, as the first target setpoint.
            Call changepeltiersetpoint(PELTIERTEST_CONSTPAUSE)
            panelProgress.Visible = True

        ElseIf progress = PROGRESS_WAITREACHTICK20 Then
            bsprogressbar.value = (sw.ElapsedMilliseconds / (5.0F * 60000.0F)) * 100

            If intick() Then
                sec_stab20 = sw.ElapsedMilliseconds / 1000
                sw.Reset()
                sw.Start()
                labProgress.Text = "Testing to stay in tick for " & PELTIERTEST_STAB20TOUT.ToString("0") & " mins."
                bsprogressbar.value = 0
                progress = PROGRESS_STAYINTICK20
            ElseIf sw.ElapsedMilliseconds > (PELTIERTEST_MINSAT20 * 60000) Then
                fail = PELTIERTEST_FAIL_TICK20FAIL
                progress = PROGRESS_DONE
            End If
        ElseIf progress = PROGRESS_STAYINTICK20 Then
            bsprogressbar.value = (sw.ElapsedMilliseconds / (5.0F * 60000)) * 100
            ' On any tick out of tick, the hold fault is ORed in and the stage carries on. It
            ' advances only on a tick that is in tick after the five-minute hold.
            If Not intick() Then
                fail = fail Or PELTIERTEST_FAIL_HOLDTICK20
            ElseIf sw.ElapsedMilliseconds > (PELTIERTEST_STAB20TOUT * 60000) Then
                ' Fixing the drive holds the Peltier output constant for the pause and noise
                ' stages. It stays fixed until PROGRESS_MEASEXTAMB releases it.
                teccontrol.teccontrolfix = True
                sw.Reset()
                sw.Start()
                progress = PROGRESS_CONSTPAUSE
                labProgress.Text = "Constant drive, waiting " & PELTIERTEST_CONSTPAUSE.ToString("0") & " seconds."
            End If
        ElseIf progress = PROGRESS_CONSTPAUSE Then
            bsprogressbar.value = (sw.ElapsedMilliseconds / (PELTIERTEST_CONSTPAUSE * 1000)) * 100
            If sw.ElapsedMilliseconds > (PELTIERTEST_CONSTPAUSE * 1000) Then
                ' Min and max are seeded from the current readings of channels 5 and 2, so the
                ' spread measured in the next stage starts at zero.
                mintcont = teccontrol.tempdegc(5)
                maxtcont = teccontrol.tempdegc(5)
                minintamb = teccontrol.tempdegc(2)
                maxintamb = teccontrol.tempdegc(2)
                sw.Reset()
                sw.Start()
                progress = PROGRESS_CONSTDRIVE
                labProgress.Text = "Constant drive, testing " & PELTIERTEST_CONSTTEST.ToString("0") & " seconds."
            End If
        ElseIf progress = PROGRESS_CONSTDRIVE Then
            bsprogressbar.value = (sw.ElapsedMilliseconds / (PELTIERTEST_CONSTTEST * 1000)) * 100
            If teccontrol.tempdegc(5) < mintcont Then mintcont = teccontrol.tempdegc(5)
            If teccontrol.tempdegc(5) > maxtcont Then maxtcont = teccontrol.tempdegc(5)
            If teccontrol.tempdegc(2) < minintamb Then minintamb = teccontrol.tempdegc(2)
            If teccontrol.tempdegc(2) > maxintamb Then maxintamb = teccontrol.tempdegc(2)
            If sw.ElapsedMilliseconds > (PELTIERTEST_CONSTTEST * 1000) Then
                ' Noise is the peak-to-peak spread over the 60-second window. For example, channel
                ' 5 ranging from 19.98 to 20.04 gives 0.06, which is above 0.05, so TCONTUNSTAB is
                ' set.
                noise_intamb = maxintamb - minintamb
                noise_tcont = maxtcont - mintcont
                If noise_intamb > PELTIERTEST_INTAMBSTAB Then
                    fail = fail Or PELTIERTEST_FAIL_INTAMBUNSTSTAB
                End If
                If noise_tcont> PELTIERTEST_TCONTSTAB Then
                    fail = fail Or PELTIERTEST_FAIL_TCONTUNSTAB
                End If
                sw.Reset()
                sw.Start()
                progress = PROGRESS_MEASEXTAMB
                labProgress.Text = "Measuring external ambient - " & PELTIERTEST_SECSTABEXTAMB.ToString("0") & " seconds."
            End If
        ElseIf progress = PROGRESS_MEASEXTAMB Then
            bsprogressbar.value = (sw.ElapsedMilliseconds / (PELTIERTEST_SECSTABEXTAMB * 1000)) * 100
            If sw.ElapsedMilliseconds > (PELTIERTEST_SECSTABEXTAMB * 1000) Then
                ' External ambient is read from channel 1 after 30 seconds. The fan is then
                ' switched on at full power, and the fixed drive is released so the controller can
                ' follow the new setpoint.
                extamb = teccontrol.tempdegc(1)
                Fan(1)
                FanSetPower(100)
                sw.Reset()
                sw.Start()
                progress = PROGRESS_CONTROLEXTAMB
                labProgress.Text = "Controlling to external ambient - " & extamb.ToString("0.0")
                teccontrol.teccontrolfix = False
                changepeltiersetpoint(extamb)
            End If
        ElseIf progress = PROGRESS_CONTROLEXTAMB Then
            bsprogressbar.value = (sw.ElapsedMilliseconds / (10.0F * 60000.0F)) * 100
            ' The 10-second minimum keeps a tick that was already showing at the moment of the
            ' setpoint change from being taken as success. VB's And is not short-circuit, so
            ' intick() is called on every tick of this stage.
            If sw.ElapsedMilliseconds > 10000 And intick() Then
                sec_stabextamb = sw.ElapsedMilliseconds / 1000
                sw.Reset()
                sw.Start()
                progress = PROGRESS_EXTAMBPAUSE
                labProgress.Text = "Pausing at Ext Amb"
            ElseIf sw.ElapsedMilliseconds > (10.0F * 60000.0F) Then
                fail = fail Or PELTIERTEST_FAIL_STABATEXTAMB
                progress = PROGRESS_EXTAMBPAUSE
            End If

        ElseIf progress = PROGRESS_EXTAMBPAUSE Then
            bsprogressbar.value = (sw.ElapsedMilliseconds / (1.0 * 60000.0)) * 100
            If sw.ElapsedMilliseconds > 60000 Then
                ' Sets the cooling target 8.0 below the measured ambient. For example, an ambient
                ' of 24.0 gives 16.0.
                Call changepeltiersetpoint(extamb - PELTIERTEST_DEGCBELOW)
                sw.Reset()
                sw.Start()
                progress = PROGRESS_COOLING
                labProgress.Text = "Cooling - Waiting to reach tick."
            End If

        ElseIf progress = PROGRESS_COOLING Then
            bsprogressbar.value = (sw.ElapsedMilliseconds / 900000.0F) * 100
            ' After 15 minutes (900000 ms) the cooling fault is ORed in on every tick. The stage
            ' ends only after 17 minutes (1020000 ms), leaving a two-minute margin.
            If sw.ElapsedMilliseconds > 900000.0F Then
                fail = fail Or PELTIERTEST_FAIL_STABATMINUS10
                If sw.ElapsedMilliseconds > 1020000.0F Then
                    progress = PROGRESS_DONE
                End If

            Else
                ' While cooling and not yet in tick, each tick after the first 10 seconds adds one
                ' voltage sample. So sumcount stays 0 only if tick was reached before any sample
                ' was taken, and that case sets NEVERLIMITED.
                If sw.ElapsedMilliseconds > 10000 Then
                    If intick() Then
                        sec_stab10below = sw.ElapsedMilliseconds / 1000
                        progress = PROGRESS_DONE

                        If sumcount > 0 Then
                            ' Compares the average of the two drive voltages. For example,
                            ' averages of 6.2 and 5.9 differ by 0.3, which is within 0.5 and
                            ' passes.
                            If Math.Abs(sumvout / sumcount - sumvoutmon / sumcount) > PELTIERTEST_DRIVEBAL Then
                                fail = fail Or PELTIERTEST_FAIL_DRIVEUNBALANCED
                            End If
                        Else
                            fail = fail Or PELTIERTEST_FAIL_NEVERLIMITED
                        End If
                    Else
                        ' The peaks are compared with the values read on the previous tick. On the
                        ' first sample, with sumcount 0, both peaks are seeded from those values.
                        If vout < peakvout Or sumcount = 0 Then peakvout = vout
                        If vout < peakvoutmon Or sumcount = 0 Then peakvoutmon = voutmon
                        vout = tecdatablockrx.volt(0)
                        voutmon = tecdatablockrx.volt(1)
                        sumvout += vout
                        sumvoutmon += voutmon
                        sumcount += 1
                    End If
                End If
            End If

        ElseIf progress = PROGRESS_DONE Then
            ' The saved setpoint is restored on every path, whether the run passed or failed.
            ' labFaults is cleared before updateResultsA appends to it.
            Call changepeltiersetpoint(backupsetpoint)
            labFaults.Text = ""
            panelProgress.Visible = False
            If fail > 0 Then
                labResult.Text = "Fail"
                updateResultsA()
                progress = PROGRESS_RESULTA
                picboxSoftD.Refresh()
                panelResultsA.Visible = True
                panelResultsB.Visible = False
            Else

                ' A clean run skips the fail summary. The next tick shows panel B directly.
                progress = PROGRESS_RESULTB

            End If

        ElseIf progress = PROGRESS_RESULTB Then
            ' Redrawn on every tick while in this stage, since progress is never changed from
            ' here.
            updateResultsB()
            picboxSoftD.Refresh()
            panelResultsA.Visible = False
            panelResultsB.Visible = True


        End If

    End Sub

    ''' <summary>
    ''' Appends one message for each set fail bit. The If works on the integer result of the bitwise
    ''' And, so any nonzero bit counts as true.
    ''' </summary>
    Private Sub updateResultsA()

        If (fail And PELTIERTEST_FAIL_TICK20FAIL) Then
            labFaults.Text += "Failed to reach 20"
        End If
        If (fail And PELTIERTEST_FAIL_TICK20FAILLIMITED) Then
            labFaults.Text += "Failed to reach 20, drive limited"
        End If
        If (fail And PELTIERTEST_FAIL_HOLDTICK20) Then
            labFaults.Text += "Failed to hold tick at 20"
        End If
        If (fail And PELTIERTEST_FAIL_INTAMBUNSTSTAB) Then
            labFaults.Text += "Noise on SPARE1"
        End If
        If (fail And PELTIERTEST_FAIL_TCONTUNSTAB) Then
            labFaults.Text += "TCONT unstabile"
        End If
        If (fail And PELTIERTEST_FAIL_STABATEXTAMB) Then
            labFaults.Text += "Failed to reach ext amb"
        End If
        If (fail And PELTIERTEST_FAIL_STABATMINUS10) Then
            labFaults.Text += "Failed to reach 10 below ext amb"
        End If
        If (fail And PELTIERTEST_FAIL_DRIVEUNBALANCED) Then
            labFaults.Text += "Drive voltage not balanced"
        End If
        If (fail And PELTIERTEST_FAIL_NEVERLIMITED) Then
            labFaults.Text += "Peltiers were never limited"
        End If

    End Sub
    ''' <summary>
    ''' Shows the overall verdict with the measured noise spreads, the drive voltage difference, the
    ''' two average voltages in brackets, and the seconds taken to reach tick while cooling.
    ''' </summary>
    Private Sub updateResultsB()

        If fail = 0 Then
            labResultsB.Text = "Pass"
        Else
            labResultsB.Text = "Fail"
        End If

        labNoiseSPARE1.Text = noise_intamb.ToString("0.000")
        labNoisetcont.Text = (noise_tcont).ToString("0.000")
        labDriveDiff.Text = (Math.Abs(sumvout / sumcount - sumvoutmon / sumcount)).ToString("0.000") _
            & "  -  (" & (Math.Abs(sumvout / sumcount)).ToString("0.00") _
            & "," & (Math.Abs(sumvoutmon / sumcount)).ToString("0.00") & ")"

        labSec10below.Text = sec_stab10below.ToString()
    End Sub

End Class
