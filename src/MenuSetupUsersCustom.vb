' Settings form for the user-login options held in the shared users object, shown through the
' shared menus list. Keys and soft buttons set a menus.action value and call menuactions. For
' Select it opens a chooser or number dialog, and for Left/Right it steps the value with
' togglesetting. Afterwards setuptext rebuilds the items and menuupdate rewrites their text and
' prohibition flags from users, then the menu is redrawn. Quitting checks member PINs when
' PIN-only selection is chosen, and the form closes only if none are duplicated or empty. A timer
' redraws the header and is paused while an action runs.
Imports System.Drawing
Imports O2S.Components.PDF4NET.PDFFile

Public Class MenuSetupUsersCustom
    ''' <summary>
    ''' Preset index handed to menus.presetmenu in setuptext to load this form's items and title.
    ''' </summary>
    Dim presetmenuindex As Integer = 29     'Initialised to setup users custom menu
    ''' <summary>
    ''' One bitmap reused by every header tick; drawHeader repaints it and it is reassigned to the
    ''' header picture box.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag reset instead of acting on the key;
    ''' nothing in this class sets it True.
    ''' </summary>
    Public buttonheld As Boolean


    ''' <summary>
    ''' The tick handler is called directly so the header is drawn at once rather than after the
    ''' first timer interval.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim graph As Graphics = Me.CreateGraphics

        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, graph)
        graph.Dispose()

        Me.BackColor = backgroundcolour

        setuptext(True)


        Me.timerUpdateHeader.Enabled = True
        timerUpdateHeader_Tick(sender, e)
    End Sub

    ''' <summary>
    ''' Item order here must match the Case numbers in menuactions, since both address items 0 to 8
    ''' by position.
    ''' </summary>
    Public Sub menuupdate()

        ' selectiontype is stepped between 0 and 1, so this reads lang.values 77 or 78, the same
        ' base 77 given to alist.autolist in case 0.
        menus.item(0).value = lang.values(77 + users.selectiontype)
        menus.item(1).value = users.pinlength.ToString
        ' Zero shows lang.values(0) instead of a number; e.g. 15 shows "15" followed by
        ' lang.names(205).
        If users.keeploggedin <> 0 Then menus.item(2).value = users.keeploggedin.ToString & lang.names(205) _
        Else menus.item(2).value = lang.values(0)
        ' Three cases: 0 shows lang.values(0), exactly 1 uses suffix lang.names(197), and any
        ' other value, e.g. 30, shows "30" plus lang.names(198).
        If users.maxage = 0 Then menus.item(3).value = lang.values(0) _
        Else If users.maxage = 1 Then menus.item(3).value = "1" & lang.names(197) _
        Else menus.item(3).value = users.maxage.ToString & lang.names(198)
        If users.rememberlastuser <> 0 Then menus.item(4).value = users.rememberlastuser.ToString & lang.names(206) _
        Else menus.item(4).value = lang.values(0)
        ' The on/off settings are stepped between 0 and 1, so these read lang.values 2 or 3,
        ' matching the base 2 passed to alist.autolist.
        menus.item(5).value = lang.values(2 + users.pinresetonly)
        menus.item(6).value = lang.values(2 + users.prohibitrecycling)
        menus.item(7).value = lang.values(2 + users.userlockout)
        menus.item(8).value = lang.values(2 + users.fastchange)

        'If pin only then any options requiring username must be cleared
        If users.selectiontype = classusers.selectiontypes.pinonly Then
            ' Bit 4 marks an item prohibited and is tested in menuactions; setuptext resets these
            ' flags just before calling here, so the bit is reapplied on every rebuild.
            menus.item(4).flags = menus.item(4).flags Or 4   'Prohibit rememberlastuser
            menus.item(5).flags = menus.item(5).flags Or 4   'Prohibit pinresetonly
            menus.item(7).flags = menus.item(7).flags Or 4   'Prohibit userlockout
        End If


    End Sub


    ''' <summary>
    ''' Acts on menus.action, then restores and redraws the menu unless the form is quitting.
    ''' </summary>
    Public Sub menuactions()
        Dim oldmenu As New classmenu
        Dim x, y As Integer
        Dim graph As Graphics
        Dim errorstatus As Byte

        timerUpdateHeader.Enabled = False 'Stop the timer reset

        ' Snapshot taken before any dialog runs; restorefrom puts it back before setuptext
        ' rebuilds the text.
        menus.backupto(oldmenu)

        ' A prohibited item ignores Select and Left/Right, but quit is still handled below.
        If (menus.item(menus.curpos).flags And 4) = 0 Then  'If not prohibited then run menu option
            If menus.action And classmenu.menuaction.selected Then

                Select Case menus.curpos
                    Case 0
                        alist.autolist(users.selectiontype, menus.item(0).name, 77, 2)
                    Case 1
                        ' Limited to 3..8, the same range togglesetting uses in case 1; the other
                        ' numeric cases likewise repeat their toggle ranges.
                        numin.showdialoglimitedrange(menus.item(menus.curpos).name, lang.names(101), users.pinlength, 12, "", classnumin.states.off, classnumin.states.off, 3, 8, False)
                    Case 2
                        numin.showdialoglimitedrange(menus.item(menus.curpos).name, lang.names(101), users.keeploggedin, 12, "", classnumin.states.off, classnumin.states.off, 0, 300, False)
                    Case 3
                        numin.showdialoglimitedrange(menus.item(menus.curpos).name, lang.names(101), users.maxage, 12, "", classnumin.states.off, classnumin.states.off, 0, 366, False)
                    Case 4
                        numin.showdialoglimitedrange(menus.item(menus.curpos).name, lang.names(101), users.rememberlastuser, 12, "", classnumin.states.off, classnumin.states.off, 0, 720, False)
                    Case 5
                        alist.autolist(users.pinresetonly, menus.item(menus.curpos).name, 2, 2)
                    Case 6
                        alist.autolist(users.prohibitrecycling, menus.item(menus.curpos).name, 2, 2)
                    Case 7
                        alist.autolist(users.userlockout, menus.item(menus.curpos).name, 2, 2)
                    Case 8
                        alist.autolist(users.fastchange, menus.item(menus.curpos).name, 2, 2)

                End Select

                ' Clearing the action lets the restore block below run, since it is skipped only
                ' while action is still quit.
                menus.action = classmenu.menuaction.none

            ElseIf menus.action And classmenu.menuaction.right + classmenu.menuaction.left Then

                Select Case menus.curpos
                    Case 0
                        togglesetting(users.selectiontype, 0, 1, menus.action)
                    Case 1
                        togglesetting(users.pinlength, 3, 8, menus.action)
                    Case 2
                        ' The extra argument 5 is passed only for the three wide-ranged numeric
                        ' settings.
                        togglesetting(users.keeploggedin, 0, 300, menus.action, 5)
                    Case 3
                        togglesetting(users.maxage, 0, 366, menus.action, 5)
                    Case 4
                        togglesetting(users.rememberlastuser, 0, 720, menus.action, 5)
                    Case 5
                        togglesetting(users.pinresetonly, 0, 1, menus.action)
                    Case 6
                        togglesetting(users.prohibitrecycling, 0, 1, menus.action)
                    Case 7
                        togglesetting(users.userlockout, 0, 1, menus.action)
                    Case 8
                        togglesetting(users.fastchange, 0, 1, menus.action)
                End Select

                menus.action = classmenu.menuaction.none
            End If

            'If pin only then any options requiring username must be cleared
            If users.selectiontype = classusers.selectiontypes.pinonly Then
                ' Runs after every permitted action, so switching to PIN-only zeroes the three
                ' username-dependent settings straight away.
                users.rememberlastuser = 0
                users.userlockout = 0
                users.pinresetonly = 0
            End If
        End If

        If menus.action And classmenu.menuaction.dma Then

        ElseIf menus.action And classmenu.menuaction.quit Then
            ' Bit 1 records a duplicated non-empty PIN and bit 2 an empty PIN; both can be set,
            ' giving two popups.
            errorstatus = 0 'clear errors

            'Check for duplicate or null pins if pinonly is selected
            If users.selectiontype = classusers.selectiontypes.pinonly Then
                ' Every ordered pair is compared; with pins "", "1234", "1234" indices 1 and 2 set
                ' bit 1, while two empty pins never set it because of the non-empty test.
                For x = 0 To users.member.Count - 1
                    For y = 0 To users.member.Count - 1
                        If x <> y Then 'Avoid comparing the one we are testing 
                            If users.member(x).pin = users.member(y).pin Then
                                If users.member(x).pin <> "" Then errorstatus = errorstatus Or 1
                            End If
                        End If
                        ' Index 0 is exempt, so pins "", "", "5" set bit 2 only through index 1;
                        ' repeating this per y only ORs the same bit again.
                        If x <> 0 And users.member(x).pin = "" Then errorstatus = errorstatus Or 2 'Skip null test for first user - it is replaced with a dead account
                    Next y
                Next x

                If (errorstatus And 1) Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(187, 3), lang.keyrefsmuli(1, 0, 0, 0), 3)
                    ' On error the selection falls back to userpin and the quit is cancelled by
                    ' resetting action, so the form stays open and is redrawn below.
                    users.selectiontype = classusers.selectiontypes.userpin
                    menus.action = classmenu.menuaction.none
                End If

                If (errorstatus And 2) Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(191, 2), lang.keyrefsmuli(1, 0, 0, 0), 3)
                    users.selectiontype = classusers.selectiontypes.userpin
                    menus.action = classmenu.menuaction.none

                End If

            End If

            ' Only a clean check closes the form, and action stays quit so the restore block is
            ' skipped.
            If errorstatus = 0 Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If

        End If

        'Restore menu display 
        If menus.action <> classmenu.menuaction.quit Then
            ' Also reached after a cancelled quit; the timer paused at the top restarts only here.
            menus.restorefrom(oldmenu)
            Call setuptext()


            graph = Me.CreateGraphics
            menus.drawmenu(graph)
            graph.Dispose()

            'Start the timer 
            timerUpdateHeader.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' init is passed as True only from Load.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        'Set strings with current info
        menus.presetmenu(presetmenuindex, labTitle, init)

        'Special case overrides
        menus.item(3).flags = 3 'Allow abandon action for maxage selection 
        ' Plain assignment wipes any earlier bits, including 4, so menuupdate must run after these
        ' lines to reapply the PIN-only prohibition.
        menus.item(4).flags = 3 'Allow abandon action for rememberlastuser

        'syncronise visuals
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    ''' <summary>
    ''' The menu's own key handler runs first; menuactions runs only if it left an action pending.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)

        menus.Menu_KeyPress(sender, e)

        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If

    End Sub


    ''' <summary>
    ''' KeyDown only shows the pressed colour; the action fires on KeyUp, mirroring a mouse press
    ''' and release. The synthetic left-button args let the mouse handlers be reused.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim blank As New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.Escape, Keys.F1
                Call picboxSoftA_MouseDown(sender, blank)
            Case Keys.Up, Keys.F2
                Call picboxSoftB_MouseDown(sender, blank)
            Case Keys.Down, Keys.F3
                Call picboxSoftC_MouseDown(sender, blank)
            Case Keys.Enter, Keys.F4
                Call picboxSoftD_MouseDown(sender, blank)
        End Select

    End Sub


    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim blank As New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If Not buttonheld Then
            Me.stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.Escape, Keys.F1
                    Call picboxSoftA_MouseUp(sender, blank)
                Case Keys.Up, Keys.F2
                    Call picboxSoftB_MouseUp(sender, blank)
                Case Keys.Down, Keys.F3
                    Call picboxSoftC_MouseUp(sender, blank)
                Case Keys.Enter, Keys.F4
                    Call picboxSoftD_MouseUp(sender, blank)
                Case Keys.Left
                    ' Bit 2 marks an item adjustable; items 3 and 4 are forced to 3 in setuptext,
                    ' which includes it.
                    If menus.item(menus.curpos).flags And 2 Then 'Check selection is adjustable before accepting the action
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If menus.item(menus.curpos).flags And 2 Then 'Check selection is adjustable before accepting the action
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub


    ''' <summary>
    ''' These Click handlers have no Handles clause and run only from the MouseUp handlers, which
    ''' keys also reach through KeyUp.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim graph As Graphics

        ' Moving the cursor only redraws; no values change and menuactions is not called.
        menus.Menu_Up()
        graph = Me.CreateGraphics
        menus.drawmenu(graph)
        graph.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim graph As Graphics
        menus.Menu_Down()
        graph = Me.CreateGraphics
        menus.drawmenu(graph)
        graph.Dispose()

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        menus.action = classmenu.menuaction.selected
        menuactions()

    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN

    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp

        ' The up colour is restored before the click logic, which may open dialogs or close the
        ' form.
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_UP

        Call picboxSoftA_Click(sender, e)

    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        Call drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown

        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN

    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp

        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP

        Call picboxSoftB_Click(sender, e)

    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        Call drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp

        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_UP

        Call picboxSoftC_Click(sender, e)

    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        Call drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_UP

        Call picboxSoftD_Click(sender, e)

    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Call drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        ' Also called once from Load; menuactions disables the timer while an action is processed.
        drawHeader(headerbitmap, Me.labTitle.Text)

        picboxHeaderInfo.Image = headerbitmap


    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Clearing comes first so the frame and menu items are drawn on a blank surface.
        e.Graphics.Clear(Me.BackColor)

        drawmenuframe(e.Graphics, True)

        menus.drawmenu(e.Graphics)
    End Sub


    Private Sub MenuSetupSystem_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Keypress statistics are written out only when the form closes.
        stats.save()
    End Sub
End Class
