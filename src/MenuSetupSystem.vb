''' <summary>
''' Setup - System: date and time (MenuSetupSystemTime), language, what the measurement display
''' shows (header, soft key colours, method details, temperature, OD), the backlight and the
''' span reminder. Display and calibration settings are saved on quit when something changed.
''' </summary>
Public Class MenuSetupSystem
    ''' <summary>
    ''' Header image 480 pixels wide and headerheight high. It is created once, redrawn in place on
    ''' each header timer tick, and then handed to picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Key statistics for this form. They are recorded on every key press and key release, and
    ''' menu_KeyUp skips recording while buttonheld is set.
    ''' </summary>
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Public so that it can be set from outside the form; this class only reads it and clears it
    ''' in menu_KeyUp.
    ''' </summary>
    Public buttonheld As Boolean
    ''' <summary>
    ''' Snapshot from settings(), taken on load. Quit compares against it to decide whether anything
    ''' must be saved.
    ''' </summary>
    Private backupsettings As String

    ''' <summary>
    ''' Lays out the soft keys, title and header, then takes the settings snapshot and builds the
    ''' list. It draws the header at once so the header shows before the timer's first tick.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = backgroundcolour
        ' Taken before any edit can happen, so the comparison on quit is against the values the
        ' screen opened with.
        backupsettings = settings()
        setuptext(True)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    ' The edited settings as one string, to tell on quit whether anything changed.
    Private Function settings() As String
        ' Example: header 1, reading 2, configuration 0, temp 1, od 0, backlight 80 and span
        ' reminder 30 give "1,2,0,1,0,80,30". Language and date are not in the string, so changing
        ' only those never triggers the save on quit.
        With config.disp
            Return .header & "," & .reading & "," & .configuration & "," & .temp & "," & .od & "," & .backlight & "," & config.calib.warningfreq
        End With
    End Function

    ''' <summary>
    ''' init clears the shared menus object and is passed only from Load. Later calls rewrite names
    ''' and values over the restored list and keep its cursor.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)
        menus.title = lang.names(18)
        ' menuactions dispatches on the position, so the order here is the order there.
        menus.item(0).setup(lang.names(364), 0, "") ' DATE AND TIME
        menus.item(1).setup(lang.names(365), 1, "") ' LANGUAGE
        ' The on/off entries and the soft key colour entry are set up with 3, backlight and span
        ' reminder with 1, and the date and language entries with 0.
        menus.item(2).setup(lang.names(366), 3, "") ' HEADER
        menus.item(3).setup(lang.names(367), 3, "") ' SOFT KEY COLOURS
        menus.item(4).setup(lang.names(368), 3, "") ' METHOD DETAILS
        ' The shared temperature label carries a trailing colon, which is trimmed for use as a
        ' menu entry.
        menus.item(5).setup(lang.names(91).TrimEnd(":"c), 3, "") ' TEMPERATURE
        menus.item(6).setup(lang.names(212), 3, "") ' OD
        menus.item(7).setup(lang.names(369), 1, "") ' BACKLIGHT
        menus.item(8).setup(lang.names(370), 1, "") ' SPAN REMINDER
        ' Nine entries, positions 0 to 8, one for each case in menuactions.
        menus.count = 9
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    Sub menuupdate()
        ' Read afresh after every action, so a language chosen on the language screen shows on
        ' return.
        menus.item(1).value = lang.loaded
        ' Math.Sign maps 0 to index 2 and any positive value to index 3, so header 5 shows the
        ' same text as header 1. Method details, temperature and OD use the same mapping.
        menus.item(2).value = lang.values(2 + Math.Sign(config.disp.header))
        ' Styles 0 to 3 select values 179 to 182; for example, style 2 shows values(181).
        menus.item(3).value = lang.values(179 + config.disp.reading)
        menus.item(4).value = lang.values(2 + Math.Sign(config.disp.configuration))
        menus.item(5).value = lang.values(2 + Math.Sign(config.disp.temp))
        menus.item(6).value = lang.values(2 + Math.Sign(config.disp.od))
        menus.item(7).value = config.disp.backlight.ToString & "%"
        ' 0 shows values(0), and 1 shows "1" followed by names(197). Any other count, for example
        ' 30, shows "30" followed by names(198).
        If config.calib.warningfreq = 0 Then
            menus.item(8).value = lang.values(0)
        ElseIf config.calib.warningfreq = 1 Then
            menus.item(8).value = "1" & lang.names(197)
        Else
            menus.item(8).value = config.calib.warningfreq.ToString & lang.names(198)
        End If
    End Sub

    ' Flips an on/off display setting (0 off, any other value on).
    Private Sub toggleonoff(ByRef setting As Object, ByVal listing As Boolean)
        ' Math.Sign reduces any stored value to 0 or 1 first, so a stored 7 counts as on.
        Dim i As Integer = Math.Sign(CInt(setting))
        If listing Then
            ' On select, a two-entry list opens with the current state preselected. Its 2, 2 match
            ' the values(2 + ...) texts that menuupdate shows for these entries.
            alist.autolist(i, menus.item(menus.curpos).name, 2, 2)
        Else
            i = 1 - i
        End If
        ' Written back as a byte of 0 or 1. For example, a stored 7 flipped by left or right
        ' becomes 0.
        setting = CByte(i)
    End Sub

    ''' <summary>
    ''' Runs the action that a key or soft key left in menus.action for the entry under the cursor.
    ''' On quit it saves changes and closes; otherwise it redraws the list with refreshed values.
    ''' </summary>
    Sub menuactions()
        Dim backupmenus As New classmenu
        ' Only select opens lists and dialogs; left and right take the in-place path.
        Dim listing As Boolean = (menus.action And classmenu.menuaction.selected) <> 0
        Dim i As Integer
        Dim value As Double

        ' The header timer is held off while dialogs run. It is restarted only on the redraw path,
        ' so it stays off once the form is closing.
        timerUpdateHeader.Enabled = False
        ' menus is not a field of this form, so its state is copied aside here and restored
        ' afterwards, keeping the cursor on the same entry.
        menus.backupto(backupmenus)

        ' Entries whose flags have bit 4 set take no action. Quit is not in the mask, so it skips
        ' this block and goes straight to the save check.
        If (menus.item(menus.curpos).flags And 4) = 0 And (menus.action And (classmenu.menuaction.selected Or classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
            Select Case menus.curpos
                Case 0
                    ' Date/time and language react only to select; left and right do nothing on
                    ' them.
                    If listing Then MenuSetupSystemTime.ShowDialog()
                Case 1
                    ' The language screen stores the choice itself.
                    If listing Then frmSetupWizardLang.ShowDialog()
                Case 2
                    toggleonoff(config.disp.header, listing)
                Case 3
                    i = config.disp.reading
                    If listing Then
                        alist.autolist(i, menus.item(3).name, 179, 4)
                    Else
                        ' togglesetting gets the range 0 to 3 and the action, so left and right
                        ' step the style within the four styles that select lists.
                        togglesetting(i, 0, 3, menus.action, 1)
                    End If
                    config.disp.reading = CByte(i)
                Case 4
                    toggleonoff(config.disp.configuration, listing)
                Case 5
                    toggleonoff(config.disp.temp, listing)
                Case 6
                    toggleonoff(config.disp.od, listing)
                Case 7
                    value = config.disp.backlight
                    ' Accepts 10 to 100 percent. The level is applied at once through BackLight
                    ' but stored only on quit; cancelling the entry keeps the old level.
                    numin.showdialoglimitedrange(menus.item(7).name, lang.names(101), value, 3, "", classnumin.states.off, classnumin.states.off, 10, 100, False)
                    If numin.action = classnumin.actionresults.entered Then
                        config.disp.backlight = CInt(value)
                        BackLight(config.disp.backlight)
                    End If
                Case 8
                    value = config.calib.warningfreq
                    ' Accepts 0 to 365; 0 shows values(0) in menuupdate.
                    numin.showdialoglimitedrange(menus.item(8).name, lang.names(101), value, 3, "", classnumin.states.off, classnumin.states.off, 0, 365, False)
                    If numin.action = classnumin.actionresults.entered Then config.calib.warningfreq = CInt(value)
            End Select
            ' Cleared so the quit test below does not fire and the list is redrawn.
            menus.action = classmenu.menuaction.none
        End If

        If (menus.action And classmenu.menuaction.quit) <> 0 Then
            ' If any part of the snapshot differs, display and calibration settings are both
            ' saved, and one log entry is written.
            If settings() <> backupsettings Then
                config.disp.save(True)
                config.calib.save(True)
                syslog.add(classsyslog.types.settingschanged, "System settings changed.")
            End If
            ' Setting DialogResult ends a form shown with ShowDialog. The header timer is left
            ' off.
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            ' Restores the list and cursor. setuptext without init then rebuilds names and values,
            ' so edits show at once.
            menus.restorefrom(backupmenus)
            setuptext()
            timerUpdateHeader_Tick(New Object, New System.EventArgs)
            Dim g As Graphics = CreateGraphics()
            menus.drawmenu(g)
            g.Dispose()
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        ' Menu_KeyPress interprets the character and may set menus.action; menuactions runs only
        ' when it did.
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A dummy left-button event lets keys reuse the soft key mouse handlers.
        Dim ev As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' Key down only shows a soft key as pressed. Its action runs on key up through the
        ' matching MouseUp handler.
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
                    ' Left and right act only on entries whose flags have bit 2 set; on other
                    ' entries they are ignored.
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

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Soft keys B and C only move the cursor and redraw; they never call menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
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

    ''' <summary>
    ''' Release restores the colour and then performs the click, so keyboard and touch share one
    ''' path.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftA.Paint
        ' Soft keys A to D take their labels from lang.keyrefs entries 1, 6, 7 and 8.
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
        ' Redraws the current title into the same bitmap and reassigns it so the picture box shows
        ' the new content.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As PaintEventArgs) Handles Me.Paint
        ' Full repaint: the background, then the frame, then the list drawn over both.
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics collected on this form are written when it closes.
        stats.save()
    End Sub
End Class
