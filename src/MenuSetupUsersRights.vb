''' <summary>
''' Lets the user view and change five flag bits of one user's rights value,
''' users.member(userindex).rights, through the shared menus object. Load builds five menu items in
''' bit order, and menuupdate shows each bit as one of two lang.values entries. Select, Left/Right
''' and quit go through menuactions, which reads the current item's bit, changes it, writes it back,
''' then rebuilds and redraws the menu. Up and Down only move the cursor and redraw. The header
''' timer repaints the title bar and is paused while an action runs, and closing the form saves the
''' key statistics.
''' </summary>
Public Class MenuSetupUsersRights
    ''' <summary>
    ''' Index into users.member of the user being edited. Load already reads it through setuptext
    ''' and menuupdate, so it has to be set before the form is shown.
    ''' </summary>
    Public userindex As Integer
    ''' <summary>
    ''' Reused on every timer tick: drawHeader redraws into it and it is reassigned to
    ''' picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight) 'Bitmap to hold the header
    ''' <summary>
    ''' Records key presses from the key handlers and is saved when the form closes.
    ''' </summary>
    Private stats As New stats.classStatsForm(Me.ToString)

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim graphicsobject As Graphics = Me.CreateGraphics
        ' A temporary Graphics from the form is lent to the layout helper and disposed straight
        ' after, since it is only needed for layout.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, graphicsobject)
        graphicsobject.Dispose()
        Me.BackColor = globals.backgroundcolour


        'prepare the display:
        'Labels and Buttons, color scheme etc...

        Me.setuptext(True)

        'now show header
        timerUpdateHeader_Tick(sender, e)
        ' The direct Tick call above draws the header at once instead of after the first interval,
        ' and enabling the timer keeps it current from then on.
        timerUpdateHeader.Enabled = True
    End Sub


    'Updates the menu items appropriately
    Public Sub menuupdate()
        ' Each line isolates one bit and divides by that bit's own mask, giving 0 or 1, so the
        ' text is lang.values(2) when the bit is clear and lang.values(3) when it is set. Item n
        ' maps to bit n. For rights = 5, items 0 and 2 get index 3 and the other three get index
        ' 2.
        menus.item(0).value = lang.values(2 + (users.member(Me.userindex).rights And 1) / 1)
        menus.item(1).value = lang.values(2 + (users.member(Me.userindex).rights And 2) / 2)
        menus.item(2).value = lang.values(2 + (users.member(Me.userindex).rights And 4) / 4)
        menus.item(3).value = lang.values(2 + (users.member(Me.userindex).rights And 8) / 8)
        menus.item(4).value = lang.values(2 + (users.member(Me.userindex).rights And 16) / 16)
    End Sub

    'The menu-display actions, to be performed after an action triggered by the menu has occured
    Public Sub menuactions()
        Dim rightsreadbyte, curtype As Integer
        Dim backupmenu As New classmenu
        ' The timer is re-enabled only at the end of the non-quit path, so after quit it stays
        ' off.
        timerUpdateHeader.Enabled = False

        ' Menu state is snapshotted before the action and restored afterwards, before setuptext
        ' refreshes the item texts.
        menus.backupto(backupmenu)
        ' Items with flag 4 set are never edited, and quit never changes rights.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If menus.action <> classmenu.menuaction.quit Then
                ' Mask for the current item's bit; for example, curpos 3 gives 8.
                curtype = 1 << menus.curpos
                ' Current bit of the current item as 0 or 1.
                rightsreadbyte = (users.member(Me.userindex).rights And curtype) / curtype
                If menus.action And classmenu.menuaction.selected Then
                    ' Whatever rightsreadbyte holds after this call is what gets written back
                    ' below.
                    alist.autolist(rightsreadbyte, menus.item(menus.curpos).name, 2, 2)
                ElseIf menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right) Then
                    ' Left or Right simply flips the bit.
                    rightsreadbyte = rightsreadbyte Xor 1
                End If
                rightsreadbyte = rightsreadbyte << (menus.curpos)
                ' Only the current bit is cleared by the mask 255 - curtype, then set from the
                ' shifted value. Example: rights 5, curpos 2, Right: the bit 1 becomes 0, the mask
                ' is 251, so rights = (5 And 251) Or 0 = 1.
                users.member(Me.userindex).rights = (users.member(Me.userindex).rights And (255 - curtype)) Or rightsreadbyte
                ' Resetting the action keeps the quit test below and the next key event from
                ' seeing a stale action.
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' Quit sets DialogResult to Cancel, which ends a form shown with ShowDialog.
        If menus.action And classmenu.menuaction.dma Then
        ElseIf menus.action And classmenu.menuaction.quit Then
            'quit pressed, close form
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End If

        ' On every path other than quit, the menu is restored, its texts and values are rebuilt,
        ' and it is redrawn so the changed bit shows.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(backupmenu)
            Me.setuptext()
            Me.menuupdate()
            Dim graphicsobject As Graphics = Me.CreateGraphics
            menus.drawmenu(graphicsobject)
            graphicsobject.Dispose()
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Defines the five items so that item n stands for bit n, sets the title and refreshes the
    ''' values. init True clears the menu first and is passed only from Load.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        'create items
        'allocate, setup and initialize menu items and display objects corresponding to the items
        If init Then menus.clear(True)
        menus.title = lang.titles(12)
        menus.item(0).setup(lang.names(147), 3, "")
        menus.item(1).setup(lang.names(7), 3, "")
        menus.item(2).setup(lang.names(278), 3, "")
        menus.item(3).setup(lang.names(3), 3, "")
        menus.item(4).setup(lang.names(279), 3, "")
        ' Must match the five items set above and the five bits menuupdate reads.
        menus.count = 5
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        Me.menuupdate()
    End Sub
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        ' The menu class interprets the key and may set an action, and only a non-zero action runs
        ' menuactions.
        menus.Menu_KeyPress(sender, e)
        If menus.action <> 0 Then
            menuactions()
        End If
    End Sub
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A synthetic left-button event so the soft-button mouse handlers can be reused for keys.
        Dim nullargs As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' Key down only changes button colours. The action happens on key up through the MouseUp
        ' handlers.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, nullargs)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, nullargs)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, nullargs)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, nullargs)
        End Select

    End Sub

    Public buttonheld As Boolean

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim nullargs As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' When buttonheld is set, this release is swallowed and the flag cleared, so no action
        ' fires for it.
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, nullargs)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, nullargs)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, nullargs)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, nullargs)
                Case Keys.Left
                    ' Left and Right act only on items with flag 2 set.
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
    ''' Soft button A (F1 or Escape) quits.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub
    ''' <summary>
    ''' Up and Down only move the cursor and redraw, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Up()
        Dim graphicsobject As Graphics = Me.CreateGraphics
        menus.drawmenu(graphicsobject)
        graphicsobject.Dispose()
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim graphicsobject As Graphics = Me.CreateGraphics
        menus.drawmenu(graphicsobject)
        graphicsobject.Dispose()
    End Sub
    ''' <summary>
    ''' Soft button D (F4 or Enter) selects the current item.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

#Region "Buttons"
    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The click runs on release, so both the mouse and the mapped keys act on release.
        picboxSoftA_Click(sender, e)

    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        Dim buttontext As String
        ' Captions come from lang.keyrefs: entries 1, 6, 7 and 8 for buttons A to D.
        buttontext = lang.keyrefs(1)
        Dim graphicsobject As System.Drawing.Graphics = e.Graphics
        drawbutton(buttontext, graphicsobject, picboxSoftA, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        Dim buttontext As String
        buttontext = lang.keyrefs(6)
        Dim graphicsobject As System.Drawing.Graphics = e.Graphics
        drawbutton(buttontext, graphicsobject, picboxSoftB, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)

    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        Dim buttontext As String
        buttontext = lang.keyrefs(7)
        Dim graphicsobject As System.Drawing.Graphics = e.Graphics
        drawbutton(buttontext, graphicsobject, picboxSoftC, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Dim buttontext As String
        buttontext = lang.keyrefs(8)
        Dim graphicsobject As System.Drawing.Graphics = e.Graphics
        drawbutton(buttontext, graphicsobject, picboxSoftD, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
#End Region

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header is redrawn into the shared bitmap on each tick and handed to the picture box
        ' again.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Each step draws over the last: clear, then frame, then the menu on top.
        e.Graphics.Clear(Me.BackColor) 'Clear the form

        globals.drawmenuframe(e.Graphics, True)

        menus.drawmenu(e.Graphics)

    End Sub

    Private Sub MenuSetupSystem_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics collected while the form was open are written out when it closes.
        Me.stats.save()
    End Sub

End Class
