''' <summary>
''' Runs the service-settings menu form: key presses and the four soft buttons all become
''' `menus.action` flags that `menuactions` dispatches to sub-dialogs, then the menu text is rebuilt
''' and redrawn. The form reads and writes the shared `menus`, `config.service` and list/entry
''' dialog objects, so it snapshots the menu before opening other dialogs and restores it
''' afterwards. `checkpresetsetup` recognises two known groups of settings and `setpresetsetup`
''' applies one of them. Applying the packing group runs `inspchecksheet`, an interactive checklist
''' that builds an 11-bit result and prints an inspection report.
''' </summary>
Public Class MenuServiceSettings
    ''' <summary>
    ''' Indexed by the PRESETSETUP_ constants below, so the order of these names must match 0, 1 and
    ''' 2; `menuupdate` and the preset picker both read it that way.
    ''' </summary>
    Dim setupnames() As String = {"pre-calibration", "packing cond.", "unknown"}
    Const PRESETSETUP_PRECALIB As Byte = 0
    Const PRESETSETUP_PACKING As Byte = 1
    Const PRESETSETUP_UNKNOWN As Byte = 2
    ''' <summary>
    ''' One bitmap is reused by every timer tick; `drawHeader` paints into it and it is then
    ''' assigned to the header picture box.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' When another part of the program sets this, the next KeyUp is swallowed and the flag
    ''' cleared, so a key already held when the form opened does not fire a soft button.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Lays out the standard controls with a short-lived Graphics object, builds the menu text, and
    ''' calls the tick handler once so the header is drawn before the timer first fires.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim screengraphics As Graphics

        screengraphics = Me.CreateGraphics

        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, screengraphics)

        screengraphics.Dispose()

        Me.BackColor = backgroundcolour

        setuptext(True)

        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Refreshes only the value column of the three items that show state: item 0 shows the name of
    ''' the detected preset, and items 5 and 6 show the language string indexed by the stored
    ''' setting.
    ''' </summary>
    Public Sub menuupdate()
        With menus
            .item(0).value = setupnames(checkpresetsetup())
            .item(5).value = lang.values(config.service.setupwizard)
            .item(6).value = lang.values(config.service.startuplock)
        End With
    End Sub

    ''' <summary>
    ''' Central dispatcher for every action flag set by the key and button handlers. The header
    ''' timer is paused while sub-dialogs run, and the menu is backed up first because those dialogs
    ''' may use the same `menus` object.
    ''' </summary>
    Public Sub menuactions()
        Dim backupmenu As New classmenu
        Dim creatinggraphics As Graphics
        Dim setup As Byte

        timerUpdateHeader.Enabled = False

        menus.backupto(backupmenu)

        ' Items carrying the disabled flag ignore both selection and multi-value actions, but the
        ' dma and quit checks further down still apply.
        If (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                Select Case menus.curpos
                    Case 0
                        ' `setup` starts as the detected preset and is handed to the list as its
                        ' starting position; whatever `setup` holds once the list returns is what
                        ' gets applied.
                        setup = checkpresetsetup()
                        alist.autolistfromarray(setup, menus.item(menus.curpos).name, setupnames)
                        ' Only positions 0 and 1 can be applied; picking "unknown" (position 2)
                        ' does nothing.
                        If alist.action = classalist.actionresult.selected And alist.curpos < 2 Then
                            ' A return of 4 is the value this form treats as confirmation in every
                            ' message popup.
                            If msgpopup.showdialog(lang.dialogs(9), "Are you sure you want to set '" & alist.items(alist.curpos).ToString & "'?", "Quit,,Yes,No", 3) = 4 Then
                                setpresetsetup(setup)
                            End If
                        End If
                    Case 1
                        setopticconsts()
                    Case 2

                    Case 3
                        MenuServiceSettingsLED.ShowDialog()
                    Case 4

                    Case 5
                        alist.autolist(config.service.setupwizard, menus.item(menus.curpos).name, 2, 2)
                    Case 6
                        alist.autolist(config.service.startuplock, menus.item(menus.curpos).name, 2, 2)
                End Select
                ' The action is cleared so the redraw block below runs even after a selection.
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.multiup Or classmenu.menuaction.multidown)) <> 0 Then
                Dim tempint As Integer

                tempint = menus.curpos

                menus.action = classmenu.menuaction.none
            End If
        End If

        ' Set when the menu sees the code stored in `menus.dma`; it opens the instrument dialog
        ' and then restores this menu's state.
        If (menus.action And classmenu.menuaction.dma) <> 0 Then
            MenuServiceSettingsInstr.ShowDialog()

            menus.restorefrom(backupmenu)
        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Then
            ' Service settings are saved only on quit, so changes made through the list dialogs
            ' stay in memory until then; Cancel closes the modal form.
            config.service.save()

            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' Runs for every action except a plain quit, which needs no redraw because the form is
        ' closing.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(backupmenu)

            ' `setuptext` sets `toppos` and `curpos` back to 0, so after any handled action the
            ' highlight returns to the first item.
            setuptext()

            menuupdate()

            creatinggraphics = Me.CreateGraphics

            menus.drawmenu(creatinggraphics)

            creatinggraphics.Dispose()

            timerUpdateHeader.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Defines the seven items, their title and the dma code, then fills in the live values; `init`
    ''' is not read here.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        menus.title = "Service Settings"

        ' Items 0, 5 and 6 get "tbc" as a placeholder value that `menuupdate` replaces with real
        ' state at the end of this method.
        menus.item(0).setup("Preset Setup", 1, "tbc")
        menus.item(1).setup("Optic Consts.")
        menus.item(2).setup("Software Options", 4)
        menus.item(3).setup("LED Light Source")
        menus.item(4).setup("Clear HW switches")
        menus.item(5).setup("Setup Wizard", 1, "tbc")
        menus.item(6).setup("Startup Lock", 1, "tbc")

        menus.dma = "9418"

        menus.toppos = 0
        menus.curpos = 0
        menus.count = 7

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub

    ''' <summary>
    ''' The menu object turns the key into an action flag; only a non-zero flag reaches the
    ''' dispatcher.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        menus.Menu_KeyPress(sender, e)

        If menus.action <> 0 Then menuactions()
    End Sub

    ''' <summary>
    ''' F1 to F4 and the Escape, Up, Down and Enter keys act as the four soft buttons; key-down only
    ''' changes the button colour, and the action happens on key-up.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim mouseeventobj As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, mouseeventobj)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, mouseeventobj)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, mouseeventobj)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, mouseeventobj)
        End Select
    End Sub

    ''' <summary>
    ''' Key-up calls the MouseUp handlers, which restore the colour and trigger the click, so one
    ''' key press gives exactly one action.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim mouseeventobj As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = True Then
            buttonheld = False
            Exit Sub
        End If
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseUp(sender, mouseeventobj)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseUp(sender, mouseeventobj)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseUp(sender, mouseeventobj)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseUp(sender, mouseeventobj)
            Case Keys.Left
                ' Left and Right are sent to the dispatcher only for items flagged multi; on other
                ' items they are ignored.
                If (menus.item(menus.curpos).flags And classmenu.menuflags.multi) <> 0 Then
                    menus.action = classmenu.menuaction.left
                    menuactions()
                End If
            Case Keys.Right
                If (menus.item(menus.curpos).flags And classmenu.menuflags.multi) <> 0 Then
                    menus.action = classmenu.menuaction.right
                    menuactions()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Soft button A always means quit, so `menuactions` saves service settings and closes the
    ''' form.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Button B moves the cursor up and redraws only the menu; unlike `menuactions`, it does not
    ''' rebuild the text.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim creatinggraphics As Graphics

        menus.Menu_Up()

        creatinggraphics = Me.CreateGraphics

        menus.drawmenu(creatinggraphics)

        creatinggraphics.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim creatinggraphics As Graphics

        menus.Menu_Down()

        creatinggraphics = Me.CreateGraphics

        menus.drawmenu(creatinggraphics)

        creatinggraphics.Dispose()
    End Sub

    ''' <summary>
    ''' Button D selects the current item and goes through the full dispatch and redraw path.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Friend so other code can press the button directly; the colour change gives visual feedback
    ''' until MouseUp.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each button's label comes from `lang.keyrefs`, using indices 1, 6, 7 and 8 for buttons A
        ' to D.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header with the current title on every tick, so anything else the header shows
    ''' stays current while the form is open.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A full repaint clears to the background, draws the frame and then the menu, so invalidation
    ''' alone restores the whole screen.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)

        drawmenuframe(e.Graphics, True)

        menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Asks for seven numbers in a fixed order, using one shared entry dialog titled with the
    ''' current item's name. A value is stored only when that prompt was entered; cancelling any
    ''' prompt leaves `numin.action` non-entered, so every later If fails and the chain stops.
    ''' </summary>
    Public Sub setopticconsts()
        numin.title = menus.item(menus.curpos).name

        numin.dform = 128
        numin.minst = classnumin.states.negative
        numin.maxst = classnumin.states.decimalpoint
        numin.caption = "Network Comms:"
        numin.value = config.service.networkcomms
        ' Network comms is limited to 0 or 1; the two control temperatures that follow use the
        ' unrestricted dialog.
        numin.showdialoglimitedrange(0, 1)
        If numin.action = classnumin.actionresults.entered Then
            config.service.networkcomms = numin.value
            numin.caption = "Min Control Temp:"
            numin.value = config.service.mincontroltemp
            numin.showdialog()
        End If
        If numin.action = classnumin.actionresults.entered Then
            config.service.mincontroltemp = numin.value
            numin.caption = "Max Control Temp:"
            numin.value = config.service.maxcontroltemp
            numin.showdialog()
        End If
        If numin.action = classnumin.actionresults.entered Then
            config.service.maxcontroltemp = numin.value
            numin.caption = "TEC Adjust:"
            numin.value = config.service.tecadjust
            ' TEC adjust is limited to 0 to 10, fan mode further on to 0 to 4, and the recording
            ' and polarity flags to 0 or 1.
            numin.showdialoglimitedrange(0, 10)
        End If
        If numin.action = classnumin.actionresults.entered Then
            config.service.tecadjust = numin.value
            numin.caption = "Rec Temp SD:"
            numin.value = config.service.recordtempdata
            numin.showdialoglimitedrange(0, 1)
        End If
        If numin.action = classnumin.actionresults.entered Then
            config.service.recordtempdata = numin.value
            numin.caption = "Fan Mode:"
            numin.value = config.service.fanmode
            numin.showdialoglimitedrange(0, 4)
        End If
        If numin.action = classnumin.actionresults.entered Then
            config.service.fanmode = numin.value
            numin.caption = "Emulated Pol:"
            numin.value = config.service.emulatedpol
            numin.showdialoglimitedrange(0, 1)
        End If
        If numin.action = classnumin.actionresults.entered Then
            config.service.emulatedpol = numin.value

            ' Saving happens only after all seven prompts are entered. After a cancel, the earlier
            ' values are changed in memory but not saved here; the quit path of `menuactions`
            ' saves them later.
            config.service.save()
        End If

    End Sub

    ''' <summary>
    ''' Returns PRECALIB or PACKING only if every one of the six conditions matches. Both groups
    ''' need method 0 on the first scale and first tc, with user 2's pin "000". They differ in debug
    ''' mode (reading versus off) and in autocalib and setupwizard (0 versus 1); any other mix gives
    ''' UNKNOWN.
    ''' </summary>
    Function checkpresetsetup() As Byte
        If (config.service.debugmode = classconfig.classservice.debugmodes.reading) And _
            (config.service.autocalib = 0) And _
            (config.service.setupwizard = 0) And _
            (methods.items(0).scale = scales.items(0).name) And _
            (methods.items(0).tc = tcs.items(0).name) And _
            (users.member(2).pin = "000") Then
            Return PRESETSETUP_PRECALIB
        ElseIf (config.service.debugmode = classconfig.classservice.debugmodes.off) And _
            (config.service.autocalib = 1) And _
            (config.service.setupwizard = 1) And _
            (methods.items(0).scale = scales.items(0).name) And _
            (methods.items(0).tc = tcs.items(0).name) And _
            (users.member(2).pin = "000") Then
            Return PRESETSETUP_PACKING
        Else
            Return PRESETSETUP_UNKNOWN
        End If
    End Function

    ''' <summary>
    ''' Applies one of the two preset groups. Any other value changes nothing, but service settings
    ''' are still saved. The packing group then runs the inspection checklist and offers to create
    ''' the factory backup.
    ''' </summary>
    Sub setpresetsetup(ByVal setup As Byte)
        If setup = PRESETSETUP_PRECALIB Then
            config.service.debugmode = classconfig.classservice.debugmodes.reading
            config.service.autocalib = 0
            config.service.setupwizard = 0
            config.service.networkcomms = 0
            config.temp.mode = 1
            methods.items(0).scale = scales.items(0).name
            methods.items(0).tc = tcs.items(0).name
            methods.items(0).save()
            users.member(2).pin = "000"
            users.member(2).save()
            config.service.activesyncenabled = 1
            telnetservicestart()
        ElseIf setup = PRESETSETUP_PACKING Then
            config.service.debugmode = classconfig.classservice.debugmodes.off
            config.service.autocalib = 1
            config.service.setupwizard = 1
            config.service.networkcomms = 1
            ' Instead of setting method 0, user 2 and the other config sections field by field,
            ' the packing branch reinitialises them.
            methods.initialise()
            users.initialise()
            config.initialise_reading()
            config.initialise_recording()
            config.initialise_system()
            config.service.activesyncenabled = 0
            telnetservicestop()
        End If

        ' Saved before the checklist so the preset survives even if the checklist or backup is
        ' abandoned.
        config.service.save()

        If setup = PRESETSETUP_PACKING Then
            inspchecksheet()

            Dim di As IO.DirectoryInfo
            ' Despite its name, True here means the backup will be made; it becomes False only
            ' when the user declines to replace an existing backup.
            Dim dontbackup As Boolean = True

            di = New IO.DirectoryInfo("\SDMemory\PRILATEC\Databases\factory")
            If di.Exists Then
                ' If the folder is missing, nothing is asked and the backup is simply created; if
                ' it exists, confirming replaces it.
                If msgpopup.showdialog(lang.dialogs(9), "There is already a factory backup.  Would you like to replace it?", lang.keyrefsmuli({1, 0, 18, 19}), 3) = 4 Then
                    Dim difolder As IO.DirectoryInfo
                    Dim difile As IO.FileInfo
                    Dim difiles() As IO.FileInfo

                    ' Only the files directly inside the folder are deleted before the folder
                    ' itself is removed.
                    difolder = New IO.DirectoryInfo("\SDMemory\PRILATEC\Databases\factory")
                    difiles = difolder.GetFiles("*.*")
                    For Each difile In difiles
                        difile.Delete()
                    Next
                    difolder.Delete()
                Else
                    dontbackup = False
                End If
            End If
            If dontbackup = True Then
                backupsettings("factory")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Interactive packing checklist. Each confirmed step sets one bit of `result`, bit 0 for the
    ''' display through bit 10 for backup, matching the `eventname` order. Confirming the service
    ''' reset clears logs, results, user data and the service record. The report is then printed,
    ''' marking each unset bit with X and passing only when all 11 bits are set.
    ''' </summary>
    Private Function inspchecksheet() As Integer
        Dim tickwait As Boolean
        Dim initials As String
        Dim result As Integer
        Dim colno As Integer
        Dim dialogclose As String
        Dim printerorig As Integer
        ' Index n names the step recorded in bit n of `result` (1 << n), so the order here must
        ' match the masks used below.
        Dim eventname() As String = {"DISPLAY CHECKED", "CABLES CHECKED", "INSTRUMENT CLEAN", "BASE SECURE", "MODEL LABELLING", "CALIBRATION PRINTED", "RFID TESTED", "FANS TESTED", "SERVICE RESET", "TEMP CONTROL", "BACKED UP"}

        dialogclose = "Quit,,Yes,No"
        alphain.title = "Packing Check"
        alphain.caption = "Initials:"
        alphain.maxtextlen = 3
        alphain.allowcase = False
        alphain.lcase = False
        alphain.text = "-"
        alphain.showdialog()
        ' Nothing else runs unless initials are entered; the initials are later recorded as the
        ' engineer and printed as the operator.
        If alphain.action = classalphain.alphainaction.enter Then
            initials = alphain.text

            ' A comparison gives a Boolean, and And with an Integer treats True as -1, so a
            ' confirmation (return 4) yields the mask and any other answer yields 0. For example,
            ' True And &H1 = 1 and False And &H1 = 0.
            result = (msgpopup.showdialog("Packing Check", "Is the display panel clean and free from particles between the window and display module?", dialogclose, 4) = 4) And &H1
            result = result Or ((msgpopup.showdialog("Packing Check", "Have the cable connections and clips been inspected?", dialogclose, 4) = 4) And &H2)
            result = result Or ((msgpopup.showdialog("Packing Check", "Is the instrument clean?", dialogclose, 4) = 4) And &H4)
            result = result Or ((msgpopup.showdialog("Packing Check", "Is the base plate securely attached to the case?", dialogclose, 4) = 4) And &H8)
            result = result Or ((msgpopup.showdialog("Packing Check", "Does the instrument have " & instrument.model & " / " & instrument.serialno & " labels?", dialogclose, 4) = 4) And &H10)
            result = result Or ((msgpopup.showdialog("Packing Check", "Has the calibration data been printed?", dialogclose, 4) = 4) And &H20)
            ' The reader is purged first, so only a tag placed during this prompt counts; a popup
            ' return of 64 is taken as a successful read.
            rfidpurge()
            result = result Or ((msgpopup.showdialog("Packing Check", "Place an RFID tag onto the reader.", "", 2, , True) = 64) And &H40)
            ' On Peltier instruments both fans are switched to full power before the question;
            ' other instruments get the fan bit automatically.
            If instrument.usepeltier Then
                Fan(1)
                tecdatablocktx.fanpower = 100
                FanSetPower(tecdatablocktx.fanpower)
                result = result Or ((msgpopup.showdialog("Packing Check", "Have fans switched on?", dialogclose, 2) = 4) And &H80)
            Else
                result = result Or &H80
            End If
            ' A decline is asked again with guidance for new instruments, and either confirmation
            ' sets bit 8 (&H100).
            If msgpopup.showdialog("Packing Check", "Do you want to reset the Service/Inspection data?", dialogclose, 4) = 4 Then
                result = result Or &H100
            Else
                If msgpopup.showdialog("Packing Check", "Do you want to reset the Service/Inspection data?" & vbCrLf & _
                    "When dispatching a new instrument select YES.", dialogclose, 4) = 4 Then
                    result = result Or &H100
                End If
            End If
            If (result And &H100) <> 0 Then
                Dim tempevent As New classMaintenance.classServiceInspection.classEvent
                Dim tempthen As Date
                Dim backupfolder As String

                ' The new service event is stamped with the upper-cased initials and copied into
                ' the last-service record before saving.
                tempevent.engineer = initials.ToUpper
                maintenance.serviceinspection.lastservice.Copy(tempevent)
                maintenance.serviceinspection.lastservice.save()
                optics.result.clearall()
                syslog.clear()
                tempthen = Now
                ' Both current and factory calibrations get the same "date HH:mm" span stamp,
                ' using the first configured date format.
                optics.calib.current.lastspandate = tempthen.ToString(config.datetime.dateformatstring(0)) & " " & tempthen.ToString("HH:mm")
                optics.calib.factory.lastspandate = tempthen.ToString(config.datetime.dateformatstring(0)) & " " & tempthen.ToString("HH:mm")
                optics.calib.save()
                ' This strips the trailing backslash, so the 22-character path becomes the
                ' 21-character "\SDMemory\PRILATEC\User". The folder is emptied by deleting and
                ' recreating it, but only if it already exists.
                backupfolder = "\SDMemory\PRILATEC\User\".Substring(0, "\SDMemory\PRILATEC\User\".Length - 1)
                If IO.Directory.Exists(backupfolder) Then
                    IO.Directory.Delete(backupfolder, True)
                    IO.Directory.CreateDirectory(backupfolder)
                End If
                ' The last-backup marker is reset to a dash placeholder and saved, because the
                ' user data folder was just emptied.
                syslog.lastbackup = "--/--/-- --:--:--"
                syslog.save_lastbackup()
                If IO.Directory.Exists("\SDMemory\PRILATEC\User\PDFs") Then
                    IO.Directory.Delete("\SDMemory\PRILATEC\User\PDFs", True)
                End If
                If IO.Directory.Exists("\SDMemory\PRILATEC\User\Pictures") Then
                    IO.Directory.Delete("\SDMemory\PRILATEC\User\Pictures", True)
                End If
            End If
            ' Bit 10 (&H400) records the promise to back up. It is asked on every run, whether or
            ' not the reset was done.
            result = result Or ((msgpopup.showdialog("Packing Check", "Will you back up this instrument when finished?", dialogclose, 4) = 4) And &H400)
            If instrument.usepeltier Then
                ' On Peltier instruments this waits for the temperature tick, and a return of 128
                ' sets bit 9 (&H200); other instruments pass automatically.
                result = result Or ((msgpopup.showdialog("Packing Check", "Waiting to reach tick.", "Quit,,,", 2, , , True) = 128) And &H200)
            Else
                result = result Or &H200
            End If
            ' `tickwait` is only declared here and keeps its default of False, so this test passes
            ' and the printer prompt always follows.
            If Not tickwait Then
                If msgpopup.showdialog("Packing Check", "Connect the printer to the instrument's USB port.", dialogclose, 2) = 4 Then
                    Dim cvs As System.Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
                    Dim app As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                    Dim thetime As Date = Now
                    Dim opername As String = ""
                    Dim probe As Integer
                    Dim modarray() As String

                    If instrument.usepeltier <> 0 Then
                        ' The probe figure is the TEC scale factor on Peltier instruments and the
                        ' polarimeter probe constant otherwise, truncated to Integer.
                        probe = tec.tempconsts.scalefactor(0)
                    Else
                        probe = polgetprobeconst()
                    End If

                    ' The configured printer is swapped to 2 for the report and restored after the
                    ' final prompt; that restore happens only on this confirmed path.
                    printerorig = config.record.printer
                    config.record.printer = 2

                    sendstringtoprinter("Inspection Check Report\r\n")
                    sendstringtoprinter("-----------------------\r\n")
                    sendstringtoprinter("Time:  " & thetime.ToString(config.datetime.currentdateformat) & " " & thetime.ToString("HH:mm") & "\r\n")
                    sendstringtoprinter("Oper:  " & initials & "\r\n")
                    sendstringtoprinter("Instr: " & instrument.model & " " & instrument.serialno & "\r\n")
                    ' Version fields format as app-major then letter.revision: for version 3.2.5
                    ' the lines read "App.: name-03" and "Rev. C.5", since the minor number
                    ' offsets from "A".
                    sendstringtoprinter("App.:  " & app & "-" & cvs.Major.ToString("00") & "\r\n")
                    sendstringtoprinter("       Rev. " & Chr(Asc("A") + cvs.Minor) & "." & cvs.Revision.ToString & "\r\n")
                    If instrument.usepeltier Then
                        sendstringtoprinter("TEC.:  " & tec.PsuVer.ToString & "\r\n")
                    End If
                    sendstringtoprinter("Probe: " & probe.ToString & "\r\n")
                    ' The module list is tab-separated. The first entry goes on the "Mods.:" line
                    ' and the rest go on indented lines below it; "none" prints nothing.
                    If instrument.modlist <> "none" Then
                        modarray = instrument.modlist.Split(Chr(&H9))
                        sendstringtoprinter("Mods.: " & modarray(0) & "\r\n")
                        For colno = 1 To modarray.Count - 1
                            sendstringtoprinter("       " & modarray(colno) & "\r\n")
                        Next
                    End If
                    sendstringtoprinter("\r\n")
                    sendstringtoprinter("CHECKED.................\r\n")
                    ' `initials` is reused as the mark text. Bit n unset prints " X" and set
                    ' prints " -"; for example, with result = &H7FB, bit 2 is clear, so INSTRUMENT
                    ' CLEAN gets X.
                    For colno = 0 To 10
                        If (result And (1 << colno)) = 0 Then
                            initials = " X"
                        Else
                            initials = " -"
                        End If
                        sendstringtoprinter(initials & " " & eventname(colno) & "\r\n")
                    Next
                    sendstringtoprinter("\r\nINSPECTION RESULT.......\r\n * ")
                    ' PASS requires all 11 bits, 0 to 10, which is &H7FF; any missing check gives
                    ' FAIL.
                    If result = &H7FF Then
                        sendstringtoprinter("PASS\r\n")
                    Else
                        sendstringtoprinter("FAIL\r\n")
                    End If
                    sendstringtoprinter("\r\n\r\n\r\n")
                    Call msgpopup.showdialog("Packing Check", "Remove printout and staple to repair sheet.", "Quit,,,", 2)
                    config.record.printer = printerorig
                End If
            End If
        End If
    End Function
End Class
