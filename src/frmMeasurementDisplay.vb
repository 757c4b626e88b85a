Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Home measurement screen of the instrument. Four soft keys (A to D) can be driven by mouse or
''' keyboard, and timerKeydown tells a short press from a long hold. A half-second timer polls the
''' comm ports and the RFID reader and redraws the reading. A one-second timer rebuilds the header.
''' serialinterface runs remote commands while the sensor thread (pol) is paused. formLeaving and
''' formReturning bracket every modal dialog, pausing and resuming pol, the background collector and
''' the timers, so nothing redraws or measures behind a dialog.
''' </summary>
Public Class frmMeasurementDisplay
    Private blackpen As Pen = New Pen(Color.Black, 0)
    Private cyanpen As Pen = New Pen(Color.Cyan, 0)
    Private gpicsplot As Graphics
    ''' <summary>
    ''' Names the key whose press started timerKeydown: "A" to "D" for the soft keys or "LEFT" for
    ''' the arrow key. timerKeydown_Tick reads it to pick the long-hold action, so it must be set
    ''' before the timer is enabled.
    ''' </summary>
    Friend softKeyDown As String
    Dim headerupdatesw As New Stopwatch
    ''' <summary>
    ''' The upper bound is 4, so the array has five slots, but only indexes 0 to 3 are used, one
    ''' caption per key A to D. UpdateSoftkeys fills them. An empty caption hides the key's action:
    ''' A's click tests softKeys(0), and B and C test the tag copies below.
    ''' </summary>
    Private softKeys(4) As String
    ''' <summary>
    ''' Copy of a key's caption taken in that key's Paint handler. The B and C click handlers test
    ''' these, so a key acts only once its current caption has actually been painted.
    ''' </summary>
    Private picboxSoftA_Tag As String = ""
    Private picboxSoftB_Tag As String = ""
    Private picboxSoftC_Tag As String = ""
    Private picboxSoftD_Tag As String = ""
    ''' <summary>
    ''' Screen last drawn into the measurement area. Zero means unknown and forces a full redraw.
    ''' drawMeasDisp sets ONDISPLAY_RESULT after drawing a result, and skips redrawing the auto-zero
    ''' wait screen only while this equals ONDISPLAY_STABILISING.
    ''' </summary>
    Private ondisplay As Integer

    Private Const ONDISPLAY_LOWERPRESSER As Integer = 1
    Private Const ONDISPLAY_STABILISING As Integer = 2
    Private Const ONDISPLAY_RESULT As Integer = 3

    ''' <summary>
    ''' Time of the last keyboard press. formReturning also refreshes it. The auto-logout check in
    ''' TimeHalfSecond_Tick logs the user out only when this, lastpressermove and the login time are
    ''' all older than users.keeploggedin seconds.
    ''' </summary>
    Private lastkeypressdate As DateTime
    Private lastpressermove As DateTime
    ''' <summary>
    ''' Off-screen header image, 480 wide and headerheight tall. redrawheader paints into it, and
    ''' the same bitmap is assigned to picboxHeaderInfo.Image so the picture box shows the latest
    ''' header.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Restarted on Load and in formReturning. KeyDown swallows an F1 or Z press that comes less
    ''' than 1000 ms later, so a key still held as a dialog closes does not at once fire the zero
    ''' action.
    ''' </summary>
    Private swSinceReturned As New Stopwatch
    ''' <summary>
    ''' Set when a key-down for A was swallowed. The matching key-up then skips picboxSoftA_MouseUp,
    ''' so a click cannot fire without its own key-down.
    ''' </summary>
    Private keyuplockout As Boolean = False
    ''' <summary>
    ''' formAway and formHome are always set as opposites by formLeaving and formReturning.
    ''' TimeHalfSecond_Tick re-arms itself only while formHome is True.
    ''' </summary>
    Public formAway As Boolean = False
    Public formHome As Boolean = True

    ''' <summary>
    ''' Maps physical keys onto the soft-key mouse handlers. F1/Z is A, F2/Enter is B, F3 is C,
    ''' F4/Escape is D, and Left arrow starts the logout hold. While timerKeydown runs, every
    ''' key-down is ignored, so keyboard auto-repeat during a hold does not restart the hold or
    ''' re-press the key.
    ''' </summary>
    Private Sub frmMeasurementDisplay_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        lastkeypressdate = Now
        If Not timerKeydown.Enabled Then
            If e.KeyCode = Keys.F1 Or e.KeyCode = Keys.Z Then
                ' Each swallowed press restarts the stopwatch. Auto-repeat arriving faster than
                ' once a second therefore keeps A locked until the key is released and pressed
                ' again after a second of quiet.
                If swSinceReturned.ElapsedMilliseconds < 1000 Then
                    swSinceReturned.Reset()
                    swSinceReturned.Start()
                    keyuplockout = True
                Else
                    ' The mouse handlers ignore their sender and event arguments, so Nothing is
                    ' passed for both.
                    picboxSoftA_MouseDown(Nothing, Nothing)
                    keyuplockout = False
                End If
            ElseIf e.KeyCode = Keys.F2 Or e.KeyCode = Keys.Enter Then
                picboxSoftB_MouseDown(Nothing, Nothing)
            ElseIf e.KeyCode = Keys.F3 Then
                picboxSoftC_MouseDown(Nothing, Nothing)
            ElseIf e.KeyCode = Keys.F4 Or e.KeyCode = Keys.Escape Then
                picboxSoftD_MouseDown(Nothing, Nothing)
            ElseIf e.KeyCode = Keys.Left And instrument.cfrenabled <> 0 Then
                softKeyDown = "LEFT"
                timerKeydown.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The half-second timer is stopped while the key-up is handled. Click actions open modal
    ''' dialogs that pump messages, and the timer would otherwise redraw or run serial commands in
    ''' the middle of them. It is re-enabled unconditionally at the end.
    ''' </summary>
    Private Sub frmMeasurementDisplay_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyUp
        backgroundtasksenabled(False)
        If e.KeyCode = Keys.F1 Or e.KeyCode = Keys.Z Then
            ' A key-down that was swallowed by the one-second lockout must not produce a click on
            ' release.
            If Not keyuplockout Then picboxSoftA_MouseUp(Nothing, Nothing)
        ElseIf e.KeyCode = Keys.F2 Or e.KeyCode = Keys.Enter Then
            picboxSoftB_MouseUp(Nothing, Nothing)
        ElseIf e.KeyCode = Keys.F3 Then
            picboxSoftC_MouseUp(Nothing, Nothing)
        ElseIf e.KeyCode = Keys.F4 Or e.KeyCode = Keys.Escape Then
            picboxSoftD_MouseUp(Nothing, Nothing)
        ElseIf e.KeyCode = Keys.Left And instrument.cfrenabled <> 0 Then
            ' Releasing Left before timerKeydown fires stops the timer, which cancels the logout.
            softKeyDown = "LEFT"
            timerKeydown.Enabled = False
        ElseIf e.KeyCode = Keys.D1 Or e.KeyCode = Keys.NumPad1 Then
            ' Key 1 clears the sensor buffer timers and redraws the screen, header included.
            pol.clearbuffertimers()
            drawMeasDisp(Me.CreateGraphics, True)
        ElseIf config.service.emulatedpol <> 0 AndAlso (e.KeyCode = Keys.D9 Or e.KeyCode = Keys.NumPad9) Then
            pol.phaseavg = Rnd() * 60
            pol.clearbuffertimers()
            drawMeasDisp(Me.CreateGraphics, True)
        End If
        backgroundtasksenabled(True)
    End Sub

    ''' <summary>
    ''' Startup order matters. The layout and colours come first, then login and result state are
    ''' reset. The header is built at once, then the timers start and methods, scales and serial
    ''' ports are initialised. The sensor thread starts last, so it never runs against
    ''' half-initialised state.
    ''' </summary>
    Private Sub frmMeasurementDisplay_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics
        ' A temporary Graphics is used only for measuring during layout and is disposed right
        ' after.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        setsoftkeybackcolour()
        g.Dispose()
        globalheadercolour = COLOUR_HEADER_SUCCESS
        Me.BackColor = backgroundcolour
        formHome = True
        users.loggedin = 0
        users.timeloggedin = DateTime.MinValue
        ondisplay = 0
        ' Placeholder shown for the last zero time until a zero is actually done.
        calib.current.lastzerodate = "--/--/-- --:--"
        updatereadresponse()
        ' Runs the one-second tick once by hand, so the header is drawn before the timer's first
        ' tick.
        timerBackgroundTasksOneSecond_Tick(sender, e)
        picboxHeaderInfo.Image = headerbitmap
        rfidpurge()
        timerBackgroundTasksOneSecond.Enabled = True
        TimerHalfSecond.Enabled = True
        ' Until autozero becomes AUTOZERODONE, drawMeasDisp shows the wait screen and
        ' UpdateSoftkeys leaves keys A and B blank.
        autozero = AUTOZERODETECT
        result.saved = 0
        statresults.count = 0
        picboxSoftA_Tag = ""
        picboxSoftB_Tag = ""
        picboxSoftC_Tag = ""
        picboxSoftD_Tag = ""
        methods.initselectedmethod()
        scales.initialisescale()
        setSerialPorts()
        UpdateSoftkeys()
        ' Header visibility follows config.disp.header. picboxSoftD_Click repeats this after the
        ' menu, where the setting can change.
        If config.disp.header <> 0 Then
            picboxHeaderInfo.Visible = True
        Else
            picboxHeaderInfo.Visible = False
        End If
        keyuplockout = False
        ' Starts the one-second F1/Z lockout from the moment the form loads.
        swSinceReturned.Reset()
        swSinceReturned.Start()
        rfmcollectdata.pause = False
        ' Starts the sensor thread only after all shared state above is ready.
        pol.start()
    End Sub

    ''' <summary>
    ''' Zero action for key A. The static busy flag stops re-entry while the zero is in progress,
    ''' since the Refresh calls, the sleeps and the popup can deliver another click. It runs only
    ''' after auto-zero has completed and while key A shows a caption.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As EventArgs)
        Static busy As Boolean = False
        If Not busy Then
            busy = True
            If autozero = AUTOZERODONE And softKeys(0) <> "" Then
                Dim bm() As Bitmap
                Dim g As Graphics = Me.CreateGraphics
                ' The sensor thread must be idle before zeroing, so the form asks it to pause. The
                ' loop polls every 50 ms and returns only once the thread reports paused. The UI
                ' thread is blocked meanwhile.
                pol.pause = True
                Do While pol.status <> classPol.statuses.paused
                    Thread.Sleep(50)
                Loop
                ' Shows the pressed colour for the whole zero, since the mouse-up colour change
                ' has already happened by the time the click runs.
                If config.disp.reading = 1 Then
                    picboxSoftA.BackColor = coloursaverage(COLOUR_BUTTON_PURPLE, COLOUR_PALETTE_FLINTGREY_DOWN)
                Else
                    picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
                End If
                picboxSoftA.Refresh()
                ' Blue digits are used when stabstatus equals stabstatusvalue(0) or
                ' stabstatusvalue(2). Any other status uses the mid-tone digit set. This matches
                ' the digit choice made for the normal display.
                If result.stabstatus = stabstatusvalue(0) Or result.stabstatus = stabstatusvalue(2) Then
                    bm = bm7seglargeblueonwhite
                Else
                    bm = bm7seglargemidonwhite
                End If
                ' Blanks the band that the measurement bitmaps are drawn into at headerheight+4,
                ' then shows six dashes there as a placeholder while zeroing.
                g.FillRectangle(stdbrush, 0, headerheight + 4, 480, 112)
                draw7seg(g, "------", Me.Width / 2, 53, bm)
                zeropol()
                result.reading = 0
                ' The reading's number format comes from the dform of the scale named by the
                ' selected method, as converted by calcdform.
                result.numformat = calcdform(scales.items(scales.findindex(methods.items(methods.selected).scale, True)).dform)
                ondisplay = 0
                ' The saved value moves through 3 and then 4, with a redraw at each stage.
                ' UpdateSoftkeys keeps caption A in stability modes other than 0 only for saved 2
                ' or 3, so after 4 the key may go blank.
                result.saved = 3
                drawMeasDisp(g, True)
                calcpol(True, True)
                result.saved = 4
                drawMeasDisp(g, True)
                UpdateSoftkeys()
                ' Resumes the sensor thread and waits, polling every 50 ms, until it reports
                ' running again, before any popup is shown.
                pol.pause = False
                Do While pol.status <> classPol.statuses.running
                    Thread.Sleep(50)
                Loop
                Dim msg As String = ""
                ' If calibration is overdue, the days since the last span are put into the
                ' localised message. For example, 40 whole days replace {0} with "40".
                If config.calib.overdue(calib.current.lastspanday) Then
                    Dim sb As StringBuilder
                    Dim ts As TimeSpan = Now.Subtract(calib.current.lastspanday)
                    msg = lang.dialogsnext(211, 2)
                    sb = New StringBuilder()
                    sb.AppendFormat(msg, ts.Days.ToString("0"))
                    msgpopup.showdialog(lang.dialogs(9), sb.ToString(), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False)
                End If
                ' Restores the normal key colour after the zero.
                picboxSoftA.BackColor = COLOUR_BUTTON_PURPLE
                picboxSoftA.Refresh()
            End If
            busy = False
        End If
    End Sub

    ''' <summary>
    ''' Long hold on A asks whether to switch the instrument off. Only the button that returns 4
    ''' powers off: it stops the one-second timer, logs the event, switches off the sensor and, if
    ''' fitted, the Peltier, then closes this modal form with DialogResult.OK. Any other answer
    ''' returns to the screen through formReturning.
    ''' </summary>
    Private Sub picboxSoftA_LongClick(ByVal sender As Object, ByVal e As EventArgs)
        formLeaving()
        globalheadercolour = COLOUR_HEADER_DANGER
        If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(31, 1), lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 4, True, False, False, False, False) = 4 Then
            timerBackgroundTasksOneSecond.Enabled = False
            syslog.add(classsyslog.types.poweroff, "Instrument switched OFF.")
            switchpoloff()
            If instrument.usepeltier <> 0 Then tec.switchpeltier(False, True)
            Declare_RFM340_DLL.Power_LED(2)
            DialogResult = DialogResult.OK
        Else
            formReturning()
        End If
    End Sub

    ''' <summary>
    ''' Key B saves or prints the current result. The static busy flag blocks a second click while
    ''' dialogs are open, and nothing happens while B's painted caption is empty.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As EventArgs)
        Static busy As Boolean = False
        If Not busy Then
            busy = True
            If picboxSoftB_Tag <> "" Then
                ' formLeaving pauses measuring and the timers for the duration of the save, and
                ' formReturning resumes them.
                formLeaving()
                globalheadercolour = COLOUR_BUTTON_BLUE
                saveorprintresult()
                formReturning()
            End If
            busy = False
        End If
    End Sub

    Private Sub picboxSoftB_LongClick(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Key C selects or edits the method or mode, and asks for a login when needed. The area label
    ''' is picked by indexing the two-entry modetext with methods.usemethods, so only 0 or 1 gives a
    ''' label.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim modetext() As String
        Dim area As String
        Dim loginok As Boolean
        modetext = New String() {"Mode", "Method"}
        area = modetext(methods.usemethods)
        If picboxSoftC_Tag <> "" Then
            ' A selected span method is put back to the method chosen before the span, so the user
            ' selects or edits a real method.
            autodeselectspanmethod()
            formLeaving()
            ' With PINs disabled, the user is treated as member 2 for the rights checks.
            If users.pinsdisabled() Then users.loggedin = 2
            globalheadercolour = COLOUR_HEADER_WARNING
            If users.loggedin > 0 Then
                ' A logged-in user needs the CHANGEPROD right bit. Without methods, mode item 0 is
                ' edited directly instead of opening the method list.
                If (users.member(users.loggedin).rights And classusers.enumrights.CHANGEPROD) <> 0 Then
                    If methods.usemethods <> 0 Then
                        methodSelection()
                    Else
                        ' The edit works on a copy in methodtoedit. It is written back with
                        ' methods.edit, and logged, only when different reports a change against
                        ' the stored item of the same name.
                        methods.copycontents(methods.items(0), methodtoedit)
                        My.Forms.MenuSetupMethodItem.allowdelete = False
                        My.Forms.MenuSetupMethodItem.allowadvanced = True
                        My.Forms.MenuSetupMethodItem.titletype = 0
                        My.Forms.MenuSetupMethodItem.headercolour = COLOUR_HEADER_WARNING
                        My.Forms.MenuSetupMethodItem.ShowDialog()
                        If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then
                            methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                            syslog.add(classsyslog.types.methodchange, "Mode altered. (" & methodtoedit.summary(False) & ")")
                        End If
                    End If
                Else
                    logininsuffientrights(area)
                End If
            Else
                ' A login is required unless any of members 2, 3 or 4 has the disabling PIN. In
                ' that case the code acts as member 4 without a prompt and resets loggedin to 0
                ' afterwards.
                If users.member(2).pin <> disablingpin() And users.member(3).pin <> disablingpin() And users.member(4).pin <> disablingpin() Then
                    If methods.usemethods <> 0 Then
                        loginok = users.login(lang.names(169), COLOUR_HEADER_WARNING, lang.names(160) & ":")
                    Else
                        loginok = users.login(lang.dialogs(156), COLOUR_HEADER_WARNING, lang.names(160) & ":")
                    End If
                    If loginok And users.loggedin > 0 Then
                        If instrument.cfrenabled <> 0 Then
                            ' With cfrenabled set, the header is redrawn at once to show the newly
                            ' logged-in user.
                            redrawHeaderUserLoggedIn(headerinfographic)
                            picboxHeaderInfo.Image = headerbitmap
                        End If
                        If (users.member(users.loggedin).rights And classusers.enumrights.CHANGEPROD) <> 0 Then
                            If methods.usemethods <> 0 Then
                                methodSelection()
                            Else
                                methods.copycontents(methods.items(0), methodtoedit)
                                My.Forms.MenuSetupMethodItem.allowdelete = False
                                My.Forms.MenuSetupMethodItem.allowadvanced = True
                                My.Forms.MenuSetupMethodItem.titletype = 0
                                My.Forms.MenuSetupMethodItem.headercolour = COLOUR_HEADER_WARNING
                                My.Forms.MenuSetupMethodItem.ShowDialog()
                                If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then
                                    methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                                    syslog.add(classsyslog.types.methodchange, "Mode altered. (" & methodtoedit.summary(False) & ")")
                                End If
                            End If
                        Else
                            logininsuffientrights(area)
                        End If
                    End If
                Else
                    users.loggedin = 4
                    If instrument.cfrenabled <> 0 Then
                        redrawHeaderUserLoggedIn(headerinfographic)
                        redrawheader()
                    End If
                    If methods.usemethods <> 0 Then
                        methodSelection()
                    Else
                        methods.copycontents(methods.items(0), methodtoedit)
                        My.Forms.MenuSetupMethodItem.allowdelete = False
                        My.Forms.MenuSetupMethodItem.allowadvanced = True
                        My.Forms.MenuSetupMethodItem.titletype = 0
                        My.Forms.MenuSetupMethodItem.headercolour = COLOUR_HEADER_WARNING
                        My.Forms.MenuSetupMethodItem.ShowDialog()
                        If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then
                            methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                            syslog.add(classsyslog.types.methodchange, "Mode altered. (" & methodtoedit.summary(False) & ")")
                        End If
                    End If
                    users.loggedin = 0
                End If
            End If
            ' The scale is reinitialised because the chosen or edited method may name a different
            ' scale.
            scales.initialisescale()
            ' And binds tighter than Or. The user is logged out when cfr is off, or when logged in
            ' with keeploggedin equal to 0, or when PINs are disabled.
            If instrument.cfrenabled = 0 Or users.loggedin > 0 And users.keeploggedin = 0 Or users.pinsdisabled() Then users.loggedin = 0
            formReturning()
        End If
    End Sub

    Private Sub picboxSoftC_LongClick(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Key D opens the main menu, behind the same login pattern as key C. Access needs any of the
    ''' rights bits 2, 4, 8 or 16, which sum to 30.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As EventArgs)
        globalheadercolour = COLOUR_HEADER_DANGER
        formLeaving()
        If users.pinsdisabled() Then users.loggedin = 2
        If users.loggedin > 0 Then
            If (users.member(users.loggedin).rights And 30) <> 0 Then
                My.Forms.Menu_.ShowDialog()
            Else
                logininsuffientrights("Main Menu")
            End If
        Else
            ' Only member 2's PIN is checked here. When it is the disabling PIN, the menu opens as
            ' member 2 with no prompt, and the title label is reset to the home title afterwards.
            If users.member(2).pin <> disablingpin() Then
                Dim loginok As Boolean = users.login(lang.titles(1), COLOUR_HEADER_DANGER, lang.names(160) & ":")
                If loginok And users.loggedin > 0 Then
                    If (users.member(users.loggedin).rights And 30) <> 0 Then
                        My.Forms.Menu_.ShowDialog()
                    Else
                        logininsuffientrights("Main Menu")
                    End If
                End If
            Else
                users.loggedin = 2
                My.Forms.Menu_.ShowDialog()
                users.loggedin = 0
                labTitle.Font = stdfont
                labTitle.Text = lang.dialogs(10)
            End If
        End If
        ' Same logout rule as after key C: And binds tighter than Or.
        If instrument.cfrenabled = 0 Or users.loggedin > 0 And users.keeploggedin = 0 Or users.pinsdisabled() Then users.loggedin = 0
        ' The menu can change config.disp.header and config.disp.reading, so header visibility and
        ' key colours are reapplied and all four keys repainted.
        If config.disp.header <> 0 Then
            picboxHeaderInfo.Visible = True
        Else
            picboxHeaderInfo.Visible = False
        End If
        formReturning()
        setsoftkeybackcolour()
        picboxSoftA.Refresh()
        picboxSoftB.Refresh()
        picboxSoftC.Refresh()
        picboxSoftD.Refresh()
    End Sub

    Private Sub picboxSoftD_LongClick(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Press on key A shows the pressed colour (a blend with the key colour when
    ''' config.disp.reading is 1) and starts the hold timer. If the timer fires before mouse-up, the
    ''' long-hold action runs instead of the click.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown
        If config.disp.reading = 1 Then
            picboxSoftA.BackColor = coloursaverage(COLOUR_BUTTON_PURPLE, COLOUR_PALETTE_FLINTGREY_DOWN)
        Else
            picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
        End If
        picboxSoftA.Refresh()
        softKeyDown = "A"
        timerKeydown.Enabled = True
    End Sub

    ''' <summary>
    ''' A click is only a release that comes while the hold timer is still running. After a long
    ''' hold, the tick has already disabled the timer, so no click follows.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        If timerKeydown.Enabled Then
            timerKeydown.Enabled = False
            picboxSoftA_Click(sender, e)
        End If
        If config.disp.reading = 1 Then
            picboxSoftA.BackColor = COLOUR_BUTTON_PURPLE
        Else
            picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
        End If
    End Sub

    ''' <summary>
    ''' Painting records the caption into the tag that the click handlers test. In reading mode 2 a
    ''' 15 px triangle is drawn in the top-left corner, and in mode 3 a 6 px strip across the top,
    ''' both in A's key colour.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftA.Paint
        picboxSoftA_Tag = softKeys(0)
        If config.disp.reading = 2 Then
            e.Graphics.FillPolygon(New SolidBrush(COLOUR_BUTTON_PURPLE), New Point() {New Point(0, 0), New Point(15, 0), New Point(0, 15)})
        ElseIf config.disp.reading = 3 Then
            e.Graphics.FillRectangle(New SolidBrush(COLOUR_BUTTON_PURPLE), 0, 0, picboxSoftA.Width, 6)
        End If
        drawbutton(softKeys(0), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Same press pattern as key A, with B's blue as the key colour.
    ''' </summary>
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseDown
        If config.disp.reading = 1 Then
            picboxSoftB.BackColor = coloursaverage(COLOUR_BUTTON_BLUE, COLOUR_PALETTE_FLINTGREY_DOWN)
        Else
            picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
        End If
        picboxSoftB.Refresh()
        softKeyDown = "B"
        timerKeydown.Enabled = True
    End Sub

    ''' <summary>
    ''' With instrument.disabledkeypad set, release does nothing: no click and no colour restore.
    ''' </summary>
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseUp
        If instrument.disabledkeypad = 0 Then
            If timerKeydown.Enabled Then
                timerKeydown.Enabled = False
                picboxSoftB_Click(sender, e)
            End If
            If config.disp.reading = 1 Then
                picboxSoftB.BackColor = COLOUR_BUTTON_BLUE
            Else
                picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same painting as key A, recording softKeys(1) and using blue.
    ''' </summary>
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftB.Paint
        picboxSoftB_Tag = softKeys(1)
        If config.disp.reading = 2 Then
            e.Graphics.FillPolygon(New SolidBrush(COLOUR_BUTTON_BLUE), New Point() {New Point(0, 0), New Point(15, 0), New Point(0, 15)})
        ElseIf config.disp.reading = 3 Then
            e.Graphics.FillRectangle(New SolidBrush(COLOUR_BUTTON_BLUE), 0, 0, picboxSoftB.Width, 6)
        End If
        drawbutton(softKeys(1), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Unlike A and B, the press itself is ignored while the keypad is disabled, so the hold timer
    ''' never starts.
    ''' </summary>
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseDown
        If instrument.disabledkeypad = 0 Then
            If config.disp.reading = 1 Then
                picboxSoftC.BackColor = coloursaverage(COLOUR_BUTTON_ORANGE, COLOUR_PALETTE_FLINTGREY_DOWN)
            Else
                picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
            End If
            picboxSoftC.Refresh()
            softKeyDown = "C"
            timerKeydown.Enabled = True
        End If
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseUp
        If instrument.disabledkeypad = 0 Then
            If timerKeydown.Enabled Then
                timerKeydown.Enabled = False
                ' The click fires only while the picture box is Enabled, even though the press was
                ' accepted.
                If picboxSoftC.Enabled Then picboxSoftC_Click(sender, e)
            End If
            If config.disp.reading = 1 Then
                picboxSoftC.BackColor = COLOUR_BUTTON_ORANGE
            Else
                picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same painting as key A, recording softKeys(2) and using orange.
    ''' </summary>
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftC.Paint
        picboxSoftC_Tag = softKeys(2)
        If config.disp.reading = 2 Then
            e.Graphics.FillPolygon(New SolidBrush(COLOUR_BUTTON_ORANGE), New Point() {New Point(0, 0), New Point(15, 0), New Point(0, 15)})
        ElseIf config.disp.reading = 3 Then
            e.Graphics.FillRectangle(New SolidBrush(COLOUR_BUTTON_ORANGE), 0, 0, picboxSoftC.Width, 6)
        End If
        drawbutton(softKeys(2), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Key D press follows key C's pattern, with red as the key colour.
    ''' </summary>
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseDown
        If instrument.disabledkeypad = 0 Then
            If config.disp.reading = 1 Then
                picboxSoftD.BackColor = coloursaverage(COLOUR_BUTTON_RED, COLOUR_PALETTE_FLINTGREY_DOWN)
            Else
                picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
            End If
            picboxSoftD.Refresh()
            softKeyDown = "D"
            timerKeydown.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Key D release follows key C's pattern, but without the Enabled check.
    ''' </summary>
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseUp
        If instrument.disabledkeypad = 0 Then
            If timerKeydown.Enabled Then
                timerKeydown.Enabled = False
                picboxSoftD_Click(sender, e)
            End If
            If config.disp.reading = 1 Then
                picboxSoftD.BackColor = COLOUR_BUTTON_RED
            Else
                picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same painting as key A, recording softKeys(3) and using red.
    ''' </summary>
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftD.Paint
        picboxSoftD_Tag = softKeys(3)
        If config.disp.reading = 2 Then
            e.Graphics.FillPolygon(New SolidBrush(COLOUR_BUTTON_RED), New Point() {New Point(0, 0), New Point(15, 0), New Point(0, 15)})
        ElseIf config.disp.reading = 3 Then
            e.Graphics.FillRectangle(New SolidBrush(COLOUR_BUTTON_RED), 0, 0, picboxSoftD.Width, 6)
        End If
        drawbutton(softKeys(3), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Fires once the key has been held for the timer's interval. It disables itself first, so each
    ''' hold produces exactly one long action. It restores the key's normal colour, then calls the
    ''' long-hold handler for the key named by softKeyDown.
    ''' </summary>
    Private Sub timerKeydown_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerKeydown.Tick
        timerKeydown.Enabled = False
        If softKeyDown = "A" Then
            If config.disp.reading = 1 Then
                picboxSoftA.BackColor = COLOUR_BUTTON_PURPLE
            Else
                picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
            End If
            picboxSoftA_LongClick(sender, e)
        ElseIf softKeyDown = "B" Then
            If config.disp.reading = 1 Then
                picboxSoftB.BackColor = COLOUR_BUTTON_BLUE
            Else
                picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
            End If
            picboxSoftB_LongClick(sender, e)
        ElseIf softKeyDown = "C" Then
            If config.disp.reading = 1 Then
                picboxSoftC.BackColor = COLOUR_BUTTON_ORANGE
            Else
                picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
            End If
            picboxSoftC_LongClick(sender, e)
        ElseIf softKeyDown = "D" Then
            If config.disp.reading = 1 Then
                picboxSoftD.BackColor = COLOUR_BUTTON_RED
            Else
                picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
            End If
            picboxSoftD_LongClick(sender, e)
        ElseIf softKeyDown = "LEFT" Then
            If users.loggedin > 0 Then
                Dim g As Graphics = Me.CreateGraphics
                users.drawlogged(g, classusers.drawlogged_result.loggedout)
                ondisplay = 0
                Me.Refresh()
                users.loggedin = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the header info graphic each second: logged-in user, Peltier data and time.
    ''' headerinfowidth collects a 4 px gap before each part. headerinfoupdated is True while the
    ''' graphic is being rebuilt. The tick also checks the temperature probe and the network link,
    ''' and records its own longest run in maxelapsed.
    ''' </summary>
    Friend Sub timerBackgroundTasksOneSecond_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerBackgroundTasksOneSecond.Tick
        Static networkcheckcount As Byte = 0
        Dim g As Graphics
        Dim sw As New Stopwatch
        Static maxelapsed As Long = 0
        sw.Start()
        headerinfoupdated = True
        headerinfowidth = 0
        headerinfographic.Clear(COLOUR_HEADER_BACKGROUND)
        If instrument.cfrenabled <> 0 Then
            headerinfowidth += 4
            drawHeaderUserLoggedIn(headerinfographic, True)
        End If
        If instrument.usepeltier <> 0 And config.temp.mode <> 0 Then
            headerinfowidth += 4
            drawHeaderPeltierData(headerinfographic)
        End If
        headerinfowidth += 4
        ' The time is drawn in the warning colour while calibration is overdue, otherwise in the
        ' success colour.
        If config.calib.overdue(calib.current.lastspanday) Then
            drawHeaderTime(headerinfographic, COLOUR_HEADER_WARNING)
        Else
            drawHeaderTime(headerinfographic, COLOUR_HEADER_SUCCESS)
        End If
        ' A temperature probe error is shown as a popup and the probe is re-read once. If the
        ' error has cleared, a full Refresh removes the popup.
        If tec.TECtemperr <> 0 Then
            g = Me.CreateGraphics
            DrawPopupMessage(g, "Temp. probe error: " & tec.TECtemperr.ToString() & ".", stdfont, "")
            tec.collecttempdata(1)
            If tec.TECtemperr = 0 Then Me.Refresh()
        End If
        headerinfoupdated = False
        redrawheader()
        ' The Ethernet check runs on the tick where the counter is 0, which then becomes 11 and is
        ' decremented to 10. It reaches 0 again at the end of the eleventh tick, so the check
        ' repeats every 11 seconds. The TCP server is started when the link is up and none exists,
        ' and stopped when the link is down.
        If config.service.networkcomms <> 0 Then
            If networkcheckcount = 0 Then
                If EthernetConnected() Then
                    If tcpserver Is Nothing Then TCPServerStart()
                Else
                    If tcpserver IsNot Nothing Then TCPServerStop()
                End If
                networkcheckcount = 11
            End If
            networkcheckcount -= 1
        End If
        sw.Stop()
        If sw.ElapsedMilliseconds > maxelapsed Then maxelapsed = sw.ElapsedMilliseconds
    End Sub

    ''' <summary>
    ''' Paints the header with the localised title into headerbitmap and re-assigns the image so the
    ''' picture box shows it.
    ''' </summary>
    Private Sub redrawheader()
        drawHeader(headerbitmap, lang.titles(13))
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Full repaint of the form. The title label is centred vertically in the header using the
    ''' height of "Ty", which covers ascender and descender. For example, headerheight 40 and text
    ''' height 22 give a top of 10. Both frames are drawn, the whole measurement area is redrawn and
    ''' the soft keys are refreshed.
    ''' </summary>
    Private Sub frmMeasurementDisplay_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
        Dim g As Graphics = Me.CreateGraphics
        Dim sz As SizeF = g.MeasureString("Ty", stdfont)
        labTitle.Top = CInt((headerheight - sz.Height) / 2 + 1)
        labTitle.Font = stdfont
        labTitle.Text = lang.dialogs(10)
        e.Graphics.DrawRectangle(stdpeninv, 0, 0, screenwidth, headerheight)
        e.Graphics.DrawRectangle(stdpeninv, 0, screenheight - footerheight, screenwidth, headerheight)
        drawmenuframe(e.Graphics, config.disp.header <> 0)
        ' Zeroing ondisplay makes drawMeasDisp redraw everything rather than rely on what was
        ' drawn before.
        ondisplay = 0
        drawMeasDisp(e.Graphics, True)
        UpdateSoftkeys()
        picboxSoftD.Refresh()
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Steps a backlight level 0, 10, ... 100 on each call, then wraps back to 0: eleven levels per
    ''' cycle.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Static level As Integer = 0
        Declare_RFM340_DLL.BackLight(level)
        level += 10
        If level > 100 Then level = 0
    End Sub

    ''' <summary>
    ''' Method chooser. The list dialog is shown again for as long as the user holds an item,
    ''' because holding opens the method editor and then returns to the list. A plain selection or
    ''' quit ends the loop. Without methods, mode item 0 is edited directly.
    ''' </summary>
    Private Sub methodSelection()
        Dim prevselected As Byte
        Dim prevsettemp As Single
        Dim editmethod As Boolean
        editmethod = False
        ' The set temperature and index from before the list are kept. A Peltier setpoint change
        ' and the buffer reset then depend only on the final choice compared with the starting
        ' state.
        prevsettemp = methods.items(methods.selected).settemp
        prevselected = methods.selected
        Dim loggedinforedit As Boolean = False
        If methods.usemethods <> 0 Then
            Do
                alist.title = lang.dialogs(79)
                ' The first hidenom*2 methods are hidden from the list. List positions are offset
                ' by that many: with hidenom 1, list position 0 is method 2.
                alist.curpos = methods.selected - methods.hidenom * 2
                alist.items.Clear()
                Dim i As Integer
                Dim loginok As Boolean
                Dim g As Graphics
                Dim title As String
                For i = methods.hidenom * 2 To methods.items.Count - 1
                    alist.items.Add(methods.items(i).name)
                Next
                alist.allowhold = 1
                ' selectmeth picks the chooser: 0 shows a scrolling list, any other value selects
                ' by number.
                If methods.selectmeth = 0 Then
                    My.Forms.frmOBDAREX_ListDialog.ShowDialog()
                Else
                    My.Forms.frmMethodSelectByNo.ShowDialog()
                End If
                If alist.action <> classalist.actionresult.quit Then
                    If alist.action = classalist.actionresult.selected Then
                        methods.selected = alist.curpos + methods.hidenom * 2
                        ' A method named "span" never changes the Peltier setpoint. For other
                        ' methods, the setpoint changes only when config.temp.mode is on and the
                        ' set temperature differs from the one before the list was shown.
                        If methods.items(methods.selected).name <> "span" Then
                            If methods.items(methods.selected).settemp <> prevsettemp And config.temp.mode <> 0 Then tec.changepeltiersetpoint(methods.items(methods.selected).settemp)
                        End If
                        ' Choosing a different method resets the display status, the print header
                        ' flag and the sensor buffer timers, so the old method's readings do not
                        ' carry over.
                        If prevselected <> methods.selected Then
                            dispstatus = DISPSTATUSCURRENT
                            printheader = 0
                            pol.clearbuffertimers()
                        End If
                    ElseIf alist.action = classalist.actionresult.held Then
                        ' Editing on hold is allowed at once for a logged-in user with rights bit
                        ' 8. Otherwise, unless member 2 has the disabling PIN, a login is asked
                        ' for, titled with the held method's name, and the SETUP right is
                        ' required.
                        If users.loggedin > 0 And (users.member(users.loggedin).rights And 8) Then
                            editmethod = True
                        Else
                            If users.member(2).pin <> disablingpin() Then
                                My.Forms.EntryPassword.buttonheld = True
                                g = Me.CreateGraphics
                                title = lang.names(138) & alist.items(alist.curpos).ToString()
                                ' Shortens the dialog title with "..." to fit 250 px in stdfont
                                ' before it is used as the login title.
                                trimstring(g, stdfont, title, "...", 250)
                                g.Dispose()
                                loginok = users.login(title, COLOUR_HEADER_WARNING, lang.names(160) & ":")
                                If loginok Then
                                    If (users.member(users.loggedin).rights And classusers.enumrights.SETUP) <> 0 Then
                                        editmethod = True
                                        loggedinforedit = True
                                    Else
                                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                                    End If
                                End If
                            Else
                                editmethod = True
                            End If
                        End If
                        If editmethod Then
                            ' The held list entry is looked up by name, copied into methodtoedit
                            ' and edited. Setting the action back to held after the editor closes
                            ' keeps the list loop running.
                            methods.copycontents(methods.items(methods.findindex(alist.items(alist.curpos).ToString())), methodtoedit)
                            My.Forms.MenuSetupMethodItem.titletype = 1
                            My.Forms.MenuSetupMethodItem.allowdelete = False
                            My.Forms.MenuSetupMethodItem.allowadvanced = True
                            ' buttonheld tells the editor whether it was opened straight from a
                            ' hold, and is cleared again once the editor closes.
                            My.Forms.MenuSetupMethodItem.buttonheld = Not loggedinforedit
                            My.Forms.MenuSetupMethodItem.ShowDialog()
                            alist.action = classalist.actionresult.held
                            My.Forms.MenuSetupMethodItem.buttonheld = False
                            If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then
                                methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                                syslog.add(classsyslog.types.methodchange, "Method " & methodtoedit.name & " altered. (" & methodtoedit.summary(True) & ")")
                            End If
                        End If
                    End If
                End If
            Loop While alist.action = classalist.actionresult.held
        Else
            methodtoedit = methods.items(0)
            My.Forms.MenuSetupMethodItem.titletype = 0
            My.Forms.MenuSetupMethodItem.allowdelete = False
            My.Forms.MenuSetupMethodItem.allowadvanced = True
            My.Forms.MenuSetupMethodItem.ShowDialog()
        End If
    End Sub

#Region "RFMCOMMS"
    ''' <summary>
    ''' Reads one byte from whichever link sent the command. A SerialPort is polled every 50 ms
    ''' until a byte arrives. The string "TCP" goes to the network client and "USB" to the USB
    ''' comms. Any other string reads through the ftdi handle, where the status is ignored and 0
    ''' comes back if nothing was read.
    ''' </summary>
    Public Function serialinterface_readbyte(ByRef port As Object) As Byte
        If TypeOf port Is IO.Ports.SerialPort Then
            Dim ComPort As IO.Ports.SerialPort = port
            While ComPort.BytesToRead = 0
                Thread.Sleep(50)
            End While
            Return ComPort.ReadByte
        Else
            Select Case CStr(port)
                Case "TCP"
                    Return TCPReadByte()
                Case "USB"
                    Return USBCommsReadByte()
                Case Else
                    Dim Buff(0) As Byte
                    Buff(0) = 0
                    Dim ByteRead As FT_STATUS = ftdi.commreadbyte(ftdi_com_handle, Buff)
                    Return Buff(0)
            End Select
        End If
    End Function
    ''' <summary>
    ''' Writes a line to the link. SerialPort.WriteLine adds the port's NewLine. The ftdi path
    ''' appends CR LF itself and reports success only when the status is FT_OK.
    ''' </summary>
    Public Function serialinterface_writeline(ByRef port As Object, ByVal outstring As String) As Boolean
        If TypeOf port Is IO.Ports.SerialPort Then
            Dim ComPort As IO.Ports.SerialPort = port
            ComPort.WriteLine(outstring)
        Else
            Select Case CStr(port)
                Case "TCP"
                    Return TCPWriteLine(outstring)
                Case "USB"
                    Return USBCommsWriteLine(outstring)
                Case Else
                    Return ftdi.commwrite(ftdi_com_handle, outstring & vbCrLf) = FT_STATUS.FT_OK
            End Select
        End If
    End Function
    ''' <summary>
    ''' Writes text without a line end. A SerialPort exception yields False rather than propagating.
    ''' The other links return their own write result.
    ''' </summary>
    Public Function serialinterface_write(ByRef port As Object, ByVal outstring As String) As Boolean
        If TypeOf port Is IO.Ports.SerialPort Then
            Dim ComPort As IO.Ports.SerialPort = port
            Try
                ComPort.Write(outstring)
            Catch ex As Exception
                Return False
            End Try
            Return True
        Else
            Select Case CStr(port)
                Case "TCP"
                    Return TCPWrite(outstring)
                Case "USB"
                    Return USBCommsWrite(outstring)
                Case Else
                    Return ftdi.commwrite(ftdi_com_handle, outstring) = FT_STATUS.FT_OK
            End Select
        End If
    End Function
    ''' <summary>
    ''' Both the byte and short readers forward to the integer reader, so all three accept the same
    ''' input.
    ''' </summary>
    Public Sub serialinterface_inputbyte(ByRef port As Object, ByRef inshort As Integer)
        serialinterface_inputinteger(port, inshort)
    End Sub
    Public Sub serialinterface_inputshort(ByRef port As Object, ByRef inshort As Integer)
        serialinterface_inputinteger(port, inshort)
    End Sub
    ''' <summary>
    ''' Reads a CR-terminated line and converts it with Convert.ToInt16. Text that is not a number,
    ''' or is outside -32768 to 32767, gives 0. For example, "12" gives 12 while "40000" and an
    ''' empty line both give 0.
    ''' </summary>
    Public Sub serialinterface_inputinteger(ByRef port As Object, ByRef ininteger As Integer)
        Dim instring As String = ""
        serialinterface_inputstring(port, instring)
        Try
            ininteger = Convert.ToInt16(instring)
        Catch ex As Exception
            ininteger = 0
        End Try
    End Sub
    ' True when the line read is a number; otherwise insingle is 0.
    Public Function serialinterface_inputsingle(ByRef port As Object, ByRef insingle As Single) As Boolean
        ' Convert.ToSingle uses the current culture. An empty line throws and so gives 0 with a
        ' False result. For example, "45.5" gives 45.5 and True.
        Dim instring As String = ""
        serialinterface_inputstring(port, instring)
        Try
            insingle = Convert.ToSingle(instring)
            Return True
        Catch ex As Exception
            insingle = 0
        End Try
        Return False
    End Function
    Public Sub serialinterface_inputdouble(ByRef port As Object, ByRef indouble As Double)
        Dim instring As String = ""
        serialinterface_inputstring(port, instring)
        Try
            indouble = Convert.ToDouble(instring)
        Catch ex As Exception
            indouble = 0
        End Try
    End Sub
    ''' <summary>
    ''' Collects bytes up to a carriage return (13), which is not stored, building the string with
    ''' Chr on each byte. Each link has its own way of waiting for bytes. After the CR, about 100 ms
    ''' is allowed for a following byte, and at most one such byte is read and discarded.
    ''' </summary>
    Public Sub serialinterface_inputstring(ByRef port As Object, ByRef instring As String)
        instring = ""
        Dim instr As Byte

        If TypeOf port Is IO.Ports.SerialPort Then
            Dim ComPort As IO.Ports.SerialPort = port
            Do
                Do While ComPort.BytesToRead = 0
                    Thread.Sleep(50)
                Loop
                instr = ComPort.ReadByte
                If instr <> 13 Then
                    instring &= Chr(instr)
                End If
            Loop Until instr = 13

            ' Check for the existence of additional line feed.
            Dim SW As New Stopwatch
            SW.Reset()
            SW.Start()
            ' Busy-waits for 100 ms so a line feed sent after the CR has time to arrive.
            Do
            Loop While SW.ElapsedMilliseconds <= 100
            If ComPort.BytesToRead > 0 Then instr = ComPort.ReadByte

        ElseIf TypeOf port Is String Then
            Select Case CStr(port)
                Case "TCP"
                    Do ' Read serial input until carriage return
                        Do While Not TCPDataAvailable()
                        Loop
                        instr = TCPReadByte()
                        If instr <> 13 Then
                            instring &= Chr(instr)
                        End If
                    Loop Until instr = 13
                    ' Check for the existence of additional line feed.
                    Dim SW As New Stopwatch
                    SW.Reset()
                    SW.Start()
                    Do
                    Loop While SW.ElapsedMilliseconds <= 100
                    If TCPDataAvailable() Then instr = TCPReadByte()
                ' The "USB Serial" link is the ftdi device. Its receive queue is polled every 50
                ' ms until a byte is waiting.
                Case "USB Serial"
                    Dim rxqueue As Integer = 0
                    Dim Buff(0) As Byte
                    Buff(0) = 0
                    Do ' Read serial input until carriage return
                        Do
                            ftdi.commdatatoread(ftdi_com_handle, rxqueue)
                            Thread.Sleep(50)
                        Loop While rxqueue <= 0
                        ftdi.commreadbyte(ftdi_com_handle, Buff)
                        instr = Buff(0)
                        If instr <> 13 Then
                            instring &= Chr(instr)
                        End If
                    Loop Until instr = 13
                    ' Check for the existence of additional line feed.
                    Thread.Sleep(100)
                    rxqueue = 0
                    ftdi.commdatatoread(ftdi_com_handle, rxqueue)
                    If rxqueue > 0 Then instr = ftdi.commreadbyte(ftdi_com_handle, Buff)

                ' Any other string name, such as "USB", reads through the USB comms functions.
                Case Else
                    Do ' Read serial input until carriage return
                        Do While Not USBCommsDataAvailable()
                        Loop
                        instr = USBCommsReadByte()
                        If instr <> 13 Then
                            instring &= Chr(instr)
                        End If
                    Loop Until instr = 13
                    ' Check for the existence of additional line feed.
                    Dim SW As New Stopwatch
                    SW.Reset()
                    SW.Start()
                    Do
                    Loop While SW.ElapsedMilliseconds <= 100
                    If USBCommsDataAvailable() Then instr = USBCommsReadByte()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' True when the named link has unread bytes. An argument that is neither a SerialPort nor a
    ''' string returns the Boolean default, False.
    ''' </summary>
    Public Function serialinterface_dataavailable(ByRef port As Object) As Boolean
        If TypeOf port Is IO.Ports.SerialPort Then
            Dim ComPort As IO.Ports.SerialPort = port
            Return ComPort.BytesToRead <> 0
        ElseIf TypeOf port Is String Then
            Select Case CStr(port)
                Case "TCP"
                    Return TCPDataAvailable()
                Case "USB Serial"
                    Dim rxqueue As Integer = 0
                    ftdi.commdatatoread(ftdi_com_handle, rxqueue)
                    Return rxqueue > 0
                Case Else
                    Return USBCommsDataAvailable()
            End Select
        End If
    End Function

    ''' <summary>
    ''' Remote command loop. It shows which link is active, pauses the sensor thread and waits until
    ''' it is paused, then reads one command byte per pass and dispatches on it. After each command
    ''' it waits up to 500 ms for more input, and it leaves the loop once a wait ends with nothing
    ''' received. Finally it resumes the sensor and forces a full redraw.
    ''' </summary>
    Public Sub serialinterface(ByRef port As Object)
        Dim instr As Integer, d As Double, g As Graphics
        Dim index As Integer, count As Long, sw As New Stopwatch
        Dim variablestring As String = "", port_name As String = ""
        g = Me.CreateGraphics
        ' Work out what type of port we are talking to.
        If TypeOf port Is IO.Ports.SerialPort Then
            DrawPopupMessage(g, lang.names(113), stdfont, "")
        Else
            port_name = port
            If port_name = "TCP" Then
                DrawPopupMessage(g, "Network " & lang.names(113), stdfont, "")
            Else
                DrawPopupMessage(g, "USB " & lang.names(113), stdfont, "")
            End If
        End If

        ' Commands read and change calibration and results, so the sensor thread must be idle
        ' first. Several commands call pol.collect themselves.
        pol.pause = True
        Do While pol.status <> classPol.statuses.paused
            Thread.Sleep(50)
        Loop
        globalheadercolour = COLOUR_HEADER_SUCCESS

        Dim method As Integer, testlength As Integer, prevmethod As Integer, prevresponse As Integer
        Dim scaleOK As Boolean, b As Byte
        Dim strresult As String, tempstring As String

        Do
            instr = serialinterface_readbyte(port)
            Select Case instr
                Case 2 ' Start of transmission.
                    serialinterface_writeline(port, ">Terminal On>")
                    polbypass(port)
                    serialinterface_writeline(port, "<Terminal Off<")
                Case 4 ' End of transmission.
                    ' Closing the client and setting the stream to Nothing makes TCPDataAvailable
                    ' return False, which ends the loop below.
                    If mytcpclient IsNot Nothing Then
                        serialinterface_writeline(port, "Closing.")
                        mytcpstream.Close()
                        mytcpstream = Nothing
                        mytcpclient.Close()
                        mytcpclient = Nothing
                    End If
                Case 13
                    ' Measurement line: the formatted reading, stability, scale id, TC id, OD
                    ' followed by "od" and temperature followed by "'C", separated by spaces.
                    variabledisplay(result.reading, result.numformat, variablestring)
                    serialinterface_writeline(port, variablestring & " " & result.stabstatus & " " & result.selectedscale & " " & result.selectedtc & " " & result.od.ToString("0.0") & "od " & result.temp(0).ToString("0.0") & "'C")
                Case 15
                    serialinterface_writeline(port, "1")
                    serialinterface_write(port, result.outputresulttoserial)
                Case 18
                    ' A second byte of "2" returns the full serial number. Any other byte skips
                    ' its first two characters, so "PX12345" is sent as "12345".
                    instr = serialinterface_readbyte(port)
                    If Chr(instr) = "2" Then
                        instr = 0
                    Else
                        instr = 2
                    End If
                    serialinterface_writeline(port, " " & software.appcode & " " & instrument.model & " No." & instrument.serialno.Substring(instr))
                Case 21
                    ' Saves method item 0 and acknowledges with "1".
                    methods.items(0).save(False)
                    serialinterface_writeline(port, "1")
                Case 27
                    ' 27 is ASCII escape, and the next byte picks a factory command. A letter
                    ' picks span (C), drift run (D), serial number (N), diagnostics (T) or the
                    ' wavconst value (W). The control codes 19 to 22 read or clear the results and
                    ' the log.
                    instr = serialinterface_readbyte(port)
                    If Chr(instr) = "C" Or Chr(instr) = "c" Then ' Span.
                        serialinterface_writeline(port, "Factory calibrate(S)=?")
                        instr = serialinterface_readbyte(port)
                        If Chr(instr) = "S" Or Chr(instr) = "s" Then ' Spanned selected.
                            serialinterface_writeline(port, "Factory Span Aim=?")
                            ' A factory span needs a numeric aim. The current calibration is
                            ' saved, copied as the factory calibration, reported and sent to the
                            ' sensor.
                            If serialinterface_inputsingle(port, d) Then
                                executespan(d)
                                calib.save()
                                calib.factory = calib.current
                                serialinterface_writeline(port, "Spanned, constant = " & calib.current.spanconst.ToString())
                                serialinterface_writeline(port, "           vledsp = " & calib.current.vledsp.ToString())
                                sendpolcalib()
                            Else
                                serialinterface_writeline(port, "Cancelled")
                            End If
                        End If
                    ElseIf Chr(instr) = "D" Or Chr(instr) = "d" Then ' Driftrun
                        serialinterface_writeline(port, "Factory driftrun, interval (secs)=?")
                        ' The interval in seconds is read through the Int16 line reader, so a bad
                        ' entry gives 0. The header row is written once, then one CSV row per
                        ' interval until the host sends any byte.
                        serialinterface_inputbyte(port, instr)
                        serialinterface_write(port, "time,date,phase,phaseavg,phasefreq,cvled,polbuf,leveldb,absod,odz,od,phasefreq,motorfluc,motorv,temp[TEMPDEGC],temp[TEMPPCB],")
                        serialinterface_write(port, "phasezero,phaseod,phaserange,phasetc,phasespanned,phasemulti,degree,reading,taim,TPPRISM,TPEXTAMB,TPSPARE1,TPSPARE2,TPCOMBIN,TPPCONT,TPPHOT,")
                        serialinterface_writeline(port, "FanPower,PCBTemp,VOut,VOutMon")
                        ' Each row is timed from its own start, so collecting and sending count
                        ' toward the interval. With an interval of 5, rows start about every 5
                        ' seconds unless a row takes longer.
                        Do Until serialinterface_dataavailable(port)
                            sw.Reset()
                            sw.Start()
                            pol.collect()
                            calcpol(True, True)
                            serialinterface_write(port, result.time & "," & result.vdate & "," & pol.phaseavg.ToString("E6") & "," & pol.phase.ToString("E6") & "," & pol.phasefreq.ToString("E6") & "," & pol.cvled.ToString("E6") & "," & pol.polbuf.ToString() & "," & pol.leveldb.ToString("E6") & "," & pol.absod.ToString("E6") & "," & pol.odz.ToString("E6") & "," & pol.od.ToString("E6") & ",")
                            serialinterface_write(port, pol.phasefreq.ToString("E6") & "," & pol.motorfluc.ToString("E6") & "," & pol.motorv.ToString("E6") & "," & pol.temps(0).ToString("E6") & "," & pol.temps(1).ToString("E6") & ",")
                            serialinterface_write(port, workings.phasezero.ToString("E6") & "," & workings.phaseod.ToString("E6") & "," & workings.phaserange.ToString() & "," & workings.phasetc.ToString("E6") & "," & workings.phasespan.ToString("E6") & "," & workings.phasemulti.ToString("E6") & "," & workings.degree.ToString("E6") & "," & result.reading.ToString("E6") & ",")
                            serialinterface_write(port, tec.teccontrol.taim.ToString() & ",")
                            ' Writes the seven TEC temperatures, indexes 0 to 6.
                            For index = 0 To 6
                                serialinterface_write(port, tec.teccontrol.tempdegc(index).ToString("G") & ",")
                            Next
                            serialinterface_write(port, tec.tecdatablocktx.fanpower.ToString() & "," & tec.tecdatablockrx.pcbtemp.ToString() & ",")
                            serialinterface_writeline(port, tec.tecdatablockrx.volt(0).ToString() & "," & tec.tecdatablockrx.volt(1).ToString())
                            Do While sw.ElapsedMilliseconds <= instr * 1000
                            Loop
                        Loop
                        ' Consumes the byte that stopped the drift run so it is not taken as the
                        ' next command.
                        instr = serialinterface_readbyte(port)
                        serialinterface_writeline(port, "Factory driftrun finished")
                    ElseIf Chr(instr) = "N" Or Chr(instr) = "n" Then ' Serial number of instrument.
                        ' The serial number is "PX" followed by exactly five more bytes from the
                        ' link (the loop runs for 2 to 6), and is then saved.
                        instrument.serialno = "PX"
                        For instr = 2 To 6
                            instrument.serialno &= Chr(serialinterface_readbyte(port))
                        Next
                        instrument.save()
                        serialinterface_writeline(port, "serialno=" & instrument.serialno)
                    ElseIf Chr(instr) = "T" Or Chr(instr) = "t" Then
                        serialinterface_writeline(port, pol.leveldb.ToString("E6") & "," & pol.level.ToString("E6") & "," & pol.cvled.ToString("E6") & "," & pol.polbuf.ToString() & "," & pol.phase.ToString("E6") & "," & pol.phaseavg.ToString("E6") & "," & workings.degree.ToString("E6") & "," & result.reading.ToString("E6") & "," & pol.temps(0).ToString("E6") & "," & pol.temps(1).ToString("E6") & "," & pol.absod.ToString("E6") & "," & pol.odz.ToString("E6") & "," & pol.od.ToString("E6") & "," & pol.motorv.ToString("E6") & "," & pol.motorfluc.ToString("E6") & "," & pol.phasefreq.ToString("E6"))
                    ElseIf Chr(instr) = "W" Or Chr(instr) = "w" Then
                        serialinterface_writeline(port, "wavconst=" & calib.wavconst.ToString())
                        serialinterface_writeline(port, "change (Y/N)=?")
                        ' Only Y or y starts the change. The new value is read as a double, and a
                        ' line that does not parse sets wavconst to 0.
                        instr = serialinterface_readbyte(port)
                        If Chr(instr) = "Y" Or Chr(instr) = "y" Then
                            serialinterface_writeline(port, "wavconst=?")
                            serialinterface_inputdouble(port, calib.wavconst)
                            serialinterface_writeline(port, "wavconst=" & calib.wavconst.ToString())
                        End If
                    ElseIf instr = 19 Then ' Read results.
                        ' Download of saved results. The count is sent first, then one result at a
                        ' time, and each must be answered with the byte 49 ("1") before the next
                        ' is sent. Any other answer stops the transfer. TEC control is paused for
                        ' the whole transfer.
                        tec.teccontrol.pause = True
                        count = result.noofsavedresults(True)
                        serialinterface_writeline(port, count.ToString)
                        instr = 49
                        index = 1
                        Do While index <= count And instr = 49
                            result.loadfromdatabase(index - 1, True)
                            serialinterface_write(port, result.outputresulttoserial)
                            instr = serialinterface_readbyte(port)
                            index += 1
                        Loop
                        DB_Open(False, "", "")
                        ' The download is logged only when every result was sent, that is when
                        ' index passed count.
                        If index > count Then syslog.add(classsyslog.types.systemstatus, "Saved results downloaded.")
                        tec.teccontrol.pause = False
                    ElseIf instr = 20 Then ' Clear results.
                        serialinterface_write(port, "1")
                        ' Writes "1" before and after clearing, so the host can see both the start
                        ' and the end.
                        result.clearall()
                        serialinterface_writeline(port, "1")
                        syslog.add(classsyslog.types.systemstatus, "Saved result cleared.")
                    ElseIf instr = 21 Then ' Read log.
                        tec.teccontrol.pause = True
                        ' Same handshake for the system log, but index runs from 0. Each entry is
                        ' sent as five CR LF lines: type, date, time, user and text. The download
                        ' is logged even if the host stopped early.
                        count = syslog.count(255, False)
                        serialinterface_writeline(port, count.ToString)
                        instr = 49
                        index = 0
                        Do While index < count And instr = 49
                            syslog.load(index, True)
                            strresult = System.Convert.ToByte(syslog.type).ToString() & vbCrLf
                            strresult = strresult & syslog.datestr & vbCrLf
                            strresult = strresult & syslog.timestr & vbCrLf
                            strresult = strresult & syslog.username & vbCrLf
                            strresult = strresult & syslog.text & vbCrLf
                            serialinterface_write(port, strresult)
                            instr = serialinterface_readbyte(port)
                            index += 1
                        Loop
                        syslog.close()
                        syslog.add(classsyslog.types.systemstatus, "System log downloaded.")
                        tec.teccontrol.pause = False
                    ElseIf instr = 22 Then ' Clear log.
                        serialinterface_write(port, "1")
                        syslog.clear()
                        serialinterface_writeline(port, "1")
                        syslog.add(classsyslog.types.systemstatus, "System log cleared.")
                        dispstatus = DISPSTATUSCURRENT
                    End If
                Case 67, 99 ' C or c
                    ' Calibration is refused until auto-zero has completed.
                    If autozero = AUTOZERODONE Then
                        serialinterface_writeline(port, "Calibrate(Z/S)=?")
                        instr = serialinterface_readbyte(port)
                        If instr = 122 Or instr = 90 Then ' z or Z
                            ' Zero: the zero is set, the result recomputed, a fresh sample
                            ' collected and the result recomputed again, so the reply follows a
                            ' reading taken after zeroing.
                            zeropol()
                            calcpol(False, True)
                            pol.collect()
                            calcpol(False, True)
                            serialinterface_writeline(port, "Zeroed")
                        ElseIf instr = 115 Or instr = 83 Then ' s or S
                            ' Spanning is allowed only when the selected method's scale equation
                            ' is 101 or lower. The method and read response are saved here and
                            ' restored afterwards, whichever way the span ends.
                            If methods.selectedmethod.scaleequation <= 101 Then
                                prevmethod = methods.selected
                                prevresponse = config.read.response
                                scaleOK = True
                                serialinterface_writeline(port, "Span Aim=?")
                                ' A non-numeric aim cancels the span. The setup steps below still
                                ' run, so the restore at the end still applies.
                                If Not serialinterface_inputsingle(port, d) Then
                                    serialinterface_writeline(port, "Cancelled")
                                    scaleOK = False
                                End If
                                ' With methods in use, method 1 is selected for the span. The read
                                ' response is raised to at least 2 for the span.
                                If methods.usemethods <> 0 Then methods.selected = 1
                                If config.read.response < 2 Then
                                    config.read.response = 2
                                    updatereadresponse()
                                End If
                                ' The calibration is backed up before the sensor is sampled.
                                calib.backup()
                                pol.collect()
                                If scaleOK And pol.polbufstatus < 3 Then
                                    serialinterface_writeline(port, "Stabilising...")
                                    ' Waits in 100 ms steps until the buffer status reaches 3 or
                                    ' the host sends a byte. A byte cancels the span and is
                                    ' consumed.
                                    Do While pol.polbufstatus < 3 And Not serialinterface_dataavailable(port)
                                        Thread.Sleep(100)
                                        pol.collect()
                                    Loop
                                    If serialinterface_dataavailable(port) Then
                                        b = serialinterface_readbyte(port)
                                        serialinterface_writeline(port, "Cancelled")
                                        scaleOK = False
                                    End If
                                End If
                                ' The span is done only on a stable buffer. The aim is stored
                                ' divided by the scale's consts(1): an aim of 100 with consts(1)
                                ' of 2 stores 50. Setting saved to 5 marks the display state
                                ' afterwards.
                                If scaleOK And pol.polbufstatus = classPol.polbufstatuses.stable Then
                                    executespan(d)
                                    calib.current.spanaim = d / scales.items(scales.findindex(methods.items(methods.selected).scale, True)).consts(1)
                                    calib.save()
                                    calcpol(True, True)
                                    sendpolcalib()
                                    result.saved = 5
                                    serialinterface_writeline(port, "Spanned")
                                End If
                                If prevresponse <> config.read.response Then
                                    config.read.response = prevresponse
                                    updatereadresponse()
                                End If
                                methods.selected = prevmethod
                            Else
                                serialinterface_writeline(port, "Can only span with 'A or 'Z scales selected.")
                            End If
                        Else
                            serialinterface_writeline(port, "Cancelled")
                        End If
                    Else
                        serialinterface_writeline(port, "Unable to calibrate as initial stabilisation has not completed.")
                    End If
                Case 68, 100 ' D or d
                    ' Drift run: one CSV row per interval, spaced with DozeMS, until the host
                    ' sends a byte. That byte is read after the loop so it is not dispatched as a
                    ' command.
                    serialinterface_writeline(port, "Drift run, interval(secs)=?")
                    serialinterface_inputbyte(port, instr)
                    serialinterface_writeline(port, "time,date,reading,status,scale,tc,od,temperature")
                    Do Until serialinterface_dataavailable(port)
                        pol.collect()
                        calcpol(True, True)
                        variabledisplay(result.reading, result.numformat, variablestring)
                        serialinterface_writeline(port, result.time & "," & result.vdate & "," & result.formattedreading & "," & result.stabstatus & "," & result.selectedscale & "," & result.selectedtc & "," & result.od.ToString("0.0") & "," & result.temp(0).ToString("0.0"))
                        DozeMS(instr * 1000)
                    Loop
                    serialinterface_writeline(port, "Drift run finished")
                    instr = serialinterface_readbyte(port)

                Case 72, 104 ' H or h
                    Dim pal As String = "1 = degree angular ('a), and 2 = degree sugar ('z)"
                    Dim tc As String = "1 = none (nc), 2 = sugar (sc), and 3 = quartz (qc)"
                    ' On an instrument for which isADS is set, the help text lists the extra scale
                    ' and TC options.
                    If instrument.isADS Then
                        pal = "1 = degree angular ('a), 2 = degree sugar ('z), and 3 = purity (pu)"
                        tc = "1 = none (nc), 2 = sugar (sc), 3 = quartz (qc), and 4 = tropical sugar (tc)"
                    End If
                    serialinterface_writeline(port, instrument.model & " Serial Command Help")
                    serialinterface_writeline(port, "Chr    ASCII  Description")
                    serialinterface_writeline(port, "-----  -----  -------------------------------------------------------------")
                    serialinterface_writeline(port, " ^M    13     Outputs a measurement string.")
                    serialinterface_writeline(port, "                Format: READING STABILITY SCALEID TCID ODod TEMP'C")
                    serialinterface_writeline(port, " ^R+1  18+49  Outputs the instruments details.")
                    serialinterface_writeline(port, "                Format:  SOFTWAREVERSION MODELNAME No.SERIALNO")
                    serialinterface_writeline(port, " ^R+2  18+50  Outputs the instruments details (with serial prefix).")
                    serialinterface_writeline(port, "                Format:  SOFTWAREVERSION MODELNAME No.PFSERIALNO")
                    serialinterface_writeline(port, " C+S   67+83  Spans the instrument, enter the aim value when prompted.")
                    serialinterface_writeline(port, " C+Z   67+90  Zeros the instrument.")
                    serialinterface_writeline(port, " D     68     Selects the remote driftrun function, enter an interval when")
                    serialinterface_writeline(port, "              prompted in seconds.")
                    serialinterface_writeline(port, "                Format: TIME, DATE, READING, STABILITY, SCALEID, TCID, OD, TEMP")
                    serialinterface_writeline(port, " R     82     Outputs a measurement string in CSV format.")
                    serialinterface_writeline(port, "                Format: TIME, DATE, READING, STABILITY, SCALEID, TCID, OD, TEMP")
                    serialinterface_writeline(port, " S     83     Selects the reading scale.")
                    serialinterface_writeline(port, "                " & pal)
                    serialinterface_writeline(port, " T     84     Selects the temperature compensation mode (TC).")
                    serialinterface_writeline(port, "                " & tc)
                    serialinterface_writeline(port, "")
                Case 75, 107 ' K or k
                    ' The reply byte minus 48 becomes the keypad flag: "0" gives 0 and "1" gives
                    ' 1. Any other byte is saved as its code minus 48, for example 120 for "x"
                    ' gives 72.
                    serialinterface_writeline(port, "keyboard=" & instrument.disabledkeypad.ToString() & " [0=enable / 1=disable]?")
                    instr = serialinterface_readbyte(port)
                    instrument.disabledkeypad = instr - 48
                    instrument.save()
                    serialinterface_writeline(port, "keyboard=" & instrument.disabledkeypad.ToString())
                Case 82, 114 ' R or r
                    serialinterface_writeline(port, result.time & "," & result.vdate & "," & result.formattedreading & "," & result.stabstatus & "," & result.selectedscale & "," & result.selectedtc.ToString() & "," & result.od.ToString("0.0") & "," & result.temp(0).ToString("0.0"))

                Case 83, 115 ' S or s
                    ' The scale can be chosen only when methods are not in use. The choice is one
                    ' ASCII digit, so at most nine scales can be offered. With 4 scales, bytes 49
                    ' to 52 ("1" to "4") are accepted and "3" selects index 2. Any other byte
                    ' leaves the scale unchanged, and the current scale is reported either way.
                    If methods.usemethods = 0 Then
                        If scales.items.Count < 10 Then
                            testlength = scales.items.Count
                        Else
                            testlength = 9
                        End If
                        serialinterface_writeline(port, "Scale(1.." & testlength.ToString & ")=?")
                        instr = serialinterface_readbyte(port)
                        If instr >= 49 And instr <= testlength + 48 Then
                            methods.items(0).scale = scales.items(instr - 49).name
                            methods.items(0).save(False)
                        End If
                        calcpol(False, True)
                        serialinterface_writeline(port, "Scale: (" & (scales.findindex(methods.items(0).scale, True) + 1).ToString() & ") " & scales.returnid(methods.items(0).scale))
                    Else
                        serialinterface_writeline(port, "Unable to change scale as methods are in use.")
                    End If
                Case 84 ' T
                    ' Same single-digit choice for temperature compensation. Only the upper-case T
                    ' (84) does this, because the lower-case t (116) is the Peltier status query.
                    If methods.usemethods = 0 Then
                        If tcs.items.Count < 10 Then
                            testlength = tcs.items.Count
                        Else
                            testlength = 9
                        End If
                        serialinterface_writeline(port, "TC(1.." & testlength.ToString & ")=?")
                        instr = serialinterface_readbyte(port)
                        If instr >= 49 And instr <= testlength + 48 Then
                            methods.items(0).tc = tcs.items(instr - 49).name
                            methods.items(0).save(False)
                        End If
                        calcpol(False, True)
                        serialinterface_writeline(port, "TC: (" & (tcs.findindex(methods.items(0).tc, True) + 1).ToString() & ") " & tcs.returnid(methods.items(0).tc))
                    Else
                        serialinterface_writeline(port, "Unable to change TC as methods are in use.")
                    End If
                Case 80 ' P
                    ' Echoes "P", then reads a sub-command byte. C (67) selects a profile by a
                    ' 1-based number line, so "3" selects index 2. I (73) lists all profiles.
                    ' Anything else cancels.
                    serialinterface_writeline(port, "P")
                    instr = serialinterface_readbyte(port)
                    If instr = 67 Then
                        serialinterface_inputshort(port, method)
                        If method >= 1 And method <= methods.items.Count Then
                            methods.selected = method - 1
                            serialinterface_writeline(port, "profile=" & methods.items(methods.selected).name & " (" & scales.items(scales.findindex(methods.items(methods.selected).scale, True)).id & "," & tcs.items(tcs.findindex(methods.items(methods.selected).tc, True)).id & ")")
                            result.saved = 0
                        Else
                            serialinterface_writeline(port, "Incorrect")
                        End If
                    ElseIf instr = 73 Then
                        serialinterface_writeline(port, "current profile: " & methods.items(methods.selected).name)
                        serialinterface_writeline(port, "no of profiles: " & methods.items.Count)
                        For method = 0 To methods.items.Count - 1
                            serialinterface_writeline(port, "profile[" & method.ToString & "]=" & methods.items(method).name)
                        Next
                    Else
                        serialinterface_writeline(port, "Cancelled")
                    End If
                Case 116 ' Ascii code 't'
                    ' Replies "Y" when the Peltier status is 0 and "N" otherwise. It replies "X"
                    ' when Peltier control is not 1 or config.temp.mode is off.
                    If tec.peltiercontrol = 1 And config.temp.mode <> 0 Then
                        If tec.peltier.status = 0 Then
                            tempstring = "Y"
                        Else
                            tempstring = "N"
                        End If
                    Else
                        tempstring = "X"
                    End If
                    serialinterface_writeline(port, tempstring)
            End Select
            ' Gives the host up to 500 ms to send the next command before the loop ends and
            ' measuring resumes.
            sw.Reset()
            sw.Start()
            Do While serialinterface_dataavailable(port) = False And sw.ElapsedMilliseconds < 500
            Loop
            sw.Stop()
        Loop While serialinterface_dataavailable(port) = True

        pol.pause = False
        ondisplay = 0
        Me.Refresh()
    End Sub

#End Region

    ''' <summary>
    ''' Chooses which measurement screen to draw. Before auto-zero completes it draws the wait
    ''' screen and a bar. When saved is 1 it draws the stabilising screen. Otherwise it picks a
    ''' layout from the selected scale's equation and sets ondisplay to ONDISPLAY_RESULT.
    ''' </summary>
    Public Sub drawMeasDisp(ByRef g As System.Drawing.Graphics, Optional ByVal _redrawheader As Boolean = True)
        ' This draws the measurement display.
        If _redrawheader = True Then redrawheader()

        If autozero <> AUTOZERODONE Then
            ' Force the subroutine to redraw itself.
            If ondisplay <> ONDISPLAY_STABILISING Then
                ' The wait screen is skipped only while ondisplay equals ONDISPLAY_STABILISING.
                ' Otherwise it redraws on every call, which also advances its animation.
                drawMeasAutoCalibWait(g)
            End If
            drawPolBufBar(90, BsVertProgressBar1)
            Exit Sub
        End If

        If result.saved = 1 Then
            drawMeasDispStabilising(g)
        Else
            If methods.usemethods <> 0 Then
                ' With methods in use, equations 102, 103 and 105 get the three-row layout and 107
                ' gets four rows. Without methods, those equations use the two-row layout and 107
                ' uses three rows. Any other equation uses the standard layout.
                Select Case scales.items(scales.findindex(methods.items(methods.selected).scale, True)).equation
                    Case 104, 106
                        drawMeasDisp2Para(g, False)
                    Case 102, 103, 105
                        drawMeasDisp3Para(g)
                    Case 107
                        drawMeasDisp4Para(g)
                    Case Else
                        drawMeasDispStd(g)
                End Select
            Else
                Select Case scales.items(scales.findindex(methods.items(methods.selected).scale, True)).equation
                    Case 104, 106
                        drawMeasDisp2Para(g, False)
                    Case 102, 103
                        drawMeasDisp2Para(g, False)
                    Case 105
                        drawMeasDisp2Para(g, False)
                    Case 107
                        drawMeasDisp3Para(g)
                    Case Else
                        drawMeasDispStd(g)
                End Select
            End If
            ondisplay = ONDISPLAY_RESULT
        End If
    End Sub

    ''' <summary>
    ''' Draws the auto-zero wait screen off-screen: an 80 by 80 frame of an eight-frame animation, a
    ''' bold title, a separator line and a status message. The result is copied onto the form in one
    ''' DrawImage.
    ''' </summary>
    Public Sub drawMeasAutoCalibWait(ByRef g As Graphics)
        ' This draws the waiting screen when autocalib is turned on.
        Dim sf As New StringFormat(StringFormatFlags.NoClip)
        Dim sz As SizeF, rectf As RectangleF
        Dim srcrect As Rectangle, desrect As Rectangle

        sz = g.MeasureString(lang.dialogs(112) & lang.dialogs(113), stdfontbold)
        rectf = New RectangleF(121, 102 - footerheight + 4, 322, sz.Height * 2)

        Dim bm As New Bitmap(screenwidth, screenheight - headerheight - footerheight - 8)
        Dim g2 As Graphics = Graphics.FromImage(bm)
        g2.Clear(backgroundcolour)

        Static imagepos As Integer = 0

        ' Frames sit side by side in the resource. Frame n starts at x = 80n, and imagepos counts
        ' 0 to 7 across calls, then wraps.
        srcrect = New Rectangle(imagepos * 80, 0, 80, 80)
        desrect = New Rectangle(18, 90 - footerheight + 4, 80, 80)
        g2.DrawImage(My.Resources.bm_largerwhiteongrey, desrect, srcrect, GraphicsUnit.Pixel)
        imagepos = imagepos + 1
        If imagepos > 7 Then
            imagepos = 0
        End If

        ' If the combined title text is wider than the box, the title is moved up by one line
        ' height so its wrapped second line fits above the separator.
        If sz.Width > rectf.Width Then
            rectf.Y = rectf.Y - sz.Height
        End If
        g2.DrawString(lang.dialogsnext(112, 1), stdfontbold, stdbrushblack, rectf, sf)
        g2.DrawLine(stdpen, 117, 130 - footerheight + 4, 434, 130 - footerheight + 4)

        Dim statement As String
        ' The status message differs when a Peltier is fitted.
        If instrument.usepeltier <> 0 Then
            statement = lang.dialogsnext(570, 1)
        Else
            statement = lang.dialogsnext(209, 1)
        End If

        sz = g.MeasureString(statement, stdfont)
        ' Text with no spaces cannot be word-wrapped by DrawString. Ever longer prefixes are
        ' measured until one is wider than the box, then the string is rebuilt with a space near
        ' that point so it can break there.
        If sz.Width > rectf.Width And Not statement.Contains(" ") Then
            ' For Japanese words which occupy more than the width of the box, divide without using spaces as a guide.
            Dim i As Integer = 1
            Do
                sz = g.MeasureString(statement.Substring(0, i), stdfont)
                i += 1
            Loop Until sz.Width > rectf.Width Or i = statement.Length
            statement = statement.Substring(0, i - 2) & " " & statement.Substring(i - 1)
        End If
        rectf.Y = 136 - footerheight + 4
        g2.DrawString(statement, stdfont, stdbrushblack, rectf, sf)

        g.DrawImage(bm, 0, footerheight + 4)
        g2.Dispose()
        bm.Dispose()
    End Sub

    ''' <summary>
    ''' Encodes the display state as three flag characters followed by the reading text, which the
    ''' draw routines peel off. The first is M when OD is 3 or more, else W. The second is T when
    ''' limlo+limhi is above 0. The third is M or B by stability. For example OD 1.2, no limits and
    ''' stabstatusvalue(2) with reading "12.34" give "WFB12.34".
    ''' </summary>
    Private Function formatmeasurement() As String
        Dim msg As String, strreading As String
        If result.saved <> 0 And result.stabstatus <> stabstatusvalue(0) Then
            ' Measurement details:
            ' Background - W or M
            ' Stability - T or F
            ' Error flag - M or B
            If pol.od >= 3 Then
                msg = "M"
            Else
                msg = "W"
            End If
            If (result.limlo + result.limhi) > 0 Then
                msg &= "T"
            Else
                msg &= "F"
            End If
            ' This branch already excludes stabstatusvalue(0), so the flag is M here only for
            ' stabstatusvalue(1).
            If result.stabstatus = stabstatusvalue(0) Or result.stabstatus = stabstatusvalue(1) Then
                msg &= "M"
            Else
                msg &= "B"
            End If
            strreading = ""
            variabledisplay(result.reading, result.numformat, strreading)
            msg = msg & strreading
        Else
            ' Suppress error flag.
            msg = "WFB------"
        End If
        Return msg
    End Function

    ''' <summary>
    ''' Draws the reading panel, 270 px wide, from the coded string of formatmeasurement. The
    ''' background comes from the first flag. The scale name is drawn in a light, outlined style on
    ''' the image background. The digit bitmaps are chosen from the flags, and a diagonal strike is
    ''' drawn when the second flag is T and limits are set.
    ''' </summary>
    Private Sub drawMeasDispParaResult(ByRef g As Graphics)
        Dim message As String, backgroundcolour As String
        Dim stabstatus As String, br As SolidBrush, bm() As Bitmap
        message = formatmeasurement()

        br = New SolidBrush(Color.White)
        backgroundcolour = message.Substring(0, 1)
        If backgroundcolour = "M" Then
            g.DrawImage(My.Resources.Res_7_Segment.background, 0, 0)
        Else
            g.FillRectangle(br, 0, 0, 270, 112)
        End If

        If backgroundcolour = "M" Then
            ' On the image background, the scale name is drawn eight times at one-pixel offsets
            ' around (13,4) and then once in black at the centre, which gives outlined text.
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 14, 5) ' Bottom right
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 14, 3) ' Top right
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 12, 5) ' Bottom left
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 12, 3) ' Top left
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 12, 4) ' Middle left
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 13, 3) ' Middle top
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 14, 4) ' Middle right
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 13, 5) ' Middle bottom
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, New SolidBrush(Color.Black), 13, 4) ' Center
        Else
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdinvbrush, 13, 4)
        End If

        ' Strips the background flag, then takes the stability flag, leaving the error flag at the
        ' front of the message.
        message = message.Substring(1)
        stabstatus = message.Substring(0, 1)
        message = message.Substring(1)

        ' An error flag of B selects the blue digit set, otherwise the mid-tone set. Each comes in
        ' a white or mid background variant. The flag character is removed before the digits are
        ' drawn.
        If message.Substring(0, 1) = "B" Then
            message = message.Substring(1)
            If backgroundcolour = "W" Then
                bm = bm7segsmallblueonwhite
            Else
                bm = bm7segsmallblueonmid
            End If
        Else
            message = message.Substring(1)
            If backgroundcolour = "W" Then
                bm = bm7segsmallmidonwhite
            Else
                bm = bm7segsmallmidonmid
            End If
        End If
        ' Digits are centred on x = 135, the middle of the 270 px panel.
        draw7seg(g, message, 135, 37, bm)

        If stabstatus = "T" Then
            If (result.limlo + result.limhi) > 0 Then
                Dim pen_ As New Pen(Color.Black, 3)
                g.DrawLine(pen_, 25, 30, 245, 103)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Two-row layout: the reading panel on the left and two labelled values on the right from x =
    ''' 270, at y 22 and 62. Everything is drawn into a 480 by 192 bitmap and copied once at
    ''' headerheight+4. Rows and number formats follow the selected method's scale equation.
    ''' </summary>
    Public Sub drawMeasDisp2Para(ByRef g As Graphics, Optional ByVal forceredraw As Boolean = False)
        Dim bm As Bitmap, g2 As Graphics
        Dim rect1 As RectangleF, rect2 As RectangleF
        Dim str1 As String = "", str2 As String = ""

        bm = New Bitmap(480, 192)
        g2 = Graphics.FromImage(bm)
        drawMeasDispParaResult(g2)
        g2.FillRectangle(stdinvbrush, 270, 0, Me.Width - 271, 112)
        rect1 = New RectangleF(343, 22, 90, 30)
        rect2 = New RectangleF(343, 62, 90, 30)
        g2.FillRectangle(stdinvbrush, CInt(rect2.X), CInt(rect2.Y), CInt(rect2.Width), CInt(rect2.Height))

        Select Case methods.items(methods.selected).scaleequation
            Case 104
                g2.DrawString("°z:", stdfont, stdbrushblack, 285, rect1.Y)
                ' When stability is stabstatusvalue(0), the first value shows dashes instead of a
                ' number.
                If result.stabstatus <> stabstatusvalue(0) Then
                    DrawStringRightAlign(g2, result.eqconsts(0).ToString("0.00"), stdfont, stdbrushblack, rect1)
                Else
                    DrawStringRightAlign(g2, "------", stdfont, stdbrushblack, rect1)
                End If
                g2.DrawString(lang.names(188), stdfont, stdbrushblack, 285, rect2.Y)
                DrawStringRightAlign(g2, result.eqconsts(3).ToString("0.00"), stdfont, stdbrushblack, rect2)
            Case 106
                g2.DrawString("°a:", stdfont, stdbrushblack, 285, rect1.Y)
                If result.stabstatus <> stabstatusvalue(0) Then
                    DrawStringRightAlign(g2, result.eqconsts(0).ToString("0.00"), stdfont, stdbrushblack, rect1)
                Else
                    DrawStringRightAlign(g2, "------", stdfont, stdbrushblack, rect1)
                End If
                g2.DrawString(lang.names(191), stdfont, stdbrushblack, 285, rect2.Y)
                DrawStringRightAlign(g2, result.eqconsts(3).ToString("0.000"), stdfont, stdbrushblack, rect2)
            Case Else
                g2.DrawString("°a:", stdfont, stdbrushblack, 285, rect1.Y)
                If result.stabstatus <> stabstatusvalue(0) Then
                    DrawStringRightAlign(g2, workings.degree.ToString(methods.selectedmethod.returndegaformat), stdfont, stdbrushblack, rect1)
                Else
                    DrawStringRightAlign(g2, "------", stdfont, stdbrushblack, rect1)
                End If

                Select Case methods.items(methods.selected).scaleequation
                    Case 102
                        g2.DrawString(lang.names(191), stdfont, stdbrushblack, 285, rect2.Y)
                        DrawStringRightAlign(g2, result.eqconsts(3).ToString("0.0000"), stdfont, stdbrushblack, rect2)
                    Case 105
                        g2.DrawString(lang.names(191), stdfont, stdbrushblack, 285, rect2.Y)
                        DrawStringRightAlign(g2, result.eqconsts(3).ToString("0.000"), stdfont, stdbrushblack, rect2)
                    Case Else
                        g2.DrawString(lang.names(193), stdfont, stdbrushblack, 285, rect2.Y)
                        DrawStringRightAlign(g2, result.eqconsts(2).ToString("0.00"), stdfont, stdbrushblack, rect2)
                End Select
        End Select
        drawMeasDispCommonItems(g2)
        g.DrawImage(bm, 0, headerheight + 4)
        bm.Dispose()
        g2.Dispose()
    End Sub

    ''' <summary>
    ''' Three-row variant with rows at y 9, 41 and 73. The first row is the angle in the method's
    ''' degree format. The second and third depend on the equation, and every equation but 107 shows
    ''' the tube length in whole millimetres in the third row.
    ''' </summary>
    Public Sub drawMeasDisp3Para(ByRef g As Graphics)
        Dim bm As Bitmap, g2 As Graphics
        Dim str1 As String = "", str2 As String = "", rect1 As RectangleF, rect2 As RectangleF, rect3 As RectangleF

        bm = New Bitmap(480, 192)
        g2 = Graphics.FromImage(bm)
        drawMeasDispParaResult(g2)
        g2.FillRectangle(stdinvbrush, 270, 0, Me.Width - 271, 112)
        rect1 = New RectangleF(343, 9, 90, 30)
        rect2 = New RectangleF(343, 41, 90, 30)
        rect3 = New RectangleF(343, 73, 90, 30)
        g2.DrawString("°a:", stdfont, stdbrushblack, 285, 13)
        If result.stabstatus <> stabstatusvalue(0) Then
            DrawStringRightAlign(g2, workings.degree.ToString(methods.selectedmethod.returndegaformat), stdfont, stdbrushblack, rect1)
        Else
            DrawStringRightAlign(g2, "------", stdfont, stdbrushblack, rect1)
        End If

        Select Case methods.items(methods.selected).scaleequation
            Case 107
                ' two results: Conc, and moisture content.
                g2.DrawString(lang.names(191), stdfont, stdbrushblack, 285, rect2.Y) ' w/v
                DrawStringRightAlign(g2, result.eqconsts(3).ToString("0.0000"), stdfont, stdbrushblack, rect2)
                g2.DrawString(lang.names(309), stdfont, stdbrushblack, 285, rect3.Y) ' moisture %
                DrawStringRightAlign(g2, result.eqconsts(4).ToString("0.00"), stdfont, stdbrushblack, rect3)
            Case 102
                ' two results: i) Conc, ii) tubelength.
                g2.DrawString(lang.names(191), stdfont, stdbrushblack, 285, rect2.Y)
                DrawStringRightAlign(g2, result.eqconsts(3).ToString("0.0000"), stdfont, stdbrushblack, rect2)
            Case 105
                ' two results: i) Conc, ii) tubelength.
                g2.DrawString(lang.names(191), stdfont, stdbrushblack, 285, rect2.Y)
                DrawStringRightAlign(g2, result.eqconsts(3).ToString("0.000"), stdfont, stdbrushblack, rect2)
            Case Else
                ' two results: i) Conc, ii) tubelength.
                g2.DrawString(lang.names(193), stdfont, stdbrushblack, 285, rect2.Y)
                DrawStringRightAlign(g2, result.eqconsts(2).ToString("0.00"), stdfont, stdbrushblack, rect2)
        End Select
        If methods.items(methods.selected).scaleequation <> 107 Then
            g2.DrawString(lang.names(189), stdfont, stdbrushblack, 285, rect3.Y)
            DrawStringRightAlign(g2, result.tubelength.ToString("0") & "mm", stdfont, stdbrushblack, rect3)
        End If
        drawMeasDispCommonItems(g2)
        g.DrawImage(bm, 0, headerheight + 4)
        bm.Dispose()
        g2.Dispose()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Four-row variant with rows at y 4, 30, 56 and 82. Rows 2 and 3 are filled only for equation
    ''' 107, and row 4 shows the tube length.
    ''' </summary>
    Public Sub drawMeasDisp4Para(ByRef g As Graphics)
        Dim bm As Bitmap, g2 As Graphics
        Dim str1 As String = "", str2 As String = "", rect1 As RectangleF, rect2 As RectangleF
        Dim rect3 As RectangleF, rect4 As RectangleF
        bm = New Bitmap(480, 192)
        g2 = Graphics.FromImage(bm)
        drawMeasDispParaResult(g2)
        g2.FillRectangle(stdinvbrush, 270, 0, Me.Width - 271, 112)
        rect1 = New RectangleF(343, 4, 90, 30)
        rect2 = New RectangleF(343, 30, 90, 30)
        rect3 = New RectangleF(343, 56, 90, 30)
        rect4 = New RectangleF(343, 82, 90, 30)
        drawMeasDispParaResult(g2)
        g2.DrawString("°a:", stdfont, stdbrushblack, 285, rect1.Y)
        If result.stabstatus <> stabstatusvalue(0) Then
            DrawStringRightAlign(g2, workings.degree.ToString(methods.selectedmethod.returndegaformat), stdfont, stdbrushblack, rect1)
        Else
            DrawStringRightAlign(g2, "------", stdfont, stdbrushblack, rect1)
        End If

        Select Case methods.items(methods.selected).scaleequation
            Case 107
                g2.DrawString(lang.names(191), stdfont, stdbrushblack, 285, rect2.Y) ' w/v
                DrawStringRightAlign(g2, result.eqconsts(3).ToString("0.0000"), stdfont, stdbrushblack, rect2)
                g2.DrawString(lang.names(309), stdfont, stdbrushblack, 285, rect3.Y) ' moisture %
                DrawStringRightAlign(g2, result.eqconsts(4).ToString("0.00"), stdfont, stdbrushblack, rect3)
        End Select
        g2.DrawString(lang.names(189), stdfont, stdbrushblack, 285, rect4.Y)
        DrawStringRightAlign(g2, result.tubelength.ToString("0") & "mm", stdfont, stdbrushblack, rect4)
        drawMeasDispCommonItems(g2)
        g.DrawImage(bm, 0, headerheight + 4)
        bm.Dispose()
        g2.Dispose()

    End Sub

    ''' <summary>
    ''' Screen for saved = 1. It shows a 60 by 60 animation frame (eight frames, advanced on each
    ''' call) and a status line. The line says the buffer is filling until the buffer is stable,
    ''' then gives stability progress according to the method's stability mode.
    ''' </summary>
    Public Sub drawMeasDispStabilising(ByRef g As Graphics)
        Dim str1 As String = "", str2 As String = "", bm As Bitmap, g2 As Graphics
        Dim rect1 As Rectangle, rect2 As Rectangle
        Dim strstable As String

        Static line As Integer = 0

        Dim bld As New StringBuilder()
        bm = New Bitmap(480, 192)
        g2 = Graphics.FromImage(bm)
        g2.FillRectangle(stdbrushwhite, 0, 0, 480, 112)
        rect2 = New Rectangle(60 * line, 0, 60, 60)
        rect1 = New Rectangle(28, 28, 60, 60)
        g2.DrawImage(My.Resources.bm_smallergreyonwhite, rect1, rect2, GraphicsUnit.Pixel)

        Dim timetilstable As Integer

        If pol.polbufstatus <> classPol.polbufstatuses.stable Then
            strstable = lang.names(130)
        Else
            If methods.selectedmethod.stability.mode = 1 Then
                ' Mode 1 counts down: noof minus the seconds since the buffer filled, rounded by
                ' CInt and never below 0. For example noof 30 and 12.4 s elapsed give 18. At
                ' exactly 1, "seconds" becomes "second", which only affects text that contains
                ' that English word.
                timetilstable = CInt(methods.selectedmethod.stability.noof - pol.timerBufferFull.Elapsed.TotalSeconds)
                If timetilstable < 0 Then
                    timetilstable = 0
                End If
                bld.AppendFormat(lang.dialogs(294), timetilstable.ToString("0"))
                strstable = bld.ToString
                If timetilstable = 1 Then
                    strstable = strstable.Replace("seconds", "second")
                End If
            Else
                ' Other modes show the stability tolerance value, the seconds spent within
                ' tolerance so far and the required count.
                bld.AppendFormat(lang.dialogs(296), methods.selectedmethod.stability.value.ToString("0.0"), tec.teccontrol.timerInStabTol.Elapsed.TotalSeconds.ToString("0"), methods.items(methods.selected).stability.noof.ToString()).ToString()
                strstable = bld.ToString
            End If
        End If

        g2.DrawString(lang.names(120), stdfontbold, New SolidBrush(Color.Black), 112, 32)
        g2.DrawString(strstable, stdfont, New SolidBrush(Color.Black), 112, 56)

        drawMeasDispCommonItems(g2)
        g.DrawImage(bm, 0, headerheight + 4)
        bm.Dispose()
        g2.Dispose()
        line += 1
        If line > 7 Then
            line = 0
        End If

    End Sub

    ''' <summary>
    ''' Standard layout: large digits across the full width, centred at Me.Width/2 and 13 px down,
    ''' with the same flag handling as the parameter panel. A 5 px diagonal is drawn across the
    ''' reading when the limits flag is T.
    ''' </summary>
    Public Sub drawMeasDispStd(ByRef g As Graphics)
        Dim str1 As String = "", str2 As String = "", bm As Bitmap, g2 As Graphics, backgroundcolour As String
        Dim stabstatus As String, br As SolidBrush
        bm = New Bitmap(480, 192)
        g2 = Graphics.FromImage(bm)
        str1 = formatmeasurement()
        br = New SolidBrush(Color.White)
        backgroundcolour = str1.Substring(0, 1)
        If backgroundcolour = "M" Then
            br.Color = COLOUR_PALETTE_FLINTGREY
            g2.DrawImage(My.Resources.Res_7_Segment.background, 0, 0)
        Else
            g2.FillRectangle(br, 0, 0, 480, 112)
        End If
        str1 = str1.Substring(1)
        stabstatus = str1.Substring(0, 1)
        str1 = str1.Substring(1)
        If str1.Substring(0, 1) = "B" Then
            str1 = str1.Substring(1)
            If backgroundcolour = "W" Then
                draw7seg(g2, str1, Me.Width / 2, 13, bm7seglargeblueonwhite)
            Else
                draw7seg(g2, str1, Me.Width / 2, 13, bm7seglargeblueonmid)
            End If
        Else
            str1 = str1.Substring(1)
            If backgroundcolour = "W" Then
                draw7seg(g2, str1, Me.Width / 2, 13, bm7seglargemidonwhite)
            Else
                draw7seg(g2, str1, Me.Width / 2, 13, bm7seglargemidonmid)
            End If
        End If
        If stabstatus = "T" Then
            Dim pen_ As New Pen(Color.Black, 5)
            g2.DrawLine(pen_, 40, 7, 439, 106)
        End If
        drawMeasDispCommonItems(g2)
        g.DrawImage(bm, 0, headerheight + 4)
        bm.Dispose()
        g2.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a string in a seven-segment font, centred on x. A space is inserted before every "1"
    ''' so narrow ones take a full cell: "12.1" is drawn as " 12. 1".
    ''' </summary>
    Public Sub drawlarge7seg(ByRef g As Graphics, ByVal s As String, ByRef f As Font, ByVal x As Integer, ByVal y As Integer, ByRef b As Brush)
        Dim digits As Byte
        Dim sz As SizeF
        Dim spaced As String = ""
        Dim i As Integer
        For i = 0 To s.Length - 1
            If s.Substring(i, 1) <> "1" Then
                digits += 1
            Else
                spaced &= " "
            End If
            spaced &= s.Substring(i, 1)
        Next
        sz = g.MeasureString(spaced, f)
        g.DrawString(spaced, f, b, x - sz.Width / 2, y)
    End Sub

    ''' <summary>
    ''' Draws a reading from glyph bitmaps centred on x. Indexes 0 to 9 are digits, 10 is "-", 11 is
    ''' any other character and 12 is the decimal point. Each cell is 1.13 glyph widths. Points take
    ''' no cell and are drawn in a second pass, overlapping the preceding digit's cell at 0.849
    ''' widths across and 0.88 heights down.
    ''' </summary>
    Public Sub draw7seg(ByRef g As Graphics, ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByRef bm() As Bitmap)
        Dim bm2 As Image
        Dim pos As Integer, digits As Integer, i As Integer, x2 As Integer, imageWidth As Integer, imageHeight As Integer
        Dim littlepoint_x As Integer, tempstring As String = ""
        pos = 0
        digits = 0
        imageWidth = bm(0).Width * 1.13
        imageHeight = bm(0).Height * 0.88
        littlepoint_x = bm(0).Width * 0.849
        For i = 1 To s.Length
            If s.Substring(i - 1, 1) <> "." Then digits += 1
        Next
        ' With glyphs 40 by 60, imageWidth is 45. For "12.3" three cells are counted, so with x =
        ' 240 the first cell starts at 172 (172.5 rounded to even). The point then lands at 172 +
        ' 45 + 34 = 251, 53 px below y.
        x2 = x - digits * imageWidth / 2
        For i = 0 To s.Length - 1
            If s.Substring(i, 1) <> "." Then
                Select Case s.Substring(i, 1)
                    Case "0" : bm2 = bm(0)
                    Case "1" : bm2 = bm(1)
                    Case "2" : bm2 = bm(2)
                    Case "3" : bm2 = bm(3)
                    Case "4" : bm2 = bm(4)
                    Case "5" : bm2 = bm(5)
                    Case "6" : bm2 = bm(6)
                    Case "7" : bm2 = bm(7)
                    Case "8" : bm2 = bm(8)
                    Case "9" : bm2 = bm(9)
                    Case "-" : bm2 = bm(10)
                    Case Else : bm2 = bm(11)
                End Select
                g.DrawImage(bm2, x2 + imageWidth * pos, y)
                pos += 1
            End If
        Next

        pos = 0
        For i = 0 To s.Length - 1
            If s.Substring(i, 1) = "." Then
                g.DrawImage(bm(12), x2 + (imageWidth * (pos - 1) + littlepoint_x), y + imageHeight)
            Else
                pos += 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Only the half-second timer is switched. The one-second header timer keeps running.
    ''' </summary>
    Private Sub backgroundtasksenabled(value As Boolean)
        TimerHalfSecond.Enabled = value
    End Sub

    ''' <summary>
    ''' Recomputes the four captions from the current state. Keys A and B are offered only after
    ''' auto-zero, once the buffer status is above 1. Each picture box is refreshed only when its
    ''' caption changed, and that repaint updates the tag the click handlers read.
    ''' </summary>
    Private Sub UpdateSoftkeys()
        Dim i As Integer
        Dim prevsoftkeys(4) As String
        For i = 0 To UBound(softKeys)
            prevsoftkeys(i) = softKeys(i)
        Next
        If autozero = AUTOZERODONE And pol.polbufstatus > 1 Then
            ' In stability mode 0, zero is always offered. In other modes it is offered only when
            ' saved is 2 or 3.
            If methods.selectedmethod().stability.mode = 0 Then
                softKeys(0) = lang.names(6)
            Else
                If result.saved = 2 Or result.saved = 3 Then
                    softKeys(0) = lang.names(6)
                Else
                    softKeys(0) = ""
                End If
            End If
            ' Record mode 5 always offers B. Modes 1 and 4 offer it, and modes 2 and 3 offer it
            ' with a different caption, only when saved is 2. Otherwise B is blank.
            If config.record.mode = 5 Then
                softKeys(1) = lang.keyrefs(33)
            ElseIf (config.record.mode = 1 Or config.record.mode = 4) And result.saved = 2 Then
                softKeys(1) = lang.keyrefs(33)
            ElseIf (config.record.mode = 2 Or config.record.mode = 3) And result.saved = 2 Then
                softKeys(1) = lang.keyrefs(20)
            Else
                softKeys(1) = ""
            End If
        Else
            softKeys(0) = ""
            softKeys(1) = ""
        End If
        If methods.usemethods <> 0 Then
            ' With methods in use, the first hidenom*2 items are hidden from the chooser. With
            ' hiding on and at most two methods, the list would be empty, so key C is blanked.
            If methods.hidenom <> 0 And methods.items.Count <= 2 Then
                softKeys(2) = ""
            Else
                softKeys(2) = lang.keyrefs(3)
            End If
        Else
            softKeys(2) = lang.keyrefs(32)
        End If
        softKeys(3) = lang.keyrefs(2)
        If softKeys(0) <> prevsoftkeys(0) Then picboxSoftA.Refresh()
        If softKeys(1) <> prevsoftkeys(1) Then picboxSoftB.Refresh()
        If softKeys(2) <> prevsoftkeys(2) Then picboxSoftC.Refresh()
        If softKeys(3) <> prevsoftkeys(3) Then picboxSoftD.Refresh()
    End Sub

    ''' <summary>
    ''' Fills the band below the reading, from y = 112. On the right, when config.disp.configuration
    ''' is set, it shows the method name, scale, TC and tube length at x = 260. On the left, if
    ''' enabled, it shows temperature and OD. It also updates the stability progress bar. Once a
    ''' result is saved (saved 2 or more), the saved result's method, scale and TC are shown instead
    ''' of the live selection.
    ''' </summary>
    Private Sub drawMeasDispCommonItems(ByRef gb As Graphics)
        Dim cm As classmethods.classmethod, txt As String, sameline As Boolean
        Dim font1 As Font = stdfont, font2 As Font = New Font(stdwestfontface, 15.0!), rectf As New RectangleF(260, 0, 190, 20)
        Dim sb As New SolidBrush(Color.Black)

        sameline = True

        Dim sz2 As SizeF, sz As SizeF, showprogress As Boolean
        Dim showtubelen As Boolean = True
        cm = New classmethods.classmethod
        gb.FillRectangle(New SolidBrush(COLOUR_PALETTE_GOOSEGREY), 0, 112, screenwidth, screenheight - 112 - headerheight - footerheight - 8)

        If sameline Then
            ' Tube length is shown only without methods and when the selected method's tube length
            ' does not round to 0.
            If methods.usemethods Or methods.selectedmethod().tubelength.ToString("0") = "0" Then
                showtubelen = False
            End If
        End If

        If config.disp.configuration <> 0 Then
            If result.saved >= 2 Then
                cm = result.method
            Else
                cm = methods.selectedmethod()
            End If
            Dim h As Integer, y As Integer
            ' With a method name or tube length to fit, narrow bold fonts and 23 px rows starting
            ' at y 116 are used. Otherwise rows are 35 px apart starting at y 121.
            If methods.usemethods <> 0 Or showtubelen Then
                font1 = New Font(stdnarrowfontface, 15.0!, FontStyle.Bold)
                font2 = New Font(stdwestnarrowfontface, 15.0!, FontStyle.Bold)
                y = 116
                h = 23
                If methods.usemethods <> 0 Then
                    gb.DrawString(lang.names(138), font1, sb, 260, y)
                    txt = cm.name
                    rectf.Y = y

                    sz2 = gb.MeasureString(lang.names(138), font1)
                    rectf.X = 260 + sz2.Width + 4
                    rectf.Width = 450 - rectf.X
                    DrawStringRightAlign(gb, txt, font2, sb, rectf)

                    y = y + h
                    rectf = New RectangleF(260, 0, 190, 20)
                End If
            Else
                y = 121
                h = 35
            End If

            sz2 = gb.MeasureString(lang.names(102), font1)
            gb.DrawString(lang.names(102), font1, sb, 260, y)
            Dim displaychar_good As Boolean = True
            If result.saved >= 2 Then
                txt = result.selectedscale
            Else
                txt = scales.returnid(methods.selectedmethod().scale)
            End If

            Select Case methods.selectedmethod.scaleequation
                Case 100, 101, 1
                    ' For equations 100, 101 and 1, a multiplier outside 0.99 to 1.01 is appended.
                    ' With equation 100 and a range other than 3 the id is wrapped, giving
                    ' "(ID+r)x2.0" for multi 2. A decorated text no longer matches a scale name,
                    ' so the long-name swap is skipped.
                    If cm.multi > 1.01 Or cm.multi < 0.99 Then
                        If cm.range <> 3 And cm.scaleequation = 100 Then
                            txt = "(" & txt & "+r)x" & cm.multi.ToString("0.0")
                        Else
                            txt = txt & " x " & cm.multi.ToString("0.0")
                        End If
                        displaychar_good = False
                    Else
                        If cm.range <> 3 And cm.scaleequation() = 100 Then
                            txt = txt & "+r"
                            displaychar_good = False
                        End If
                    End If
            End Select

            Dim ls As String

            If displaychar_good = True Then
                ' The scale's long name replaces its id only if label width + name width + 8 px is
                ' less than 190, the space right of x 260. A 60 px label with a 130 px name gives
                ' 198, so the id is kept.
                If scales.findindex(txt, False) >= 0 Then
                    ls = scales.items(scales.findindex(txt, False)).name
                    sz = gb.MeasureString(ls, font2)
                    If sz2.Width + sz.Width + 8 < rectf.Left + rectf.Width - 260 Then txt = ls
                End If
            End If

            rectf.Y = y
            DrawStringRightAlign(gb, txt.Replace("'", "°"), font2, stdbrushblack, rectf)
            y += h
            sz2 = gb.MeasureString(lang.names(90), font1)
            gb.DrawString(lang.names(90), font1, sb, 260, y)

            If result.saved >= 2 Then
                txt = result.selectedtc
            Else
                txt = tcs.returnid(methods.selectedmethod().tc)
            End If
            ' The same fit test picks the TC's long name over its id.
            If tcs.findindex(txt, False) >= 0 Then
                ls = tcs.items(tcs.findindex(txt, False)).name
                sz = gb.MeasureString(ls, font2)
                If sz2.Width + sz.Width + 8 < rectf.Left + rectf.Width - 260 Then txt = ls
            End If

            rectf.Y = y
            DrawStringRightAlign(gb, txt, font2, sb, rectf)
            If showtubelen Then
                y += h
                gb.DrawString(lang.names(275), font1, sb, 260, y)
                rectf.Y = y
                DrawStringRightAlign(gb, methods.selectedmethod().returntubelentext(False, True), font2, stdbrushblack, rectf)
            End If
        End If

        font2 = New Font(stdwestfontface, 15.0!, FontStyle.Bold)
        rectf.X = 30

        ' Temperature and OD are shown only once a result is saved. Until then they are "-.-", and
        ' OD is also "-.-" for stabstatusvalue(0).
        If config.disp.temp <> 0 Then
            rectf.Y = 121
            gb.DrawString(lang.names(91), stdfontbold, sb, 30, rectf.Y)
            If result.saved >= 2 Then
                txt = result.temp(0).ToString("0.0")
            Else
                txt = "-.-"
            End If
            DrawStringRightAlign(gb, txt, font2, sb, rectf)
        End If

        If config.disp.od <> 0 Then
            rectf.Y = 156
            gb.DrawString(lang.names(212) & ":", stdfontbold, stdbrushblack, 30, rectf.Y)
            If result.saved >= 2 Then
                If result.stabstatus <> stabstatusvalue(0) Then
                    txt = result.od.ToString("0.0")
                Else
                    txt = "-.-"
                End If
            Else
                txt = "-.-"
            End If
            DrawStringRightAlign(gb, txt, font2, sb, rectf)
        End If

        ' The progress bar always shows in stability mode 0. In other modes it is hidden once a
        ' result is saved.
        showprogress = True
        If methods.selectedmethod.stability.mode = 0 Then
            drawPolBufBar(Av, BsVertProgressBar1)
        Else
            If result.saved < 2 Then
                drawPolBufBar(Av, BsVertProgressBar1)
            Else
                showprogress = False
            End If
        End If
        BsVertProgressBar1.Visible = showprogress
    End Sub

    ''' <summary>
    ''' Saves, prints or reports the current result according to config.record.mode. The flow is:
    ''' check storage space, warn when calibration is overdue, collect user, batch and extra entries
    ''' (any cancel stops the rest), then output. The logged-in user is restored at the end, so a
    ''' login made only to record the user does not persist.
    ''' </summary>
    Private Sub saveorprintresult()
        Dim prevloggedin As Byte
        Dim resultsfull As Boolean
        Dim g As Graphics = Me.CreateGraphics
        prevloggedin = users.loggedin
        resultsfull = False
        Dim noofresults As Integer
        Dim status As Boolean
        Dim msg As String
        If config.record.mode = 2 Then
            msg = lang.dialogs(24)
        ElseIf config.record.mode = 3 Then
            msg = lang.dialogs(25)
        Else
            msg = lang.dialogs(23)
        End If
        Dim sb As StringBuilder
        Dim ts As TimeSpan
        Dim scaleindex As Integer
        Dim saved As Boolean
        ' Modes 2 and 3 store results. At MAXSAVEDRESULTS the user is told storage is full, and
        ' the save is later skipped while printing in mode 3 can still go ahead.
        If config.record.mode = 2 Or config.record.mode = 3 Then
            noofresults = result.noofsavedresults(False)
            If noofresults < MAXSAVEDRESULTS Then
                msg = msg & " (" & (noofresults + 1).ToString() & ")"
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(493), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False)
                resultsfull = True
            End If
        End If
        status = True
        If config.calib.overdue(calib.current.lastspanday) Then
            ts = Now.Subtract(calib.current.lastspanday)
            msg = lang.dialogsnext(211, 2)
            sb = New StringBuilder()
            sb.AppendFormat(msg, ts.Days.ToString("0"))
            ' Only the button that returns 8 continues past the overdue-calibration warning, and
            ' that choice is logged with the days since the last span. Any other answer stops the
            ' save.
            If msgpopup.showdialog(lang.dialogs(9), sb.ToString(), lang.keyrefsmuli(New Integer() {1, 0, 0, 21}), 3, False, False, False, False, False) = 8 Then
                syslog.add(classsyslog.types.warning, "Calibration warning ignored. (" & ts.Days.ToString() & " days since last span)")
            Else
                status = False
            End If
        End If
        If status Then
            ' And binds tighter than Or. The user is asked for in every mode except mode 4 once
            ' statistics readings already exist, so a series asks only on its first reading.
            If config.record.mode <> 4 Or config.record.mode = 4 And statresults.count = 0 Then collectuserdetails(status)
        End If
        If status Then
            If config.glp.batch <> 0 Then
                collectbatchdetails(status)
            Else
                result.batch = "-"
            End If
        End If
        If status Then
            If instrument.special_jaldevan Then special_jaldevan_collectextradetails(status)
        End If
        If status Then
            scaleindex = scales.findindex(methods.items(methods.selected).scale, True)
            ' Extra entries depend on the scale equation. Most are asked for only when the scale's
            ' consts(1) is above 0, but equation 104 asks only when it is 0. A cancel sets status
            ' to False.
            Select Case scales.items(scaleindex).equation
                Case 102, 107
                    If scales.items(scaleindex).consts(1) > 0 Then status = specificrotationdata()
                Case 103
                    If scales.items(scaleindex).consts(1) > 0 Then status = concdata()
                Case 104
                    If scales.items(scaleindex).consts(1) = 0 Then status = puritydata()
                Case 105
                    If scales.items(scaleindex).consts(1) > 0 Then status = perinvsucrosedata()
                Case 106
                    If scales.items(scaleindex).consts(1) > 0 Then status = percentchangedata()
            End Select
        End If
        If status Then
            ' When batch entry is on, output goes ahead only if the batch text dialog was not
            ' quit.
            If config.glp.batch <> 0 And alphain.action <> classalphain.alphainaction.quit Or config.glp.batch = 0 Then
                If status Then
                    If config.record.mode = 2 Then
                        msg = lang.dialogs(24)
                    ElseIf config.record.mode = 3 Then
                        msg = lang.dialogs(25)
                    Else
                        msg = lang.dialogs(23)
                    End If
                    If config.record.mode = 2 Or config.record.mode = 3 Then
                        ' The count is re-read so the popup shows the number this result will
                        ' take.
                        noofresults = result.noofsavedresults(False)
                        msg = msg & " (" & (noofresults + 1).ToString() & ")"
                    End If
                    If config.record.mode <> 4 And config.record.mode <> 5 Then DrawPopupMessage(g, msg, stdfont, "")
                    saved = False
                    ' Modes 1 and 3 print, to PDF when config.record.printer is 3. Modes 2 and 3
                    ' then store in the database, provided printing succeeded and storage is not
                    ' full. Any output marks saved, which adds the phase to the statistics.
                    If config.record.mode = 1 Or config.record.mode = 3 Then
                        If config.record.printer = 3 Then
                            status = pdfoutput.createsingle("", pdfoutput.createfilename(result.datenum))
                        Else
                            status = printresult()
                        End If
                        saved = True
                    End If
                    If status And (config.record.mode = 2 Or config.record.mode = 3) And Not resultsfull Then
                        result.savetodatabase()
                        saved = True
                    End If
                    If saved Then statsreadings.recordreading(pol.phaseavg)
                    If config.record.mode = 4 Then My.Forms.frmPrintStatistics.ShowDialog()
                    ' Setting saved to 3 keeps key A's caption offered in the non-zero stability
                    ' modes, as UpdateSoftkeys tests for 2 or 3.
                    If status Then result.saved = 3
                    If config.record.mode = 5 Then
                        ' The run records the readings the sensor thread takes, so it runs while the
                        ' form is shown and is paused again after, as formLeaving left it.
                        pol.pause = False
                        My.Forms.frmMultiResults.ShowDialog()
                        pol.pause = True
                    End If
                    ' LIMS output is sent for single results only, not for statistics (mode 4) or
                    ' multi-result runs (mode 5).
                    If status And config.record.mode <> 5 And config.record.mode <> 4 Then
                        If config.record.limsformat > 0 Then
                            outputlimsresult("")
                        End If
                    End If
                    drawMeasDisp(g, False)
                    UpdateSoftkeys()
                End If
            End If
        End If
        users.loggedin = prevloggedin
    End Sub

    ''' <summary>
    ''' Fills result.user by config.glp.loguser. 3 requires a login and uses that user's name. 1
    ''' takes a number from 0 to 99. 2 takes text of up to 24 characters, pre-filled with the last
    ''' user when bit 2 of rememberlast is set. Any other value gives "-". A cancelled entry sets
    ''' status to False.
    ''' </summary>
    Private Sub collectuserdetails(ByRef status As Boolean)
        Dim caption As String
        Dim logincaption As String = lang.names(160) & ":"
        caption = lang.names(71)
        If instrument.special_jaldevan Then
            logincaption = "Analyst:"
            caption = "Analyst:"
        End If
        If config.glp.loguser = 3 Then
            If users.loggedin = 0 Then
                status = users.login(lang.dialogs(11), COLOUR_BUTTON_BLUE, logincaption)
                result.user = users.member(users.loggedin).actualname
            Else
                result.user = users.member(users.loggedin).actualname
            End If
        ElseIf config.glp.loguser = 1 Then
            numin.title = lang.dialogs(11)
            numin.caption = caption
            numin.dform = 128
            numin.minst = classnumin.states.blank
            numin.maxst = classnumin.states.blank
            If IsNumeric(result.user) Then
                numin.value = CInt(result.user)
            Else
                numin.value = 0
            End If
            numin.showdialoglimitedrange(0, 99, False)
            If numin.action = classnumin.actionresults.entered Then
                result.user = numin.value.ToString()
            Else
                status = False
            End If
        ElseIf config.glp.loguser = 2 Then
            alphain.title = lang.dialogs(11)
            alphain.caption = caption
            alphain.maxtextlen = 24
            alphain.allowcase = True
            alphain.lcase = True
            If (config.glp.rememberlast And 2) <> 0 Then
                alphain.text = result.user
            Else
                alphain.text = "-"
            End If
            alphain.showdialog()
            If alphain.action = classalphain.alphainaction.enter Then
                result.user = alphain.text
            Else
                status = False
            End If
        Else
            result.user = "-"
        End If
    End Sub

    ''' <summary>
    ''' Fills result.batch by config.glp.batch, except in mode 4 after the first reading of a
    ''' series. 2 takes text. 1 takes a number from 0 to 32000. 3 takes a number from 0 to 9999,
    ''' prefixed with the date as two-digit year, month and day. The last number is kept in
    ''' lastbatch for the next entry.
    ''' </summary>
    Private Sub collectbatchdetails(ByRef status As Boolean)
        Dim allowcase As Boolean
        Dim caption As String
        Dim batchdate As DateTime = Now
        caption = lang.names(70)
        Dim maxlen As Integer = 14
        allowcase = False
        If instrument.special_jaldevan Then
            caption = "Sample ID:"
            maxlen = 24
            allowcase = True
        End If
        If config.record.mode <> 4 Or config.record.mode = 4 And statresults.count = 0 Then
            If config.glp.batch = 2 Then
                alphain.title = lang.dialogs(11)
                alphain.caption = caption
                alphain.maxtextlen = maxlen
                alphain.allowcase = allowcase
                alphain.lcase = True
                If (config.glp.rememberlast And 1) <> 0 Then
                    alphain.text = result.batch
                Else
                    alphain.text = "-"
                End If
                alphain.showdialog()
                If alphain.action = classalphain.alphainaction.enter Then
                    result.batch = alphain.text
                Else
                    status = False
                End If
                alphain.allowcase = False
            ElseIf config.glp.batch = 1 Or config.glp.batch = 3 Then
                numin.title = lang.dialogs(11)
                numin.caption = caption
                numin.dform = 128
                numin.minst = classnumin.states.blank
                numin.maxst = classnumin.states.blank
                numin.value = lastbatch
                ' Incrementing happens with autoincr, and always for batch type 3. Passing the
                ' limit wraps to 0, so 9999 under type 3 becomes 0.
                If config.glp.autoincr Or config.glp.batch = 3 Then
                    numin.value = numin.value + 1
                    If config.glp.batch = 3 And numin.value > 9999 Then
                        numin.value = 0
                    ElseIf config.glp.batch = 1 And numin.value > 32000 Then
                        numin.value = 0
                    End If
                End If
                If config.glp.batch = 3 Then
                    numin.showdialoglimitedrange(0, 9999, False)
                Else
                    numin.showdialoglimitedrange(0, 32000, False)
                End If
                If numin.action = classnumin.actionresults.entered Then
                    If config.glp.batch = 1 Then
                        result.batch = numin.value.ToString("0")
                    Else
                        ' With type 3 and value 42, the batch is six date digits followed by
                        ' "0042".
                        result.batch = batchdate.Year.ToString().Substring(2, 2) & batchdate.Month.ToString("00") & batchdate.Day.ToString("00") & numin.value.ToString("0000")
                    End If
                    lastbatch = CInt(numin.value)
                Else
                    status = False
                End If
                alphain.action = numin.action
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the result to the printer: header, data lines, two blank lines, then a form feed. A
    ''' network printer (type 4) connection is closed afterwards. It returns False only when the
    ''' printer connection could not be opened.
    ''' </summary>
    Private Function printresult() As Boolean
        Dim sb As StringBuilder
        Dim status As Boolean
        Dim sw As Stopwatch
        Dim strreading As String = formatreading(result.reading, result.numformat)
        sw = New Stopwatch
        sb = New StringBuilder
        status = True
        If openprinterconnection() Then
            If status And config.record.mode = 1 Or config.record.mode = 3 Then
                print24columnheader(False, True)
                print24columndata()
                sendstringtoprinter("\r\n\r\n", 255)
            End If
            sendformfeedtoprinter(config.record.printer)
            If config.record.printer = 4 Then closenetworkprinterconnection()
        Else
            status = False
        End If
        Return status
    End Function

    ''' <summary>
    ''' Sends the result in LIMS form: CSV plus CR LF for format 1, XML for format 2. Destination 0
    ''' is the ftdi serial link. Destination 1 is a UDP broadcast to port 11000. Destination 2 is a
    ''' file on a USB disk. The filename argument is ByRef: an empty one is replaced with the new
    ''' file's path, and a given one is appended to.
    ''' </summary>
    Public Function outputlimsresult(Optional ByRef filename As String = "") As Boolean
        Dim output As String = ""
        Dim status As Boolean = True
        If config.record.limsformat = 1 Then
            output = result.outputcsv(False, False, True)
            output &= vbCrLf
        ElseIf config.record.limsformat = 2 Then
            output = result.outputxml()
        End If
        Dim broadcastaddress() As Byte, sendbytes() As Byte
        Dim ipaddr As IPAddress
        Dim udp As UdpClient
        Dim dirpath As String, ext As String
        Dim sw As StreamWriter
        If config.record.limsdest = 0 Then
            If opencsvconnection() Then
                ' The serial path is used only while an ftdi handle is open. A failed write warns
                ' the user, closes the handle and sets it to 0, so later calls skip this link.
                If ftdi_com_handle <> 0 Then
                    If Not serialinterface_write("USB Serial", output) Then
                        msgpopup.showdialog(lang.names(325), lang.dialogsnext(558, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False)
                        FT_Close(ftdi_com_handle)
                        ftdi_com_handle = 0
                    End If
                End If
            End If
        ElseIf config.record.limsdest = 1 Then
            broadcastaddress = New Byte() {255, 255, 255, 255}
            ipaddr = New IPAddress(broadcastaddress)
            udp = New UdpClient()
            udp.Connect(ipaddr, 11000)
            sendbytes = Encoding.ASCII.GetBytes(output)
            udp.Send(sendbytes, sendbytes.Length)
        ElseIf config.record.limsdest = 2 Then
            dirpath = ""
            ' Keeps asking for a USB disk until one is found. The answer that returns 1 gives up,
            ' and the function then returns False.
            Do While Not usbdisk.singleusbdiskname(dirpath) And status
                If msgpopup.showdialog(lang.names(350), lang.dialogsnext(514, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 24}), 3, False, False, False, False, False) = 1 Then status = False
            Loop
            If status And dirpath <> "" Then
                ext = "csv"
                If config.record.limsformat = 2 Then ext = "xml"
                dirpath &= "\"
                Try
                    ' The file goes in <disk>\<serial number>\LIMS Data\, named by the time down
                    ' to the second. Any file system error returns False.
                    If Not Directory.Exists(dirpath & instrument.serialno) Then Directory.CreateDirectory(dirpath & instrument.serialno)
                    dirpath = dirpath & instrument.serialno & "\"
                    If Not Directory.Exists(dirpath & "LIMS Data") Then Directory.CreateDirectory(dirpath & "LIMS Data")
                    If filename = "" Then
                        dirpath = dirpath & "LIMS Data\" & Now.ToString("yyyyMMddHHmmss") & "." & ext
                        filename = dirpath
                    Else
                        dirpath = filename
                    End If
                    sw = New StreamWriter(dirpath, True)
                    sw.Write(output)
                    sw.Close()
                    sw.Dispose()
                Catch ex As Exception
                    status = False
                End Try
            End If
        End If
        Return status
    End Function

    ''' <summary>
    ''' Prints the result as 24-column lines, one send per line: time, date and tube length, then
    ''' lines set by the scale equation, then reading, stability, temperature and OD. When stability
    ''' is stabstatusvalue(0), the reading and OD print as dashes.
    ''' </summary>
    Public Sub print24columndata()
        Dim sb As New StringBuilder()
        Dim strreading As String = ""
        sb.AppendFormat("Time:      {0}\r\n", result.time)
        sendstringtoprinter(sb.ToString(), 255)
        sb.Length = 0
        sb.AppendFormat("Date:      {0}\r\n", result.vdate)
        sendstringtoprinter(sb.ToString(), 255)
        sb.Length = 0
        sb.AppendFormat("Tube Len:  (mm) {0}\r\n", methods.selectedmethod().returntubelentext(True, False))
        sendstringtoprinter(sb.ToString(), 255)
        sb.Length = 0
        Select Case scales.items(scales.findindex(methods.items(methods.selected).scale, True)).equation
            Case 102
                sb.AppendFormat("Angle:     {0:" & methods.selectedmethod().returndegaformat() & "}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
                sb.AppendFormat("Conc:(g/100cm3) {0:0.0000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
            Case 107
                sb.AppendFormat("Conc:(g/100cm3) {0:0.0000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString(), config.record.printer)
                sb.Length = 0
                sb.AppendFormat("Moisture %:{0:0.00}\r\n", result.eqconsts(4))
                sendstringtoprinter(sb.ToString(), config.record.printer)
                sb.Length = 0
            Case 103
                sb.AppendFormat("Angle:     {0:" & methods.selectedmethod().returndegaformat() & "}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
                sb.AppendFormat("Spec. rot: {0:0.00}\r\n", result.eqconsts(2))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
            Case 104
                sb.AppendFormat("'Z:        {0:0.00}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
                sb.AppendFormat("Brix:      {0:0.00}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
                ' The sucrose line is printed only when consts(3) of the "purity" scale is 2.
                If CInt(scales.returnscale("purity").consts(3)) = 2 Then
                    sb.AppendFormat("Sucrose:   {0:0.000}\r\n", result.eqconsts(5))
                    sendstringtoprinter(sb.ToString(), 255)
                    sb.Length = 0
                End If
            Case 105
                sb.AppendFormat("Angle:     {0:" & methods.selectedmethod().returndegaformat() & "}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
                sb.AppendFormat("Conc (g/l):{0:0.000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
            Case 106
                sb.AppendFormat("Angle:     {0:" & methods.selectedmethod().returndegaformat() & "}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
                sb.AppendFormat("Conc (g/l):{0:0.000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString(), 255)
                sb.Length = 0
        End Select
        strreading = formatreading(result.reading, result.numformat)
        If result.stabstatus = stabstatusvalue(0) Then
            sb.AppendFormat("Reading:   ({0})  ------\r\n", result.selectedscale)
        Else
            sb.AppendFormat("Reading:   ({0}) {1}\r\n", result.selectedscale, strreading)
        End If
        sendstringtoprinter(sb.ToString(), 255)
        sb.Length = 0
        sb.AppendFormat("Stability: {0}\r\n", result.stabstatus)
        sendstringtoprinter(sb.ToString(), 255)
        sb.Length = 0
        sb.AppendFormat("Temp:      {0:0.0}'C\r\n", result.temp(0))
        sendstringtoprinter(sb.ToString(), 255)
        sb.Length = 0
        If result.stabstatus = stabstatusvalue(0) Then
            sb.AppendFormat("OD:        -.-\r\n\r\n")
        Else
            sb.AppendFormat("OD:        {0:0.0}\r\n\r\n", result.od)
        End If
        sendstringtoprinter(sb.ToString(), 255)
        sb.Length = 0
    End Sub

    ''' <summary>
    ''' Paints all four keys midnight blue and, when cfr is enabled, redraws the header with the
    ''' logged-in user.
    ''' </summary>
    Public Sub enabletimers(ByVal state As Boolean)
        picboxSoftA.BackColor = Color.MidnightBlue
        picboxSoftB.BackColor = Color.MidnightBlue
        picboxSoftC.BackColor = Color.MidnightBlue
        picboxSoftD.BackColor = Color.MidnightBlue
        If instrument.cfrenabled <> 0 Then
            redrawHeaderUserLoggedIn(headerinfographic)
            redrawheader()
        End If
    End Sub

    ''' <summary>
    ''' Main periodic task. It runs pending remote commands from every link, handles RFID logins,
    ''' redraws the measurement, applies the auto-logout and starts or stops purity collection. It
    ''' disables itself first so a slow pass cannot overlap the next tick, then re-arms only while
    ''' the form is home.
    ''' </summary>
    Private Sub TimeHalfSecond_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerHalfSecond.Tick
        Dim g As Graphics
        Dim i As Integer
        Dim purityoff As Boolean
        Dim sw As New Stopwatch
        TimerHalfSecond.Enabled = False
        sw.Start()
        g = Me.CreateGraphics
        picboxHeaderInfo.Image = headerbitmap
        Dim userindex As Integer
        Dim tagdata() As Byte
        Dim tagstring As String
        Dim loggedtime As TimeSpan
        ' Any byte waiting on a link hands control to serialinterface, which runs until that link
        ' goes quiet.
        If ComPort1.BytesToRead > 0 Then
            serialinterface(ComPort1)
        End If
        If TCPDataAvailable() Then
            Try
                serialinterface("TCP")
            Catch ex As IO.IOException
                ' The network client went while a command waited for its bytes: it is let go, as
                ' end of transmission does, and measuring and temperature control go on.
                mytcpstream.Close()
                mytcpstream = Nothing
                mytcpclient.Close()
                mytcpclient = Nothing
                pol.pause = False
                tec.teccontrol.pause = False
            End Try
        End If
        If USBCommsDataAvailable() Then
            serialinterface("USB")
        End If
        If ftdi.commsDataAvailable(ftdi_com_handle) Then
            serialinterface("USB Serial")
        End If
        ' A present tag is read into 16 bytes. Its text is matched against the members' tag ids on
        ' the first 10 characters. userindex holds position + 1, so 0 means no match.
        If Declare_RFM340_DLL.RFID_Status() <> 0 Then
            tagdata = New Byte(15) {}
            userindex = 0
            Declare_RFM340_DLL.RFID_Read(17, tagdata)
            If users.keeploggedin > 0 Then
                tagstring = convertarrayofbytestostring(tagdata, 1, 12)
                For i = 0 To users.member.Count - 1
                    If users.member(i).tagid = tagstring.Substring(0, 10) Then userindex = i + 1
                Next
                If userindex > 0 Then
                    userindex = userindex - 1
                    ' Presenting the logged-in user's tag again logs them out. Another member's
                    ' tag logs that member in and records the time. An unknown tag shows the
                    ' unknown indicator.
                    If userindex = users.loggedin Then
                        users.drawlogged(g, classusers.drawlogged_result.loggedout)
                        users.loggedin = 0
                    Else
                        users.loggedin = userindex
                        users.timeloggedin = Now
                        users.drawlogged(g, classusers.drawlogged_result.loggedin)
                    End If
                Else
                    users.drawlogged(g, classusers.drawlogged_result.unknown)
                End If
                redrawHeaderUserLoggedIn(headerinfographic)
                redrawheader()
                ondisplay = 0
                drawMeasDisp(g, True)
            End If
        End If
        UpdateSoftkeys()
        ' A blocked sensor buffer puts a selected span method back to the earlier method.
        If pol.polbufstatus = classPol.polbufstatuses.blocked Then autodeselectspanmethod()
        drawMeasDisp(g, True)
        If instrument.cfrenabled <> 0 Then
            If users.loggedin > 0 Then
                loggedtime = Now.Subtract(users.timeloggedin)
                ' Auto-logout needs all three times to be older than keeploggedin seconds: last
                ' key press, last presser move and login time. With keeploggedin 60, any key press
                ' in the last minute keeps the user in.
                If Now > lastkeypressdate.AddSeconds(users.keeploggedin) And Now > lastpressermove.AddSeconds(users.keeploggedin) And Now > users.timeloggedin.AddSeconds(users.keeploggedin) Then
                    users.drawlogged(g, classusers.drawlogged_result.loggedout)
                    users.loggedin = 0
                    redrawHeaderUserLoggedIn(headerinfographic)
                    redrawheader()
                    ondisplay = 0
                    drawMeasDisp(g, True)
                End If
            End If
        End If
        purityoff = False
        ' Background collection runs only for equation 104 while the purity scale's consts(1) is
        ' nonzero. Otherwise a running collector is asked to finish.
        If methods.selectedmethod().scaleequation() = 104 Then
            If scales.items(scales.findindex("purity", True)).consts(1) <> 0 Then
                If Not rfmcollectdata.running Then rfmcollectdata.start()
            Else
                purityoff = True
            End If
        Else
            purityoff = True
        End If
        If purityoff And rfmcollectdata.running Then rfmcollectdata.finish = True
        sw.Stop()
        ' Keeps ticks about 333 ms apart from start to start. A pass that took 120 ms sets the
        ' interval to 213, and one taking 333 ms or more uses 333.
        If formHome Then
            If sw.ElapsedMilliseconds < 333 Then
                TimerHalfSecond.Interval = CInt(333 - sw.ElapsedMilliseconds)
            Else
                TimerHalfSecond.Interval = 333
            End If
            TimerHalfSecond.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Called before any modal dialog. It pauses the sensor thread and background collection and
    ''' stops the key and half-second timers, so nothing redraws or measures while the dialog is up.
    ''' </summary>
    Public Sub formLeaving()
        formAway = True
        formHome = Not formAway
        pol.pause = True
        rfmcollectdata.pause = True
        TimerHalfSecond.Enabled = False
        timerKeydown.Enabled = False
    End Sub

    ''' <summary>
    ''' Reverse of formLeaving. It resumes the sensor and waits, in 10 ms steps, until the sensor
    ''' thread marks a fresh update, so the redraw never shows a stale reading. It then resumes
    ''' collection, purges RFID tags read while away, restarts the timer and restarts the one-second
    ''' key lockout.
    ''' </summary>
    Public Sub formReturning()
        formAway = False
        formHome = Not formAway
        pol.updated = False
        pol.pause = False
        Do While Not pol.updated
            Thread.Sleep(10)
        Loop
        rfmcollectdata.pause = False
        lastkeypressdate = Now
        ondisplay = 0
        globalheadercolour = COLOUR_HEADER_SUCCESS
        rfidpurge()
        TimerHalfSecond.Enabled = True
        swSinceReturned.Reset()
        swSinceReturned.Start()
    End Sub

    Public Function specificrotationdata() As Boolean
        Dim status As Boolean
        ' Asks for the concentration from result.eqconsts(3), limited to 0.0001 to 500. Equation
        ' 107 also asks for moisture, limited to 0 to 99.9999 with the limitexclusive state. The
        ' result is recomputed if the first entry is accepted, but True comes back only when every
        ' asked entry was entered.
        numin.showdialoglimitedrange(lang.names(190), lang.names(191), result.eqconsts(3), 74, "", classnumin.states.value, classnumin.states.limit, 0.0001, 500, False)
        If numin.action = classnumin.actionresults.entered Then
            If methods.items(methods.selected).scaleequation() = 107 Then
                numin.showdialoglimitedrange(lang.names(190), lang.names(309), result.eqconsts(4), 128, "", classnumin.states.value, classnumin.states.limitexclusive, 0, 99.9999, False)
                If numin.action = classnumin.actionresults.entered Then
                    status = True
                Else
                    status = False
                End If
            Else
                status = True
            End If
            calcpol(True, True)
        Else
            status = False
        End If
        Return status
    End Function

    Public Function perinvsucrosedata() As Boolean
        ' Asks for the value from result.eqconsts(3), limited to 0.0001 to 1500. On Enter it
        ' recomputes and returns True. A cancel returns False, which stops the save.
        numin.showdialoglimitedrange(lang.names(185), lang.names(184) & ":", result.eqconsts(3), 128, "", classnumin.states.value, classnumin.states.limit, 0.0001, 1500, False)
        If numin.action = classnumin.actionresults.entered Then
            calcpol(True, True)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function percentchangedata() As Boolean
        numin.showdialoglimitedrange(lang.names(186), lang.names(184) & ":", result.eqconsts(3), 128, "", classnumin.states.value, classnumin.states.limit, 0.0001, 1500, False)
        If numin.action = classnumin.actionresults.entered Then
            calcpol(True, True)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function concdata() As Boolean
        ' Here the value from eqconsts(2) is allowed from -36000 to 36000, and the last argument
        ' is True rather than False as in the other prompts.
        numin.showdialoglimitedrange(lang.names(192), lang.names(193), result.eqconsts(2), 35, "", classnumin.states.value, classnumin.states.limit, -36000, 36000, True)
        If numin.action = classnumin.actionresults.entered Then
            calcpol(True, True)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function puritydata() As Boolean
        ' Purity prompt, limited to 0.01 to 100.
        numin.showdialoglimitedrange(lang.names(194), lang.names(188), result.eqconsts(3), 35, "", classnumin.states.value, classnumin.states.limit, 0.01, 100, False)
        If numin.action = classnumin.actionresults.entered Then
            calcpol(True, True)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' When method 1 is selected and methods are hidden, it restores the method chosen before the
    ''' span. If that method no longer validates, the default method is selected. The result state
    ''' is reset.
    ''' </summary>
    Private Sub autodeselectspanmethod()
        If methods.selected = 1 And methods.hidenom <> 0 Then
            methods.selected = calib.methodselectedbeforespan
            If Not validateselectedmethod() Then methods.initselectedmethod()
            result.saved = 0
        End If
    End Sub

    ''' <summary>
    ''' Key colours follow config.disp.reading: mode 1 gives each key its own colour, and any other
    ''' mode makes all four flint grey.
    ''' </summary>
    Public Sub setsoftkeybackcolour()
        If config.disp.reading = 1 Then
            picboxSoftA.BackColor = COLOUR_BUTTON_PURPLE
            picboxSoftB.BackColor = COLOUR_BUTTON_BLUE
            picboxSoftC.BackColor = COLOUR_BUTTON_ORANGE
            picboxSoftD.BackColor = COLOUR_BUTTON_RED
        Else
            picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
        End If
    End Sub

    ''' <summary>
    ''' Shows the insufficient-rights popup and logs a security event naming the area.
    ''' </summary>
    Private Sub logininsuffientrights(ByVal area As String)
        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
        syslog.add(classsyslog.types.security, "User attempted to log into " & area & " with insufficient rights.")
    End Sub

    ''' <summary>
    ''' Listens on TCP port 23 at the local IPv4 address. The connection-check timer runs every 500
    ''' ms. The 10 s timeout timer is left off here and is restarted by each read and write. Any
    ''' failure, such as no address, returns False.
    ''' </summary>
    Public Function TCPServerStart() As Boolean
        Dim port As Integer = 23
        Dim status As Boolean
        Try
            Dim localaddr As IPAddress = IPAddress.Parse(GetIPv4Address())
            tcpserver = New TcpListener(localaddr, port)
            tcpserver.Start()
            tcpservertimercheckconnection.Interval = 500
            tcpservertimercheckconnection.Enabled = True
            tcpservertimertimeout.Interval = 10000
            tcpservertimertimeout.Enabled = False
            status = True
        Catch ex As Exception
            status = False
        End Try
        Return status
    End Function

    Public Function TCPServerStop() As Boolean
        ' Only stops a running listener, and clears it so the next network check can start a new
        ' one.
        If tcpserver IsNot Nothing Then
            tcpserver.Stop()
            tcpserver = Nothing
            tcpservertimercheckconnection.Enabled = False
        End If
    End Function

    Public Function TCPDataAvailable() As Boolean
        Dim available As Boolean
        If mytcpstream Is Nothing Then
            available = False
        Else
            Try
                ' A client that has gone reads as the end of its stream, which Poll reports as
                ' readable, so a wait for its bytes ends.
                available = mytcpstream.DataAvailable OrElse mytcpclient.Client.Poll(0, SelectMode.SelectRead)
            Catch ex As NullReferenceException
                ' The client may be cleared between the two reads, for example after end of
                ' transmission, which then counts as no data.
                available = False
            End Try
        End If
        Return available
    End Function

    ''' <summary>
    ''' Reads up to 2049 bytes (the array's upper bound is 2048), decodes them as ASCII and echoes
    ''' the same bytes back. Each call restarts the timeout countdown.
    ''' </summary>
    Public Function TCPReadData() As String
        Dim buffer(2048) As Byte
        Dim data As String = ""
        If TCPDataAvailable() Then
            Dim bytesread As Integer = mytcpstream.Read(buffer, 0, buffer.Length)
            If bytesread <> 0 Then
                data = Encoding.ASCII.GetString(buffer, 0, bytesread)
                mytcpstream.Write(buffer, 0, bytesread)
            End If
        End If
        ' Turning a WinForms Timer off and on again restarts its countdown from the full interval.
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True
        Return data
    End Function

    Public Function TCPReadByte() As Byte
        Dim bytesread As Integer
        Dim data As String
        Dim buffer(1) As Byte
        data = ""
        ' Spins until a byte or the end of the stream is reported. A read of 0 bytes means the
        ' client closed, and the thrown IOException is handled in TimeHalfSecond_Tick.
        Do While Not TCPDataAvailable()
        Loop
        bytesread = mytcpstream.Read(buffer, 0, 1)
        If bytesread = 0 Then Throw New IO.IOException("The network client has gone.")
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True
        Return buffer(0)
    End Function

    Public Function TCPWrite(ByVal outstring As String) As Boolean
        ' Encoding.ASCII turns any character outside ASCII into "?". A write failure returns False
        ' instead of throwing.
        Dim sendbytes() As Byte = Encoding.ASCII.GetBytes(outstring)
        Dim status As Boolean = True
        Try
            mytcpstream.Write(sendbytes, 0, sendbytes.Length)
        Catch ex As Exception
            status = False
        End Try
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True
        Return status
    End Function

    Public Function TCPWriteLine(ByVal outstring As String) As Boolean
        Dim status As Boolean = True
        Try
            ' Adds CR LF to the text before sending it.
            TCPWrite(outstring & vbCrLf)
        Catch ex As Exception
            status = False
        End Try
        Return status
    End Function

End Class
