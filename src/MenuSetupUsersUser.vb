''' <summary>
''' A modal form for editing one user record, chosen by userindex. It runs on the shared
''' globals.menus menu, loaded with preset 28. Key presses and the four soft buttons set
''' globals.menus.action, and menuactions then acts on the name of the selected item: rename, change
''' the actual name, pair an RFID tag, change or reset the PIN, edit rights, or delete. The caller
''' must set userindex before the form loads. Load copies that user into backupuser, and quitting
''' saves the record only if it now differs from that copy. A delete is reported back through
''' deleteuser with DialogResult.OK, and a quit returns Cancel. A timer keeps redrawing the header
''' from the title text.
''' </summary>
Public Class MenuSetupUsersUser

    ''' <summary>
    ''' Preset number handed to globals.menus.presetmenu; Load sets it to 28 before the first
    ''' setuptext call.
    ''' </summary>
    Dim presetmenuindex As Integer
    ''' <summary>
    ''' Set True only after the delete confirmation returns 4 outside high_cfr protection. This form
    ''' deletes nothing itself; the caller reads this flag once the form closes with OK.
    ''' </summary>
    Public deleteuser As Boolean
    ''' <summary>
    ''' Snapshot of the user taken at Load. On quit, different() compares against it to decide
    ''' whether save is needed.
    ''' </summary>
    Private backupuser As New classusers.classmember
    ''' <summary>
    ''' Index into globals.users.member. It must be set before showing the form, because Load reads
    ''' it straight away.
    ''' </summary>
    Public userindex As Integer

    ''' <summary>
    ''' Reused on every timer tick rather than reallocated; it is 480 wide and headerheight tall.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    Private stats As stats.classStatsForm
    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag cleared, so that release triggers no
    ''' button action. Nothing in this class sets it True.
    ''' </summary>
    Public buttonheld As Boolean

