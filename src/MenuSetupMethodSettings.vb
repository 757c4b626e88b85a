''' <summary>
''' Method settings: methods on or off, hiding the built-in methods (normal and span) from the
''' selection list, and selecting by list or by number. The caller saves the settings.
''' </summary>
Public Class MenuSetupMethodSettings
    ''' <summary>
    ''' Off-screen image for the header strip, 480 pixels wide and headerheight high; each timer
    ''' tick redraws it and assigns it to picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Key statistics for this form, keyed by the form's ToString; key presses and releases are
    ''' recorded into it, and menu_Closed writes it out.
    ''' </summary>
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Public so other code can set it; this class only reads it and clears it, in menu_KeyUp.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Lays out the soft buttons, title and header box with a temporary Graphics that is disposed
    ''' at once. It then builds the menu and draws the header once before starting the timer, so the
    ''' header is not blank until the first tick.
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

    ''' <summary>
    ''' Fills the shared menus object with this screen's three entries; with init the menu is
    ''' cleared first. The count of 3 bounds the entries the menu uses. It ends in menuupdate so
    ''' values and disabled flags are set before the first draw.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)
        menus.title = lang.names(135)
        menus.item(0).setup(lang.names(383), 3, "") ' USE METHODS
        menus.item(1).setup(lang.names(384), 3, "") ' HIDE BUILT-IN METHODS
        menus.item(2).setup(lang.names(385), 3, "") ' SELECT BY
        menus.count = 3
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    Sub menuupdate()
        ' The three settings are stored as 0 or 1 and index pairs of texts: usemethods 1 gives
        ' lang.values(3), and selectmeth 0 gives lang.values(183).
        menus.item(0).value = lang.values(2 + methods.usemethods)
        menus.item(1).value = lang.values(2 + methods.hidenom)
        menus.item(2).value = lang.values(183 + methods.selectmeth)
        ' The other two only matter while methods are on.
        If methods.usemethods = 0 Then
            ' Bit 4 marks an entry as disabled, and menuactions ignores entries that have it. Or
            ' and And Not change only that bit and leave the entry's other flags as they were.
            menus.item(1).flags = menus.item(1).flags Or 4
            menus.item(2).flags = menus.item(2).flags Or 4
        Else
            menus.item(1).flags = menus.item(1).flags And Not 4
            menus.item(2).flags = menus.item(2).flags And Not 4
        End If
    End Sub

    ''' <summary>
    ''' Applies the pending menus.action to the method settings. The menu is copied to backupmenus
    ''' before any list is shown and is restored afterwards, unless quitting. menuupdate then
    ''' re-reads the settings, so the values shown after a change are current.
    ''' </summary>
    Sub menuactions()
        Dim backupmenus As New classmenu
        Dim i As Integer

        ' The header timer is stopped while the action is handled and is restarted only on the
        ' redraw path, not on quit.
        timerUpdateHeader.Enabled = False
        menus.backupto(backupmenus)

        If (menus.item(menus.curpos).flags And 4) = 0 Then
            ' Only select, left and right change a value; quit and any other action skip straight
            ' to the test below.
            If (menus.action And (classmenu.menuaction.selected Or classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                Select Case menus.curpos
                    ' i starts as the current value, so the list opens on it and a toggle starts
                    ' from it.
                    Case 0 : i = methods.usemethods
                    Case 1 : i = methods.hidenom
                    Case Else : i = methods.selectmeth
                End Select
                If (menus.action And classmenu.menuaction.selected) <> 0 Then
                    If menus.curpos = 2 Then
                        ' Both lists offer two entries. "Select by" uses texts from 183 and the
                        ' two flags use the off/on texts from 2, matching the indices in
                        ' menuupdate.
                        alist.autolist(i, menus.item(2).name, 183, 2)
                    Else
                        alist.autolist(i, menus.item(menus.curpos).name, 2, 2)
                    End If
                Else
                    ' Left or right flips between the two states: 0 becomes 1 and 1 becomes 0.
                    i = 1 - i
                End If
                Select Case menus.curpos
                    Case 0
                        methods.usemethods = CByte(i)
                        ' With methods off the instrument works in the mode held by method 0.
                        If i = 0 Then methods.selected = 0
                    Case 1 : methods.hidenom = CByte(i)
                    Case 2 : methods.selectmeth = CByte(i)
                End Select
                ' Clearing the action means the quit test below fails, so the menu is redrawn
                ' rather than closed.
                menus.action = classmenu.menuaction.none
            End If
        End If

        If (menus.action And classmenu.menuaction.quit) <> 0 Then
            ' Setting DialogResult closes the form when it is shown modally; nothing is saved
            ' here.
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            ' The restore undoes any change made to the shared menu while the list was open.
            ' menuupdate must follow it, because the restored copy holds the values from before
            ' the change.
            menus.restorefrom(backupmenus)
            menuupdate()
            Dim g As Graphics = CreateGraphics()
            menus.drawmenu(g)
            g.Dispose()
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The menu object turns typed characters into an action; menuactions runs only when one was
    ''' set.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then menuactions()
    End Sub

    ''' <summary>
    ''' Key presses only colour the matching soft button. The action itself happens on release, in
    ''' menu_KeyUp through the MouseUp handlers, so a keyboard press behaves like a button press.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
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
                    ' Left and Right act only on entries whose flag bit 2 is set.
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
    ''' Soft button A quits; menuactions sets the dialog result.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Moves the cursor up and redraws the menu at once with a temporary Graphics, without waiting
    ''' for a Paint.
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

    ''' <summary>
    ''' Friend, so other code in the assembly can press the button.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Releasing the button restores its colour and then performs its click.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftA.Paint
        ' The button's label comes from lang.keyrefs; A uses entry 1, and B, C and D use 6, 7 and
        ' 8.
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

    ''' <summary>
    ''' Redraws the header from the current title on each tick and reassigns the image so the box
    ''' shows it.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A full repaint clears to the background colour, then draws the frame and then the menu on
    ''' top.
    ''' </summary>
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
