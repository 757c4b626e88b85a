''' <summary>
''' The main menu, opened by soft key D of the measurement display. The calibration and help
''' entries open short lists shown in this same screen (submenu 1 and 2); quit there returns to the
''' main list. Each area is entered only by a user holding its right (login refuses the others).
''' </summary>
Public Class Menu_
    ''' <summary>
    ''' Header image 480 pixels wide, redrawn in place on each header timer tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Key statistics for this form, recorded on key press and key release.
    ''' </summary>
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Public so it can be set from outside; this class only reads it and clears it in menu_KeyUp.
    ''' </summary>
    Public buttonheld As Boolean
    ' 0 main list, 1 calibration list, 2 help list
    Private submenu As Integer

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = backgroundcolour
        ' Set before setuptext so that the main list is the one built on load.
        submenu = 0
        setuptext(True)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Builds the title and entries of the list chosen by submenu; no values are shown. init clears
    ''' the shared menus object and is passed only from Load.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)
        ' menuactions dispatches on the position, so the order here is the order there.
        Select Case submenu
            Case 0
                menus.title = lang.titles(1)
                menus.item(0).setup(lang.names(352), 0, "") ' CALIBRATION
                menus.item(1).setup(lang.names(278), 0, "") ' DATA
                menus.item(2).setup(lang.names(3), 0, "") ' SETUP
                menus.item(3).setup(lang.names(279), 0, "") ' MAINTENANCE
                menus.item(4).setup(lang.names(353), 0, "") ' HELP
                ' The lists hold 5, 2 and 4 entries, and the position dispatch in menuactions
                ' relies on these positions.
                menus.count = 5
            Case 1
                menus.title = lang.names(352)
                menus.item(0).setup(lang.names(7), 0, "") ' SPAN
                menus.item(1).setup(lang.dialogs(110), 0, "") ' CALIBRATION REPORT
                menus.count = 2
            Case 2
                menus.title = lang.names(353)
                menus.item(0).setup(lang.names(5), 0, "") ' CONTACT
                menus.item(1).setup(lang.names(354), 0, "") ' SOFTWARE
                menus.item(2).setup(lang.names(355), 0, "") ' HARDWARE
                menus.item(3).setup(lang.names(356), 0, "") ' NETWORK
                menus.count = 4
        End Select
        labTitle.Font = stdfont
        labTitle.Text = menus.title
    End Sub

    Sub menuactions()
        Dim backupmenus As New classmenu
        ' Kept to tell afterwards whether the action switched lists, which decides below between
        ' rebuilding and restoring.
        Dim previoussubmenu As Integer = submenu
        ' Name and position are read before any dialog or list switch can change menus. The name
        ' goes to login along with the required right.
        Dim name As String = menus.item(menus.curpos).name
        Dim pos As Integer = menus.curpos

        ' The header timer is held off while dialogs run and restarted only when the form stays
        ' open.
        timerUpdateHeader.Enabled = False
        ' menus is not a field of this form, so its state is copied aside and restored if the list
        ' stays the same.
        menus.backupto(backupmenus)

        ' Only select is handled here. Left and right fall through to the redraw with the list
        ' unchanged.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                Select Case submenu
                    Case 0
                        Select Case pos
                            Case 0
                                ' With the span right, the calibration list replaces the main list
                                ' in this same screen and no dialog opens. A refused login leaves
                                ' submenu at 0.
                                If login(classusers.enumrights.SPAN, name) Then submenu = 1
                            Case 1
                                If login(classusers.enumrights.DATA, name) Then MenuData.ShowDialog()
                            Case 2
                                If login(classusers.enumrights.SETUP, name) Then MenuSetup.ShowDialog()
                            Case 3
                                If login(classusers.enumrights.MAINTENANCE, name) Then MenuMaintenance.ShowDialog()
                            Case 4
                                ' Help needs no right.
                                submenu = 2
                        End Select
                    Case 1
                        ' The calibration list is only reached with the span right.
                        If pos = 0 Then
                            ' Starts the span calibration directly. Any other position can only be
                            ' 1 in this two-entry list, so the else branch opens the report.
                            optics.directcalibration(0)
                        Else
                            MenuCalibrationReport.ShowDialog()
                        End If
                    Case 2
                        If pos = 0 Then
                            MenuHelpContact.ShowDialog()
                        Else
                            ' Software, hardware and network are datamode 0, 1 and 2.
                            MenuHelpInfoData.datamode = CByte(pos - 1)
                            ' datamode is set before ShowDialog so that the form sees it when it
                            ' opens.
                            MenuHelpInfoData.ShowDialog()
                        End If
                End Select
                ' Cleared so the quit test below does not fire and the list is redrawn.
                menus.action = classmenu.menuaction.none
            End If
        End If

        If (menus.action And classmenu.menuaction.quit) <> 0 Then
            If submenu <> 0 Then
                ' Quit in a sublist goes back to the main list, on the entry that opened it.
                pos = 4
                ' For example, quitting the help list sets pos 4, so the cursor lands on HELP;
                ' quitting the calibration list sets pos 0, the CALIBRATION entry.
                If submenu = 1 Then pos = 0
                submenu = 0
                ' Cleared so the form stays open and the branch below rebuilds the main list.
                menus.action = classmenu.menuaction.none
            Else
                ' Only quit from the main list ends the form. The action stays quit, so the redraw
                ' is skipped and the header timer stays off.
                DialogResult = Windows.Forms.DialogResult.Cancel
            End If
        End If

        ' An equality test, so a cleared action, left and right all lead to a redraw.
        If menus.action <> classmenu.menuaction.quit Then
            ' The lists differ in length, so on a switch the old list and cursor are dropped
            ' rather than restored. Only a return to the main list puts the cursor back on pos.
            If submenu <> previoussubmenu Then
                menus.clear(True)
                setuptext()
                If submenu = 0 Then menus.curpos = pos
            Else
                ' Same list: the backup restores the cursor, and setuptext rewrites the entries
                ' over it.
                menus.restorefrom(backupmenus)
                setuptext()
            End If
            ' The header is redrawn at once rather than at the next tick.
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
                    ' Left and right act only on entries whose flags have bit 2 set; menuactions
                    ' then redraws without changing anything.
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
        ' Redraws the current title, which changes with the open list, into the same bitmap.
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
