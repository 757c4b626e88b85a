''' <summary>
''' Restores factory defaults, one group at a time or all at once. deflevel is the highest level
''' offered: 1 reading, recording and system settings, 2 methods, 3 users, 4 the calibration
''' (back to the factory span). Groups above it are greyed.
''' </summary>
Public Class MenuServiceToolsDefault
    ''' <summary>
    ''' The one bitmap is reused for every header redraw; the header text comes from labTitle, which
    ''' setuptext sets to the restore screen's title.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Key statistics gathered on this screen are saved only in menu_Closed.
    ''' </summary>
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    Public buttonheld As Boolean
    ''' <summary>
    ''' Set by the caller before ShowDialog; the maintenance menu passes 4, or 3 in standby. An item
    ''' whose entry in levels is higher than this is greyed and skipped by All.
    ''' </summary>
    Public deflevel As Integer = 3
    ' The level of each item, by position; the last item restores every group allowed.
    Private ReadOnly levels() As Integer = {1, 1, 1, 2, 3, 4, 1}

    ''' <summary>
    ''' Same start-up order as the other menus: lay out, set the colour, build the items, draw the
    ''' header once, then start its timer.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = backgroundcolour
        setuptext(True)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)
        menus.title = lang.names(380)
        menus.item(0).setup(lang.names(17), 0, "") ' READING
        menus.item(1).setup(lang.names(301), 0, "") ' RECORDING
        menus.item(2).setup(lang.names(18), 0, "") ' SYSTEM
        menus.item(3).setup(lang.names(140), 0, "") ' METHODS
        menus.item(4).setup(lang.names(381), 0, "") ' USERS
        menus.item(5).setup(lang.names(352), 0, "") ' CALIBRATION
        menus.item(6).setup(lang.names(382), 0, "") ' ALL
        ' Seven items at positions 0 to 6. Positions 0 to 5 are also the cases of restore and the
        ' indexes of levels; 6 is All.
        menus.count = 7
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    Sub menuupdate()
        For i As Integer = 0 To 6
            ' Example: with deflevel 3, only item 5 (level 4) is greyed; with deflevel 4, nothing
            ' is. With deflevel 0, every item including All would be greyed.
            If levels(i) > deflevel Then menus.item(i).flags = menus.item(i).flags Or 4
        Next
    End Sub

    ''' <summary>
    ''' Restores the group at position i (each initialise writes its defaults to the database).
    ''' </summary>
    Private Sub restore(ByVal i As Integer)
        ' Log names by position, 0 to 5. restore is never called with 6, since All loops over 0 to
        ' 5 instead.
        Dim names() As String = {"Reading", "Recording", "System", "Methods", "Users", "Calibration"}
        Select Case i
            Case 0 : config.initialise_reading()
            Case 1 : config.initialise_recording()
            Case 2 : config.initialise_system()
            Case 3 : methods.initialise()
            Case 4 : users.initialise()
            Case 5
                ' The factory calibration is saved before sendpolcalib sends it, so the stored and
                ' sent values agree. This is the only group here that goes out to the sensor.
                optics.calib.factorysettings()
                optics.calib.save()
                polsensor.sendpolcalib()
        End Select
        ' One log entry per group restored, so All writes five entries at level 3 and six at level
        ' 4.
        syslog.add(classsyslog.types.settingschanged, names(i) & " defaults restored.")
    End Sub

    Sub menuactions()
        ' Backup and restore follow the same pattern as the other menu forms, keeping this
        ' screen's cursor and items across the popups below.
        Dim backupmenus As New classmenu
        Dim i As Integer

        timerUpdateHeader.Enabled = False
        menus.backupto(backupmenus)

        ' A greyed group cannot be restored: the selection is ignored and the list is redrawn.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                ' Nothing is restored unless the confirmation returns 4. Any other answer falls
                ' through and clears the action, just as a finished restore does.
                If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogs(581), lang.keyrefsmuli(1, 0, 18, 19), 4, False, False, False, False, False) = 4 Then
                    Dim g As Graphics = CreateGraphics()
                    ' The message is drawn straight onto the screen before the restores, which run
                    ' on this thread; the Refresh at the end paints it away.
                    DrawPopupMessage(g, lang.names(120), stdfont, "")
                    g.Dispose()
                    ' Position 6 restores every group whose level is within deflevel, in the order
                    ' 0 to 5. The three config groups come first, then methods and users, and
                    ' calibration last.
                    If menus.curpos = 6 Then
                        For i = 0 To 5
                            If levels(i) <= deflevel Then restore(i)
                        Next
                    Else
                        ' A single group is restored without a level check here, because a greyed
                        ' item never gets past the flag test above.
                        restore(menus.curpos)
                    End If
                End If
                ' Cleared even after a refused confirmation, so the screen stays open either way.
                menus.action = classmenu.menuaction.none
            End If
        End If

        If (menus.action And classmenu.menuaction.quit) <> 0 Then
            ' Only the quit action from the A soft key closes the form with Cancel.
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            ' Restores the cursor, rebuilds the names and greyed flags from deflevel, then redraws
            ' the header and the whole screen.
            menus.restorefrom(backupmenus)
            setuptext()
            timerUpdateHeader_Tick(New Object, New System.EventArgs)
            Refresh()
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Every character is logged first; Menu_KeyPress may then set an action, which is run at
        ' once.
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A dummy left-button event lets the keys drive the soft-button handlers exactly like
        ' touches, with the action left to key up.
        Dim ev As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, ev)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, ev)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, ev)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, ev)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim ev As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' While buttonheld is set, the next key release is swallowed once and the flag cleared.
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, ev)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, ev)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, ev)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, ev)
                Case Keys.Left
                    ' Only items with flag 2 react to Left or Right. menuactions here acts on
                    ' selection only, so such an action just redraws the list.
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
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
    ''' Reached only from the A MouseUp handler; no Handles clause points here.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Moving the cursor redraws only the items, not the header or frame.
        menus.Menu_Up()
        Dim g As Graphics = CreateGraphics()
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim g As Graphics = CreateGraphics()
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftA.Paint
        ' Button labels come from lang.keyrefs entries 1, 6, 7 and 8 for A to D.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header is redrawn into the one bitmap on every timer tick.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics collected on this form are written when it closes.
        stats.save()
    End Sub
End Class