#Region "Initialization Functions"

    Sub New()
        ' The stats recorder is created before InitializeComponent and is keyed by this form's
        ' ToString text.
        Me.stats = New stats.classStatsForm(Me.ToString())

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics
        globals.layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        'Check failed login max
        If globals.users.userlockout > 0 And globals.users.member(userindex).failedlogin >= (globals.users.userlockout * 5) And userindex <> 2 Then
            Dim sb As New System.Text.StringBuilder
            Dim line1fault As String = globals.lang.dialogsnext(152, 1)
            sb.AppendFormat(line1fault, globals.users.member(userindex).name)

            If globals.msgpopup.showdialog(globals.lang.dialogs(9), sb.ToString, globals.lang.keyrefsmuli(0, 0, 18, 19), 4, False, False, False, False, False) = 4 Then
                globals.users.member(userindex).failedlogin = 0
            End If
        End If


        presetmenuindex = 28

        Me.BackColor = backgroundcolour
        ' The snapshot is taken after the lockout reset, so a cleared failedlogin is already part
        ' of backupuser and does not by itself cause a save on quit.
        globals.users.member(userindex).copycontents(backupuser)
        deleteuser = False
        ' The true argument passes init mode to presetmenu for the first build of the menu.
        setuptext(True)

        ' One manual tick draws the header at once instead of waiting for the first timer
        ' interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Writes the user's current values into menu items 0 to 2 and marks protected items. Item 2
    ''' reads lang.values(79 + |CInt(tagid &lt;&gt; "")|); CInt(True) is -1, so a non-empty tagid
    ''' gives index 80 and an empty one gives 79.
    ''' </summary>
    Public Sub menuupdate()
        '***************************************************
        Dim currentsubmenu As Integer = 0

        globals.menus.item(0).value = (globals.users.member(userindex).name)
        globals.menus.item(1).value = (globals.users.member(userindex).actualname)

        globals.menus.item(2).value = globals.lang.values(79 + Math.Abs(CInt(globals.users.member(userindex).tagid <> "")))
        currentsubmenu = 1


        ' Users at indexes 0 to 4 get items 0, 1, 4 and 5 flagged readonlyselectable, because
        ' currentsubmenu is 1. menuactions then ignores select on those items.
        If userindex <= 4 Then
            globals.menus.item(0 + 0).flags = (globals.menus.item(0 + 0).flags Or classmenu.itemflags.readonlyselectable)
            globals.menus.item(0 + 1).flags = (globals.menus.item(0 + 1).flags Or classmenu.itemflags.readonlyselectable)

            globals.menus.item(3 + currentsubmenu).flags = (globals.menus.item(3 + currentsubmenu).flags Or classmenu.itemflags.readonlyselectable)
            globals.menus.item(4 + currentsubmenu).flags = (globals.menus.item(4 + currentsubmenu).flags Or classmenu.itemflags.readonlyselectable)


        End If

        '***************************************************
    End Sub

    ''' <summary>
    ''' Central dispatcher for whatever action the shared menu or a soft button has set. It stops
    ''' the header timer, works on the current item, handles quit, then rebuilds and redraws the
    ''' menu unless quitting.
    ''' </summary>
    Public Sub menuactions()
        Dim tmpint As Integer
        Dim tmpstr As String
        Dim sb As System.Text.StringBuilder
        Dim i As Integer
        Dim g As Graphics
        Dim backupmenus As New classmenu

        timerUpdateHeader.Enabled = False

        'Store menu incase we need to restore it
        globals.menus.backupto(backupmenus)

        ' On a readonlyselectable item, select, up and down are all ignored and the action is not
        ' cleared here, so only the dma/quit checks below can react.
        If (globals.menus.item(globals.menus.curpos).flags And classmenu.itemflags.readonlyselectable) = 0 Then
            If globals.menus.action And classmenu.menuaction.selected Then

                ' Under high_cfr protection, selecting item 0 or 1 is redirected to item 10, so
                ' the name fields cannot be edited. Whatever item 10 is called then decides the
                ' case; if no case matches, nothing happens.
                If (globals.users.protectionlevel = classusers.protectionlevels.high_cfr) Then
                    If ((globals.menus.curpos = 0) Or (globals.menus.curpos = 1)) Then
                        globals.menus.curpos = 10
                    End If
                End If

                'Perform action
                tmpstr = globals.menus.item(globals.menus.curpos).name
                ' Cases are matched against language strings, so dispatch follows the item's
                ' displayed name, not its position. For example, setuptext may rename item 3 to
                ' names(159), which then makes it run the PIN reset.
                Select Case tmpstr
                    'Change User name
                    Case globals.lang.names(160)
                        globals.alphain.title = labTitle.Text
                        globals.alphain.caption = globals.lang.names(160) + ":"
                        globals.alphain.allowcase = False
                        globals.alphain.lcase = True
                        ' Login names are forced to lower case and capped at 14 characters.
                        globals.alphain.maxtextlen = 14
                        globals.alphain.text = globals.users.member(userindex).name
                        globals.alphain.showdialog()
                        If globals.alphain.action = classalphain.alphainaction.enter Then
                            ' Only a 0 result from duplicatename allows the rename. The log line
                            ' is written before the assignment, so it records both the old and the
                            ' new name.
                            If (globals.users.duplicatename(globals.alphain.text, userindex) = 0) Then
                                'name not chosen yet allow change
                                globals.syslog.add(classsyslog.types.system_activity, "User " & globals.users.member(userindex).name & " renamed to " & globals.alphain.text & ".")
                                globals.users.member(userindex).name = globals.alphain.text
                            Else
                                'name already choose so do show error message
                                globals.msgpopup.showdialog(globals.lang.names(160), globals.lang.dialogs(4), globals.lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)

                            End If
                        End If

                    Case globals.lang.names(161)
                        globals.alphain.title = labTitle.Text
                        globals.alphain.caption = globals.lang.names(161) + ":"
                        globals.alphain.maxtextlen = 24
                        globals.alphain.allowcase = True
                        globals.alphain.lcase = True
                        globals.alphain.text = globals.users.member(userindex).actualname
                        globals.alphain.showdialog()
                        ' alphain is a shared dialog, so its case flags are put back after use for
                        ' the next caller.
                        globals.alphain.allowcase = False
                        globals.alphain.lcase = True

                        If globals.alphain.action = classalphain.alphainaction.enter Then
                            If (globals.users.duplicateactualname(globals.alphain.text, userindex) = 0) Then
                                'name not chosen yet allow change
                                globals.syslog.add(classsyslog.types.system_activity, "User " & globals.users.member(userindex).name & " actual name changed to " & globals.alphain.text & ".")
                                globals.users.member(userindex).actualname = globals.alphain.text
                            Else
                                'name already choose so do show error message
                                globals.msgpopup.showdialog(globals.lang.names(161), globals.lang.dialogs(4), globals.lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)

                            End If
                        End If

                    Case globals.lang.names(168)
                        ' The pairing dialog works on this same user index. A result other than
                        ' pairsuccessful or notunique shows no message.
                        MenuSetupUsersUserPairRFID.userindex = Me.userindex
                        MenuSetupUsersUserPairRFID.ShowDialog()

                        If MenuSetupUsersUserPairRFID.result = MenuSetupUsersUserPairRFID.results.pairsuccessful Then
                            globals.msgpopup.showdialog(globals.lang.names(168), globals.lang.dialogs(164), globals.lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)
                        ElseIf MenuSetupUsersUserPairRFID.result = MenuSetupUsersUserPairRFID.results.notunique Then
                            globals.msgpopup.showdialog(globals.lang.names(168), globals.lang.dialogs(165), globals.lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)
                        End If


                    Case globals.lang.names(59)
                        ' The PIN change is saved at once rather than left for the quit-time
                        ' comparison.
                        globals.users.changepin(userindex)
                        globals.users.member(userindex).save(False)

                    Case globals.lang.names(159)
                        sb = New System.Text.StringBuilder
                        sb.AppendFormat(globals.lang.dialogs(154), globals.users.member(userindex).name)
                        If globals.msgpopup.showdialog(globals.lang.names(159), sb.ToString, globals.lang.keyrefsmuli(0, 0, 18, 19), 4, False, False, False, False, False) = 4 Then
                            ' Shifts the PIN history up one slot from the top down (i=1 copies 8
                            ' into 9, and i=9 copies 0 into 1), so every value is read before it
                            ' is overwritten. The oldest entry, at slot 9, is dropped. The current
                            ' PIN then goes into slot 0 and is cleared. Nothing is saved here; the
                            ' quit path saves it because the record now differs from backupuser.
                            For i = 1 To 9
                                globals.users.member(userindex).prevpins(10 - i) = globals.users.member(userindex).prevpins(9 - i)
                            Next
                            globals.users.member(userindex).prevpins(0) = globals.users.member(userindex).pin

                            globals.users.member(userindex).pin = ""

                            sb.Length = 0
                            sb.AppendFormat("User {0} pin reset.", globals.users.member(userindex).name)
                            globals.syslog.add(classsyslog.types.system_activity, sb.ToString())
                        End If

                    Case globals.lang.names(162)
                        MenuSetupUsersRights.userindex = userindex
                        ' The rights dialog edits this user directly. The log line below is
                        ' written whether or not anything changed.
                        MenuSetupUsersRights.ShowDialog()
                        globals.syslog.add(classsyslog.types.system_activity, "User " & globals.users.member(userindex).name & " rights changed.")

                    Case globals.lang.names(61)
                        ' Deletion is refused under high_cfr. Otherwise, confirming with 4 sets
                        ' deleteuser and closes the form with OK.
                        If globals.users.protectionlevel <> classusers.protectionlevels.high_cfr Then
                            If (globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogs(2) & globals.lang.dialogs(3), globals.lang.keyrefs(1) & ",," & globals.lang.keyrefs(18) & "," & globals.lang.keyrefs(19), 4, False, False, False, False, False) = 4) Then
                                deleteuser = True
                                globals.syslog.add(classsyslog.types.system_activity, "User " & globals.users.member(userindex).name & " deleted.")
                                Me.DialogResult = Windows.Forms.DialogResult.OK
                            End If
                        Else
                            globals.msgpopup.showdialog(globals.lang.names(61), globals.lang.dialogs(194), globals.lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                        End If


                End Select

                ' Clearing the action keeps the quit test below and the final redraw test from
                ' seeing a stale select.
                globals.menus.action = classmenu.menuaction.none

            ElseIf (globals.menus.action And classmenu.menuaction.up) Or (globals.menus.action And classmenu.menuaction.down) Then
                tmpint = globals.menus.curpos


                globals.menus.action = classmenu.menuaction.none

            End If

        End If

        If globals.menus.action And classmenu.menuaction.dma Then

        ElseIf globals.menus.action And classmenu.menuaction.quit Then
            ' The record is saved only when something changed, and this also persists the PIN
            ' reset, rights and name edits made in this session.
            If globals.users.member(userindex).different(backupuser) Then
                globals.users.member(userindex).save(False)
            End If
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' When not quitting (including after a delete, since the action was cleared), the menu is
        ' restored, rebuilt from the preset, refilled with user values, redrawn, and the header
        ' timer restarted.
        If globals.menus.action <> classmenu.menuaction.quit Then
            globals.menus.restorefrom(backupmenus)
            setuptext()
            menuupdate()
            g = Me.CreateGraphics
            globals.menus.drawmenu(g)
            g.Dispose()
            timerUpdateHeader.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Reloads the preset layout, swaps item 3 to the PIN reset entry when pinresetonly is set, and
    ''' builds the title from the menu title plus the user name. menuupdate runs last so values and
    ''' read-only flags are applied to the freshly preset items.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        globals.menus.presetmenu(presetmenuindex, labTitle, init)
        If globals.users.pinresetonly Then
            globals.menus.item(3).name = globals.lang.names(159)
        End If
        labTitle.Font = stdfont
        labTitle.Text = globals.menus.title & globals.users.member(userindex).name
        menuupdate()
    End Sub

    ''' <summary>
    ''' The shared menu interprets the key and may set an action; any nonzero action is dispatched
    ''' right away.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        globals.menus.Menu_KeyPress(sender, e)

        If globals.menus.action <> 0 Then
            Me.menuactions()
        End If
    End Sub

    ''' <summary>
    ''' KeyDown only mirrors the press on a soft button (colour change through MouseDown). The
    ''' action itself happens on KeyUp, which calls the matching MouseUp and Click handlers.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim event2 As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Me.picboxSoftA_MouseDown(sender, event2)

            Case Keys.F2, Keys.Up
                Me.picboxSoftB_MouseDown(sender, event2)

            Case Keys.F3, Keys.Down
                Me.picboxSoftC_MouseDown(sender, event2)

            Case Keys.F4, Keys.Enter
                Me.picboxSoftD_MouseDown(sender, event2)

        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim event2 As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' Each key release is recorded in stats unless a held button suppresses it.
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Me.picboxSoftA_MouseUp(sender, event2)

                Case Keys.F2, Keys.Up
                    Me.picboxSoftB_MouseUp(sender, event2)

                Case Keys.F3, Keys.Down
                    Me.picboxSoftC_MouseUp(sender, event2)

                Case Keys.F4, Keys.Enter
                    Me.picboxSoftD_MouseUp(sender, event2)

                ' Left and Right do something only on adjustable items. menuactions has no case
                ' for them, so they just lead to a restore and redraw.
                Case Keys.Left
                    If (globals.menus.item(globals.menus.curpos).flags And classmenu.itemflags.adjustable) <> 0 Then
                        globals.menus.action = classmenu.menuaction.left
                        Me.menuactions()
                    End If

                Case Keys.Right
                    If (globals.menus.item(globals.menus.curpos).flags And classmenu.itemflags.adjustable) <> 0 Then
                        globals.menus.action = classmenu.menuaction.right
                        Me.menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Soft button A, or F1/Escape, always requests quit.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.quit
        Me.menuactions()
    End Sub

    ''' <summary>
    ''' Moves the selection up and repaints directly, without going through menuactions, so
    ''' read-only flags do not block navigation.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.Menu_Up()
        Dim g As Graphics
        g = Me.CreateGraphics
        globals.menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.Menu_Down()
        Dim g As Graphics
        g = Me.CreateGraphics
        globals.menus.drawmenu(g)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Soft button D, or F4/Enter, selects the current item.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.selected
        Me.menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        ' Press only changes colour; release restores it and fires the click, so actions run on
        ' release.
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub


    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(globals.lang.keyrefs(1), e.Graphics, Me.picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.left)
    End Sub


    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(globals.lang.keyrefs(6), e.Graphics, Me.picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.middleleft)
    End Sub


    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(globals.lang.keyrefs(7), e.Graphics, Me.picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(globals.lang.keyrefs(8), e.Graphics, Me.picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.right)
    End Sub

    ''' <summary>
    ''' Redraws the header into the same bitmap from the current title and reassigns it so the
    ''' picture box shows the update.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(Me.headerbitmap, Me.labTitle.Text)
        picboxHeaderInfo.Image = Me.headerbitmap
    End Sub

    ''' <summary>
    ''' Full repaint: clear to the background colour, draw the menu frame, then the shared menu.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        globals.menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Keypress statistics for this form are written out when it closes.
    ''' </summary>
    Private Sub MenuSetupSystem_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub
#End Region

End Class
