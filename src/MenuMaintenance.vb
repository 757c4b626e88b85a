''' <summary>
''' A keypad-driven maintenance menu form with three entries: opening a service dialog, copying
''' configuration to a single USB disk, and a software update that needs a login with setup rights.
''' Key and soft-button presses set action bits on the shared menus object. menuactions reads those
''' bits, runs the chosen entry, and then either closes the form with Cancel or restores the saved
''' menu state and redraws it. Load runs setuptext before starting the header timer, so the title
''' label is filled before the header is first drawn. The download entry is greyed out by flag bit 4
''' when no update is available, and menuactions ignores selections on such entries.
''' </summary>
Public Class MenuMaintenance
    Dim presetmenuindex As Integer = 57
    ''' <summary>
    ''' The header image is drawn into this same bitmap on every timer tick. Its width is fixed at
    ''' 480 pixels and its height comes from the shared headerheight value.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' Collects key statistics from the key handlers and is saved once, in the Closed handler.
    ''' </summary>
    Dim stats As New PRILATEC.stats.classStatsForm(ToString)

    ''' <summary>
    ''' Lays out the four soft buttons, the title and the header box with a temporary Graphics that
    ''' is disposed straight after. It then builds the menu text and starts the header updates.
    ''' </summary>
    Private Sub frmOBDAREX_MenuSetupReading_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' resize picture buttons
        Dim GFX As Graphics = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, GFX)
        GFX.Dispose()

        Me.BackColor = backgroundcolour

        setuptext(True)

        ' Calling the tick handler directly draws the header at once rather than waiting for the
        ' first timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    ''' <summary>
    ''' Fills the shared menus object with the three localized entries. Passing True clears it
    ''' first, as Load does; otherwise only the title and entries 0 to 2 are overwritten.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)
        menus.title = lang.names(279)


        ' menuactions matches entries by their name text, so these three strings must stay equal
        ' to its Case labels lang.names(289), (290) and (220).
        menus.item(0).setup(lang.names(289), 0, "")
        menus.item(1).setup(lang.names(290), 0, "")
        menus.item(2).setup(lang.names(220), 0, "")


        ' Set to match the three entries set up above.
        menus.count = 3
        menus.dma = "94144"

        labTitle.Font = stdfont
        labTitle.Text = menus.title
        ' menuupdate runs after the entries are rebuilt, so the download entry's availability flag
        ' reflects the current update state.
        menuupdate()
    End Sub

    ''' <summary>
    ''' Only sets bit 4 on entry 2 and never clears it, so an entry greyed out earlier stays greyed
    ''' while the same menu state is kept.
    ''' </summary>
    Sub menuupdate()
        If Not colourandconnect.usbdisk.updateavailable() Then
            ' disable download menu option
            menus.item(2).flags = menus.item(2).flags Or 4
        End If

    End Sub

    ''' <summary>
    ''' Dispatcher run after a key or button sets menus.action. It snapshots the menu first and
    ''' restores that snapshot afterwards, unless the form is quitting.
    ''' </summary>
    Sub menuactions()
        Dim keys As String
        Dim noofkey As Integer
        Dim backupmenus As New classmenu
        Dim GFX As Graphics

        ' This text is used only by the failed-backup popup.
        keys = lang.dialogsnext(227, 1)

        GFX = CreateGraphics()
        ' Header updates are paused while an action runs and resumed only if the form stays open.
        timerUpdateHeader.Enabled = False

        menus.backupto(backupmenus)

        With menus

            ' if menu item is unavailable then disable menu selection
            If (.item(.curpos).flags And 4) = 0 Then
                If (.action And classmenu.menuaction.selected) <> 0 Then
                    ' Compares the displayed entry text, so it depends on the same localized
                    ' strings used in setuptext.
                    Select Case .item(.curpos).name

                        Case lang.names(289)
                            ' standbymode is cleared before the modal service dialog is shown.
                            MenuMaintenanceService.standbymode = False
                            MenuMaintenanceService.ShowDialog()


                        Case lang.names(290)
                            ' 1 = copy configuration and other files to USB
                            noofkey = usbdisk.noofusbdisks(True)

                            ' The backup needs exactly one USB disk. Zero disks and more than one
                            ' disk each show a different warning popup, and only a count of 1 goes
                            ' on to the backup.
                            If noofkey = 0 Then
                                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 2, False, False, False, False, False)
                            ElseIf noofkey > 1 Then
                                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 2, False, False, False, False, False)
                            Else
                                ' A message is drawn directly onto the form before the backup call
                                ' runs.
                                DrawPopupMessage(GFX, lang.dialogs(234), stdfont, "")

                                If usbdisk.backup(False) Then
                                    syslog.add(classsyslog.types.backupofdata, "Configuration backed up to USB.")

                                    ' Add time when it was run to syslog
                                    syslog.lastbackup = Now.ToString(config.datetime.dateformatstring(0) & " HH:mm:ss")
                                    ' The stored time joins the configured date format with a
                                    ' 24-hour time, for example a date followed by 14:05:09. It is
                                    ' saved right away.
                                    syslog.save_lastbackup()
                                    ' Setting quit makes a successful backup close the form: the
                                    ' later quit check sets DialogResult to Cancel, and the reset
                                    ' to none below is skipped.
                                    menus.action = classmenu.menuaction.quit
                                Else
                                    msgpopup.showdialog(lang.names(290), keys, lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False)
                                End If

                            End If

                        Case lang.names(220)
                            ' check login
                            If login(classusers.enumrights.setup, "") Then
                                ' The update routine runs only after a login with setup rights
                                ' succeeds; a failed login leaves the menu unchanged.
                                updatesoftware(GFX)
                            End If

                    End Select
                    ' Clears the selection so the same action is not run twice, unless a quit was
                    ' requested.
                    If menus.action <> classmenu.menuaction.quit Then menus.action = classmenu.menuaction.none
                ElseIf .action And classmenu.menuaction.keys Then
                    noofkey = .curpos

                    menus.action = classmenu.menuaction.none
                End If


            End If


            ' This check runs even for greyed-out entries. It opens the diagnostics dialog and
            ' clears the action.
            If (.action And classmenu.menuaction.dma) Then
                MenuMaintenanceDiagnostics.ShowDialog()
                menus.action = classmenu.menuaction.none

            ElseIf (.action And classmenu.menuaction.quit) Then
                ' Setting DialogResult on a modal form closes it. The value is Cancel even after a
                ' successful backup.
                DialogResult = Windows.Forms.DialogResult.Cancel

            End If
        End With

        ' When quitting, the menu is not restored and the timer stays disabled, since the form is
        ' closing.
        If menus.action <> classmenu.menuaction.quit Then
            ' refresh added menu menu items
            menus.restorefrom(backupmenus)
            menuupdate()
            ' Redraws through the Graphics created at the start, which is disposed below on every
            ' path.
            menus.drawmenu(GFX)
            timerUpdateHeader.Enabled = True
        End If
        GFX.Dispose()

    End Sub

    ''' <summary>
    ''' The menu object interprets the character first. menuactions runs only if that left an action
    ''' bit set, because a zero action counts as False.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag is reset, so that release triggers no
    ''' soft-button action.
    ''' </summary>
    Public buttonheld As Boolean
    ''' <summary>
    ''' F1 to F4, and Escape, Up, Down and Enter, map to soft buttons A to D. KeyDown only changes
    ''' the button colour; the action fires on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A synthetic left-button event lets key presses reuse the mouse handlers.
        Dim ev As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, ev)

            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                picboxSoftB_MouseDown(sender, ev)

            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                picboxSoftC_MouseDown(sender, ev)

            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseDown(sender, ev)

        End Select
    End Sub


    ''' <summary>
    ''' Actions fire on key release, so a key held down triggers its action once, when it is let go.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim ev As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If Not buttonheld Then
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    picboxSoftA_MouseUp(sender, ev)

                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                    picboxSoftB_MouseUp(sender, ev)

                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                    picboxSoftC_MouseUp(sender, ev)

                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    picboxSoftD_MouseUp(sender, ev)

                Case Windows.Forms.Keys.Left
                    ' Left and Right act only on entries with flag bit 2 set.
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Windows.Forms.Keys.Right
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If

            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Soft button A quits, and menuactions then sets DialogResult to Cancel.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Up and Down only move the cursor and redraw; they bypass menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Up()
        Dim GFX As Graphics = CreateGraphics()
        menus.drawmenu(GFX)
        GFX.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim GFX As Graphics = CreateGraphics()
        menus.drawmenu(GFX)
        GFX.Dispose()
    End Sub

    ''' <summary>
    ''' Selection goes through menuactions, which ignores it on an entry with bit 4 set.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub


    ' buttons  
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Releasing the button restores its colour and then runs its click logic, so a press takes
    ''' effect on release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Button captions come from localized key references 1, 6, 7 and 8 for buttons A to D.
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
    ''' Redraws the shared header bitmap with the current title and assigns it to the picture box
    ''' again.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)

        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Full repaint: the background is cleared, the frame is drawn, then the menu is drawn on top
    ''' of both.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)

        drawmenuframe(e.Graphics, True)

        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub MenuSetupReading_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics gathered while the form was open are written out once, when it closes.
        stats.save()
    End Sub
End Class
