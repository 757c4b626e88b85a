''' <summary>
''' Runs a timed heat-and-cool check of the Peltier stage as a service screen. Load saves the
''' current setpoint, forces it to 70, asks how many hours to hold there, and starts two timers.
''' timerCheckProgress_Tick then steps a state machine held in progress: it times each phase with
''' the shared stopwatch sw and uses intick to judge whether temperature control is inside its tick
''' window. Failures build up as bits in fail, and durations in the min_ and sec_ fields, which the
''' two result panels show at the end. Keyboard keys are routed into the same handlers as the
''' soft-key picture boxes, and the cancel, abort and close paths each put back the saved setpoint.
''' </summary>
Public Class MenuServiceToolsPeltierPerformance

    ''' <summary>
    ''' Header image 480 pixels wide, drawn in place on every header tick and then reassigned to
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)

    ''' <summary>
    ''' Phase limits. The MIN names are minutes and the SEC names are seconds, matching how
    ''' timerCheckProgress_Tick scales sw's milliseconds against them.
    ''' </summary>
    Const PELTIERPERTEST_MINTO70 As Integer = 15
    Const PELTIERPERTEST_MINAT70 As Integer = 12 * 60
    Const PELTIERPERTEST_SEC20AT70 As Integer = 300
    Const PELTIERPERTEST_MINTO20 As Integer = 30
    Const PELTIERPERTEST_SEC20AT20 As Integer = 60

    Const PELTIERPERTEST_PROGRESS_STABAT70 As Integer = 1
    Const PELTIERPERTEST_PROGRESS_PAUSEAT70 As Integer = 2
    Const PELTIERPERTEST_PROGRESS_STAB20AT70 As Integer = 4
    Const PELTIERPERTEST_PROGRESS_STABAT20 As Integer = 8
    Const PELTIERPERTEST_PROGRESS_STAB20AT20 As Integer = 16

    ''' <summary>
    ''' Failure bits, combined with Or into fail so one run can record several. For example, not
    ''' reaching 70 (1) plus not getting back to 20 (8) gives 9, and each set bit adds one line to
    ''' labFaults.
    ''' </summary>
    Const PELTIERPERTEST_FAIL_NOT70 As Integer = 1
    Const PELTIERPERTEST_FAIL_UNSTABAT70 As Integer = 2
    Const PELTIERPERTEST_FAIL_STAB20AT70 As Integer = 4
    Const PELTIERPERTEST_FAIL_STAB20 As Integer = 8
    Const PELTIERPERTEST_FAIL_STAB20AT20 As Integer = 16

    ''' <summary>
    ''' Test states, taken in ascending order: reach 70, hold for the chosen hours, see the presser
    ''' lift and close, recover to 70, cool to 20, repeat the presser cycle, recover at 20, then the
    ''' two result screens.
    ''' </summary>
    Const PROGRESS_START As Integer = 0
    Const PROGRESS_WAITREACHTICK70 As Integer = 1
    Const PROGRESS_PAUSEAT70 As Integer = 2
    Const PROGRESS_STAB20AT70_WAITPRESSERUP As Integer = 3
    Const PROGRESS_STAB20AT70_WAITPRESSERDOWN As Integer = 4
    Const PROGRESS_STAB20AT70_CONTROL As Integer = 5
    Const PROGRESS_STAB20 As Integer = 6
    Const PROGRESS_STAB20AT20_WAITPRESSERUP As Integer = 7
    Const PROGRESS_STAB20AT20_WAITPRESSERDOWN As Integer = 8
    Const PROGRESS_STAB20AT20_CONTROL As Integer = 9
    Const PROGRESS_SHOWRESULTA As Integer = 10
    Const PROGRESS_SHOWRESULTB As Integer = 11
    Const PROGRESS_FINISH As Integer = 12

    ''' <summary>
    ''' Current state, one of the PROGRESS_ values. It is changed by the progress timer and by the D
    ''' key, which moves from the first result screen to the second.
    ''' </summary>
    Private progress As Integer
    ''' <summary>
    ''' Phase timer shared by all states. It is reset and restarted where each timed phase begins,
    ''' so ElapsedMilliseconds counts from that point.
    ''' </summary>
    Private sw As New Stopwatch
    Private ts As String
    Private ypos As Byte
    ''' <summary>
    ''' Bit mask of PELTIERPERTEST_FAIL_ values; zero makes the result read Pass.
    ''' </summary>
    Private fail As Byte
    Private quit As Byte
    Private i As Byte
    Private ok As Byte

    ''' <summary>
    ''' Setpoint in force when the form opened. It is put back by the A key, by the abort branch of
    ''' Load, at the end of a successful 20'C recovery, and in Closing.
    ''' </summary>
    Private backupsetpoint As Single

    ''' <summary>
    ''' Durations in minutes, except sec_stab20at20, which is in seconds; each is shown on the
    ''' second result panel to one decimal place.
    ''' </summary>
    Private min_stab70 As Single
    Private min_stab20 As Single
    Private min_stab20at70 As Single
    Private sec_stab20at20 As Single
    ''' <summary>
    ''' Hold time at 70 in hours, taken from the numeric dialog (default 12). It scales both the
    ''' hold timeout and its progress bar.
    ''' </summary>
    Private hoursat70 As Single

    ''' <summary>
    ''' Highest tec.teccontrol.tempdegc(4) reading seen on any tick, starting from 0; it is shown
    ''' beside the time to reach 70.
    ''' </summary>
    Private peaktemp As Single

    Private starttime As DateTime
    Private timeout As DateTime
    'Preset selection control
    Private presetmenuindex As Integer = 0
    ''' <summary>
    ''' When set, the next KeyUp only clears this flag and fires no soft-key release.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceToolsPeltierPerformance_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics
        globals.layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        Me.BackColor = globals.backgroundcolour


        backupsetpoint = tec.teccontrol.setpoint

        panelResultsA.Location = panelProgress.Location
        panelResultsB.Location = panelProgress.Location

        panelProgress.Visible = True
        panelResultsA.Visible = False
        panelResultsB.Visible = False


        backupsetpoint = tec.teccontrol.setpoint
        ' setpointfromactmethod is cleared before the setpoint is forced to 70, and is set back to
        ' True only in Closing.
        tec.teccontrol.setpointfromactmethod = False
        tec.changepeltiersetpoint(70)

        ' sw starts before the hours dialog opens, so time spent answering it counts toward the 15
        ' minute limit for reaching 70 and toward min_stab70.
        sw.Reset()
        sw.Start()
        starttime = DateTime.Now


        globals.numin.title = "Peltier Performance Test"
        globals.numin.caption = "Hours at 70'C:"
        globals.numin.dform = classnumin.dformats.integer
        globals.numin.minst = classnumin.states.decimalpoint
        globals.numin.maxst = classnumin.states.negativeexp
        globals.numin.value = 12
        globals.numin.showdialog()
        ' quit ends as 0 when hours were entered and 255 when the dialog was left any other way.
        quit = 0
        ' Any dialog result other than entered ends the test: the saved setpoint goes back and
        ' Abort is returned without enabling the progress timer.
        If globals.numin.action = classnumin.actionresults.entered Then
            hoursat70 = globals.numin.value
            'Start the peltier cycling...
            fail = 0
            peaktemp = 0
            progress = PROGRESS_START
            timerCheckProgress.Enabled = True
            timerUpdateHeader.Enabled = True
        Else
            tec.changepeltiersetpoint(backupsetpoint)
            Me.DialogResult = Windows.Forms.DialogResult.Abort
            quit = 255
        End If

        ' Draws the header at once rather than waiting for the first tick; the header timer is
        ' enabled whichever branch ran.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub


    ''' <summary>
    ''' Runs on every close, including after the A key or an abort from Load. Both timers are
    ''' stopped first, then the UI thread waits one second before the saved setpoint is applied.
    ''' </summary>
    Private Sub MenuServiceToolsPeltierPerformance_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        tec.teccontrol.setpointfromactmethod = True
        timerCheckProgress.Enabled = False
        timerUpdateHeader.Enabled = False
        System.Threading.Thread.Sleep(1000)
        tec.changepeltiersetpoint(backupsetpoint)
    End Sub


    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' The shared menu handler still sees every key press, but its menuexit result triggers
        ' nothing here, so leaving the screen goes through the A key.
        globals.menus.Menu_KeyPress(sender, e)
        Select Case globals.menus.action
            Case classmenu.actionresults.menuexit
        End Select

    End Sub

    ''' <summary>
    ''' Maps F1/Escape to A, F2/Up to B, F3/Down to C and F4/Enter to D. A key press only recolours
    ''' the button; the action runs on release, as with the mouse. The left-button event arguments
    ''' at 0,0 exist only to satisfy the mouse handlers' signature.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim fakeargs As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, fakeargs)
            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                picboxSoftB_MouseDown(sender, fakeargs)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                picboxSoftC_MouseDown(sender, fakeargs)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseDown(sender, fakeargs)
        End Select

    End Sub

    ''' <summary>
    ''' Same mapping on release, which runs each soft key's action through its MouseUp handler.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim fakeargs As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    picboxSoftA_MouseUp(sender, fakeargs)
                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                    picboxSoftB_MouseUp(sender, fakeargs)
                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                    picboxSoftC_MouseUp(sender, fakeargs)
                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    picboxSoftD_MouseUp(sender, fakeargs)
            End Select
        Else
            buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' A cancels at any stage. The timers stop so the state machine halts, the saved setpoint goes
    ''' back, and setting DialogResult closes a modally shown form, after which Closing applies the
    ''' setpoint again.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        timerCheckProgress.Enabled = False
        timerUpdateHeader.Enabled = False
        tec.changepeltiersetpoint(backupsetpoint)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' D acts only on the first result screen, moving on to the second; the panels switch on the
    ''' next progress tick.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If progress = PROGRESS_SHOWRESULTA Then
            progress = PROGRESS_SHOWRESULTB
        End If
    End Sub


    'Button A

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        Me.picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Releasing A restores its colour and then runs the cancel action.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        Me.picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, Me.picboxSoftA, globals.stdfont, globals.stdpen, _
               globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    'Button B

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        Me.picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    'Button C

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        Me.picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)

    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        Me.picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub

    ''' <summary>
    ''' The D label is drawn only while the first result screen is up, the only state in which D
    ''' does anything. The Refresh in that result step triggers this paint.
    ''' </summary>
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        If progress = PROGRESS_SHOWRESULTA Then
            globals.drawbutton(globals.lang.keyrefs(22), e.Graphics, Me.picboxSoftD, globals.stdfont, globals.stdpen, _
                globals.stdbrush, globals.enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Draws the title into the shared header bitmap, then assigns it to the picture box again
        ' so the new drawing shows.
        colourandconnect.drawHeader(headerbitmap, Me.labTitle.Text)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
    End Sub


    ''' <summary>
    ''' Draws PictureBoxWait's image onto panelProgress at offset 34,38, with the colour of its
    ''' top-left pixel made transparent by a colour key. It draws through CreateGraphics, so the
    ''' panel keeps no copy; the image is drawn again on every tick of the reach-70 phase.
    ''' </summary>
    Private Sub drawquestionmark()
        Dim wh As New Bitmap(PictureBoxWait.Image)
        Dim tempImageAttr As New System.Drawing.Imaging.ImageAttributes

        tempImageAttr.SetColorKey(wh.GetPixel(0, 0), wh.GetPixel(0, 0))
        Dim B As New Rectangle(34, 38, wh.Width, wh.Height)
        Dim g As Graphics = Me.panelProgress.CreateGraphics
        g.DrawImage(wh, B, 0, 0, wh.Width, wh.Height, GraphicsUnit.Pixel, tempImageAttr)
        g.Dispose()
        tempImageAttr.Dispose()
        wh.Dispose()
    End Sub

    ''' <summary>
    ''' True only when tec.peltiercontrol is 1 and tec.peltier.status is 0, which the state machine
    ''' treats as being in tick. VB's And does not short-circuit, so both values are read.
    ''' </summary>
    Function intick() As Boolean
        intick = False
        If (tec.peltiercontrol = 1) And (tec.peltier.status = 0) Then
            intick = True
        End If
    End Function

    ''' <summary>
    ''' Each tick updates peaktemp, then runs the step for the current progress value. A step that
    ''' changes progress hands over to the next state, which runs on the following tick.
    ''' </summary>
    Private Sub timerCheckProgress_Tick(sender As Object, e As System.EventArgs) Handles timerCheckProgress.Tick
        ' Static locals keep their values between ticks for this form instance. The first flag
        ' records that control left tick after the presser closed, and serves both the 70 and the
        ' 20 recovery. tickinwindow and last10sectick provide the 60 second settle at the first
        ' tick.
        Static tickcheckstab20at70stabindow As Boolean = False
        Static last10sectick As New System.Diagnostics.Stopwatch
        Static tickinwindow As Boolean = False

        ' Tracked on every tick, in every state, including while results are shown.
        If tec.teccontrol.tempdegc(4) > peaktemp Then
            peaktemp = tec.teccontrol.tempdegc(4)
        End If

        If progress = PROGRESS_START Then
            panelProgress.Visible = True
            labProgress.Text = "Waiting to reach tick."
            panelResultsA.Visible = False
            panelResultsB.Visible = False
            progress = PROGRESS_WAITREACHTICK70
        ElseIf progress = PROGRESS_WAITREACHTICK70 Then
            'Drawimg
            'First time round need to display
            drawquestionmark()
            ' Share of the 15 minute limit used so far; for example, 450000 ms gives 450000 /
            ' 900000 * 100 = 50.
            bsprogressbar.value = (sw.ElapsedMilliseconds / (PELTIERPERTEST_MINTO70 * 60 * 1000)) * 100
            ' Entering tick starts last10sectick. Once 60000 ms have passed on a tick that is in
            ' tick, tickinwindow is set, and the next in-tick tick records min_stab70 and starts
            ' the hold. last10sectick keeps running if control drops out of tick meanwhile.
            If intick() Then
                'First time round must be in tick
                'Proceed
                'Wait 60 seconds
                If tickinwindow = True Then
                    ' Minutes from Load to the end of the settle; for example, 540000 ms / 1000 /
                    ' 60 = 9.0.
                    min_stab70 = sw.ElapsedMilliseconds / 1000 / 60
                    sw.Reset()
                    sw.Start()
                    labProgress.Text = "Testing to stay in tick for " + hoursat70.ToString("0") + " hours."
                    bsprogressbar.value = 0
                    progress = PROGRESS_PAUSEAT70
                Else
                    If last10sectick.IsRunning = False Then
                        last10sectick.Reset()
                        last10sectick.Start()
                    Else
                        If last10sectick.ElapsedMilliseconds < 60000 Then
                            labProgress.Text = "Allowing 60 seconds to stabilise at tick."
                        Else
                            tickinwindow = True
                        End If
                    End If
                End If
            Else
                'First time round not in tick
                If sw.ElapsedMilliseconds > 900000 Then
                    'Cooled in 15 minutes fail
                    fail = fail Or PELTIERPERTEST_FAIL_NOT70
                    progress = PROGRESS_SHOWRESULTA
                End If
            End If
        ElseIf progress = PROGRESS_PAUSEAT70 Then

            ' A drop out of tick sets the UNSTABAT70 bit on that tick and skips the timeout and
            ' bar update; the hold then carries on.
            If intick() = False Then
                fail = fail Or PELTIERPERTEST_FAIL_UNSTABAT70
            ElseIf sw.ElapsedMilliseconds > (hoursat70 * 60 * 60 * 1000) Then
                progress = PROGRESS_STAB20AT70_WAITPRESSERUP
                bsprogressbar.Visible = False
                labProgress.Text = "Please apply water at 20'C"
            Else
                ' Six hours into a 12 hour hold: 21,600,000 / 1000 / 60 / 60 = 6, and 6 / 12 * 100
                ' = 50.
                bsprogressbar.value = (sw.ElapsedMilliseconds / 1000 / 60 / 60 / hoursat70) * 100
            End If
        ElseIf progress = PROGRESS_STAB20AT70_WAITPRESSERUP Then
            'Wait for pressureup
            If tec.presserposition() = False Then
                ' Two states require the presser to be seen up (False) and then down (True), so a
                ' presser already down when the hold ends does not start the recovery.
                progress = PROGRESS_STAB20AT70_WAITPRESSERDOWN
            End If
        ElseIf progress = PROGRESS_STAB20AT70_WAITPRESSERDOWN Then
            ' Closing the presser starts the recovery timer and clears the left-tick flag.
            If (tec.presserposition()) Then
                progress = PROGRESS_STAB20AT70_CONTROL
                sw.Reset()
                sw.Start()
                labProgress.Text = "Controlling sample back to 70"
                bsprogressbar.value = 0
                bsprogressbar.Visible = True
                tickcheckstab20at70stabindow = False
            End If
        ElseIf progress = PROGRESS_STAB20AT70_CONTROL Then
            ' Recovery is only timed after control has first been seen out of tick. min_stab20at70
            ' therefore runs from the presser closing to the return into tick.
            If tickcheckstab20at70stabindow = False Then
                If intick() = False Then
                    tickcheckstab20at70stabindow = True
                End If
            Else
                If intick() Then
                    min_stab20at70 = sw.ElapsedMilliseconds / 1000 / 60
                    ' Back in tick at 70: the setpoint drops to 20 and sw times the cooling from
                    ' here.
                    tec.changepeltiersetpoint(20)
                    sw.Reset()
                    sw.Start()
                    labProgress.Text = "Waiting to reach tick at 20'C."
                    progress = PROGRESS_STAB20
                Else
                    ' Past 300 seconds without returning, the STAB20AT70 bit is set on each tick,
                    ' but the state waits for tick. Before that, 150 s gives 150 / 300 * 100 = 50.
                    If (sw.ElapsedMilliseconds / 1000) > PELTIERPERTEST_SEC20AT70 Then
                        fail = fail Or PELTIERPERTEST_FAIL_STAB20AT70
                    Else
                        bsprogressbar.value = (sw.ElapsedMilliseconds / 1000 / PELTIERPERTEST_SEC20AT70) * 100
                    End If
                End If
            End If
        ElseIf progress = PROGRESS_STAB20 Then
            If intick() Then
                ' Minutes taken to reach tick at 20.
                min_stab20 = sw.ElapsedMilliseconds / 1000 / 60
                sw.Reset()
                sw.Start()
                labProgress.Text = "Apply water at 20'C."
                bsprogressbar.Visible = False
                progress = PROGRESS_STAB20AT20_WAITPRESSERUP
            Else
                ' Past 30 minutes the STAB20 bit is set on each tick and the state keeps waiting.
                ' Before that, 15 minutes gives 15 / 30 * 100 = 50.
                If (sw.ElapsedMilliseconds / 1000 / 60) > PELTIERPERTEST_MINTO20 Then
                    fail = fail Or PELTIERPERTEST_FAIL_STAB20
                Else
                    bsprogressbar.value = ((sw.ElapsedMilliseconds / 1000 / 60) / PELTIERPERTEST_MINTO20) * 100
                End If
            End If
        ElseIf progress = PROGRESS_STAB20AT20_WAITPRESSERUP Then
            'Wait for pressureup
            If tec.presserposition() = False Then
                progress = PROGRESS_STAB20AT20_WAITPRESSERDOWN
            End If
        ElseIf progress = PROGRESS_STAB20AT20_WAITPRESSERDOWN Then
            ' Same presser cycle as at 70; the shared static flag is cleared again for this
            ' recovery.
            If (tec.presserposition()) Then
                progress = PROGRESS_STAB20AT20_CONTROL
                sw.Reset()
                sw.Start()
                labProgress.Text = "Controlling sample back to 20"
                bsprogressbar.value = 0
                bsprogressbar.Visible = True
                tickcheckstab20at70stabindow = False
            End If
        ElseIf progress = PROGRESS_STAB20AT20_CONTROL Then
            ' After 60 seconds the phase ends. If control never left tick, sec_stab20at20 is 0 and
            ' no bit is set. If it left and has not returned, the STAB20AT20 bit is set and 99.9
            ' is recorded.
            If (sw.ElapsedMilliseconds / 1000) > PELTIERPERTEST_SEC20AT20 Then
                If tickcheckstab20at70stabindow = False Then
                    'Never went out
                    sec_stab20at20 = 0
                Else
                    'Did go out, tickcheckstab20at70stab is true, so went out...
                    'Go no further
                    fail = fail Or PELTIERPERTEST_FAIL_STAB20AT20
                    sec_stab20at20 = 99.9
                End If
                progress = PROGRESS_SHOWRESULTA
            Else
                ' Seconds over 60, times 100, which matches the 60 second limit; for example, 30 s
                ' gives 50.
                bsprogressbar.value = (sw.ElapsedMilliseconds / 1000 / 60) * 100
            End If
            ' Also runs in the tick where the time limit has just moved progress on. A return to
            ' tick in that same tick replaces 99.9 with the measured seconds, while any fail bit
            ' stays set.
            If tickcheckstab20at70stabindow Then
                'Did go out
                If intick() Then
                    'and back in
                    sec_stab20at20 = sw.ElapsedMilliseconds / 1000
                    ' The setpoint is put back only on this out-and-back path; after a timeout it
                    ' stays at 20 until A or Closing.
                    tec.changepeltiersetpoint(backupsetpoint)
                    'All done
                    labProgress.Text = "Finished."
                    bsprogressbar.Visible = False
                    progress = PROGRESS_SHOWRESULTA
                End If
            Else
                'Keep checking can go out...
                If intick() = False Then
                    tickcheckstab20at70stabindow = True
                End If
            End If
        ElseIf progress = PROGRESS_SHOWRESULTA Then
            ' Runs on every tick while this screen is up. labFaults is rebuilt from empty each
            ' time, so lines do not pile up. VB treats a non-zero And result as True.
            If fail = 0 Then
                labResult.Text = "Pass"
            Else
                labResult.Text = "Fail"
            End If
            labFaults.Text = ""
            If (fail And PELTIERPERTEST_FAIL_NOT70) Then
                labFaults.Text += "Failed to reach 70'C" + Chr(13) + Chr(10)
            End If
            If (fail And PELTIERPERTEST_FAIL_UNSTABAT70) Then
                labFaults.Text += "Failed to stay in tick at 70'C" + Chr(13) + Chr(10)
            End If
            If (fail And PELTIERPERTEST_FAIL_STAB20AT20) Then
                labFaults.Text += "Failed to stabilise sample at 20 to 20'C" + Chr(13) + Chr(10)
            End If
            If (fail And PELTIERPERTEST_FAIL_STAB20AT70) Then
                labFaults.Text += "Failed to stabilise sample at 20 to 70'C" + Chr(13) + Chr(10)
            End If
            If (fail And PELTIERPERTEST_FAIL_STAB20) Then
                labFaults.Text += "Failed to stabilise back to 20'C"
            End If

            panelProgress.Visible = False
            panelResultsA.Visible = True
            panelResultsB.Visible = False
            ' Repaints D so its label appears.
            Me.picboxSoftD.Refresh()
        ElseIf progress = PROGRESS_SHOWRESULTB Then
            ' Copies the Pass/Fail text and formats durations to one decimal. sec_stab20at20 shows
            ' 0.0 when control never left tick at 20 and 99.9 when it did not return in time.
            Me.labResultsB.Text = Me.labResult.Text
            Me.labMinsTo70.Text = min_stab70.ToString("0.0") + " (" + peaktemp.ToString("0.0") + "°C max)"
            Me.labSample20To70.Text = min_stab20at70.ToString("0.0")
            Me.labMinsTo20.Text = min_stab20.ToString("0.0")
            Me.labSample20To20.Text = sec_stab20at20.ToString("0.0")

            panelProgress.Visible = False
            panelResultsA.Visible = False
            panelResultsB.Visible = True
        ElseIf progress = PROGRESS_FINISH Then
            tec.changepeltiersetpoint(backupsetpoint)

        End If

    End Sub
End Class
