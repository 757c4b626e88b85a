''' <summary>
''' A settings form for the recording-trace options held in config.glp, shown as a four-item menu
''' whose values and enabled states are rebuilt from those settings after every action. Load
''' snapshots config.glp into backuptrace, builds the menu items and calls menuupdate. Keys, mouse
''' releases and soft-button clicks all set menus.action and funnel into menuactions. menuactions
''' changes one setting through alist.autolist or togglesetting, or on quit saves and logs if
''' anything differs from the snapshot. A timer redraws the header bitmap, and key statistics are
''' saved when the form closes.
''' </summary>
Public Class MenuSetupRecordingTrace
    ''' <summary>
    ''' Copy of config.glp taken on load and never changed afterwards; on quit it decides whether to
    ''' save and whether loguser changed.
    ''' </summary>
    Private backuptrace As New classconfig.classglp

    ''' <summary>
    ''' One bitmap reused by every header redraw instead of allocating a new one per timer tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' Collects key statistics for this form; written out only when the form closes.
    ''' </summary>
    Private stats As New classStatsForm(Me.ToString)

    ''' <summary>
    ''' When True, the next KeyUp is swallowed and only clears this flag.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim g As Graphics

        ' The Graphics is needed only to lay out the soft buttons, title and header, so it is
        ' disposed straight away.
        g = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        Me.BackColor = backgroundcolour

        ' Snapshot taken before any change so the quit path can compare against the settings as
        ' they were on entry.
        config.glp.copycontents(backuptrace)

        menus.clear(True)

        menus.title = lang.titles(28)           'Recording Trace
        menus.item(0).setup(lang.names(43), 3, "")  'batch
        menus.item(1).setup(lang.names(44), 3, "")  'autoincr
        menus.item(2).setup(lang.names(45), 3, "")  'trace
        menus.item(3).setup(lang.names(327), 3, "") 'remember last
        menus.count = 4

        labTitle.Text = menus.title

        ' Values and flags must be filled before the first paint draws the menu.
        menuupdate()

        ' Called directly so the header shows at once rather than waiting for the first timer
        ' tick.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    Sub menuupdate()
        ' Each shown value is lang.values at a fixed offset plus the setting, e.g. batch = 2 shows
        ' lang.values(55); these offsets (53, 0, 66, 153) match the ones passed to alist.autolist
        ' in menuactions, so both must change together.
        menus.item(0).value = lang.values(53 + config.glp.batch)                    'value for number of batches
        menus.item(1).value = lang.values(0 + config.glp.autoincr)                  'values for autoincr - 0=off, 1=on
        menus.item(2).value = lang.values(66 + config.glp.loguser)                  'value for log user (i.e. enable or disable)
        menus.item(3).value = lang.values(153 + config.glp.rememberlast)            'remember last

        ' Flag bit 4 disables an item, and menuactions ignores select and left/right on it;
        ' autoincr stays usable only when batch is exactly 1. &HFF - 4 is &HFB, so flags 6 becomes
        ' 2.
        If (config.glp.batch <> 1) Then
            menus.item(1).flags = menus.item(1).flags Or 4  'batch off disables autoincr
        Else
            menus.item(1).flags = menus.item(1).flags And (&HFF - 4)
        End If

        ' Remember last is enabled when batch or loguser is 2; e.g. batch 0 with loguser 2 makes
        ' the test False, so bit 4 is cleared.
        If Not (config.glp.batch = 2) And Not (config.glp.loguser = 2) Then
            menus.item(3).flags = menus.item(3).flags Or 4
        Else
            menus.item(3).flags = menus.item(3).flags And (&HFF - 4)    'remember last makes sense if continuous batching or logging user
        End If

    End Sub

    Sub menuactions()
        ' Holds the menu state on entry so it can be restored after the chosen action, except on
        ' quit.
        Dim savemenu As New classmenu

        Dim g As Graphics
        Dim olditem As String

        ' Header redraws are paused while the action runs and resume only if the form stays open.
        timerUpdateHeader.Enabled = False

        menus.backupto(savemenu)

        ' Disabled items ignore select and left/right, but the quit and dma checks below still
        ' run.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) Then
                olditem = menus.item(menus.curpos).name

                ' Items are matched by their shown name, so these cases must use the same
                ' lang.names entries as Load.
                Select Case olditem

                    Case lang.names(43)      'batch
                        ' Arguments are the setting, list title, offset into lang.values and
                        ' number of choices; batch offers four choices starting at
                        ' lang.values(53).
                        alist.autolist(config.glp.batch, menus.item(menus.curpos).name, 53, 4)

                    Case lang.names(44)      'autoincr
                        alist.autolist(config.glp.autoincr, menus.item(menus.curpos).name, 0, 2)

                    Case lang.names(45)      'trace
                        ' The low bit of instrument.cfrenabled adds a fourth trace choice; the
                        ' left/right range below widens from 0..2 to 0..3 in the same way.
                        alist.autolist(config.glp.loguser, menus.item(menus.curpos).name, 66, 3 + (instrument.cfrenabled And 1))

                    Case lang.names(327)      'remember last
                        alist.autolist(config.glp.rememberlast, menus.item(menus.curpos).name, 153, 4)

                End Select

                ' Clearing the action keeps the quit and dma checks from matching and makes the
                ' restore-and-redraw step run.
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
                olditem = menus.item(menus.curpos).name

                Select Case olditem

                    Case lang.names(43)      'batch
                        ' Left/right steps the setting within the given minimum and maximum, in
                        ' the direction held in menus.action.
                        togglesetting(config.glp.batch, 0, 3, menus.action)

                    Case lang.names(44)      'autoincr
                        togglesetting(config.glp.autoincr, 0, 1, menus.action)

                    Case lang.names(45)      'trace
                        togglesetting(config.glp.loguser, 0, 2 + (instrument.cfrenabled And 1), menus.action)

                    Case lang.names(327)      'remember last
                        menus.togglesetting(config.glp.rememberlast, 0, 3, menus.action)

                End Select

                menus.action = classmenu.menuaction.none
            End If
        End If

        ' A dma action is accepted but does nothing here.
        If (menus.action And classmenu.menuaction.dma) Then
            'not this time
        ElseIf (menus.action And classmenu.menuaction.quit) Then
            ' Saving and the syslog entry happen only when some setting actually differs from the
            ' snapshot.
            If config.glp.different(backuptrace) Then
                config.glp.save()
                syslog.add(classsyslog.types.settings, "Traceability settings changed.")
            End If

            ' Changing loguser clears result.user and result.saved.
            If (backuptrace.loguser <> config.glp.loguser) Then
                result.user = ""
                result.saved = 0
            End If

            ' Setting DialogResult closes the form when it is shown as a dialog.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' On quit the menu is neither restored nor redrawn, and the header timer stays stopped.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(savemenu)

            menuupdate()

            g = Me.CreateGraphics
            menus.drawmenu(g)
            g.Dispose()

            timerUpdateHeader.Enabled = True
        End If

    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress

        ' Every keypress is recorded before the menu interprets it.
        stats.recordkeypress(e, statskeyheld.notheld)

        menus.Menu_KeyPress(sender, e)

        ' menuactions runs only when menus.Menu_KeyPress has set an action.
        If menus.action = classmenu.menuaction.none Then Exit Sub
        menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Dummy left-button arguments let keys reuse the soft-button handlers; KeyDown only
        ' changes the button colour, while KeyUp restores it and runs the click.
        Dim tempmouseargs As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape      'Back

                picboxSoftA_MouseDown(sender, tempmouseargs)

            Case Keys.F2, Keys.Up      'Up

                picboxSoftB_MouseDown(sender, tempmouseargs)

            Case Keys.F3, Keys.Down      'Down

                picboxSoftC_MouseDown(sender, tempmouseargs)

            Case Keys.F4, Keys.Enter      'Select

                picboxSoftD_MouseDown(sender, tempmouseargs)

        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        Dim tempmouseargs As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)


        ' Left and Right act only on items with flag bit 2 and set the action directly, bypassing
        ' the soft buttons.
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape      'Back

                    picboxSoftA_MouseUp(sender, tempmouseargs)

                Case Keys.F2, Keys.Up      'Up

                    picboxSoftB_MouseUp(sender, tempmouseargs)

                Case Keys.F3, Keys.Down      'Down
                    picboxSoftC_MouseUp(sender, tempmouseargs)

                Case Keys.F4, Keys.Enter      'Select
                    picboxSoftD_MouseUp(sender, tempmouseargs)

                Case Keys.Left      'Move left in menu 
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Keys.Right      'Move right in menu
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If

            End Select
        Else
            ' One held press consumes exactly one KeyUp, then normal handling resumes.
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft button A is Back: quitting runs the save check in menuactions.
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim g As Graphics

        ' Up and down only move the cursor and redraw; they never go through menuactions.
        menus.Menu_Up()

        g = Me.CreateGraphics
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim g As Graphics

        menus.Menu_Down()

        g = Me.CreateGraphics
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft button D selects the current item, which opens its choice list.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The click action fires on release, so holding a button only shows its pressed colour.
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button's label comes from a fixed lang.keyrefs index: 1, 6, 7 and 8 for A to
        ' D.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The title is redrawn into the shared bitmap, then assigned so the picture box shows the
        ' new content.
        drawHeader(headerbitmap, Me.labTitle.Text)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' A full repaint clears the form, then draws the frame and the current menu state.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub MenuSetupSystemTrace_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Statistics gathered while the form was open are saved once, on close.
        stats.save()
    End Sub
End Class
